' Stand-in for the UC server, a CTI server that commands a PBX: it is not rebuilt here. This plain
' program keeps users, equipment, locations, options and devices from UCServer.dat, answers the
' UCClient stand-in's requests over TCP on 127.0.0.1, keeps live device lists and monitors, and
' plays a plain call model (Server.Calls.vb). Its resource grant stands for a licence server
' and always refuses.

Imports System.Net
Imports System.Net.Sockets

Partial Public Class Server
    Private ReadOnly m_Sync As New Object
    Private ReadOnly m_Tables As New Dictionary(Of String, List(Of dbPacket))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Clients As New List(Of ClientLink)
    Private m_Listener As TcpListener
    ' What is pushed on the next tick once the answer to the request in hand is sent.
    Private Const TickMs As Integer = 500
    Private ReadOnly m_AfterAnswer As New List(Of Action)

    ''' <summary>One connected client: its link, and the monitors and live lists it asked for.</summary>
    Private Class ClientLink
        Public Client As TcpClient
        Public Writer As BinaryWriter
        Public LoggedIn As Boolean
        Public ReadOnly Monitors As New Dictionary(Of String, dbPacket)
        Public ReadOnly Lists As New Dictionary(Of String, dbPacket)
    End Class

    Public Sub New(sDataFile As String)
        For Each sLine As String In File.ReadAllLines(sDataFile)
            If sLine.Trim.Length = 0 OrElse sLine.StartsWith("#") Then Continue For
            Dim parts() As String = sLine.Split(";"c)
            Dim row As New dbPacket(parts(0))
            For Each sPair As String In parts.Skip(1)
                Dim i As Integer = sPair.IndexOf("="c)
                row.Value(sPair.Substring(0, i)) = sPair.Substring(i + 1)
            Next
            Table(parts(0)).Add(row)
        Next
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Listens on 127.0.0.1 (port 0 takes a free one).</summary>
    Public Sub Start(iPort As Integer)
        m_Listener = New TcpListener(IPAddress.Loopback, iPort)
        m_Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        m_Listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start(m_Listener)
    End Sub

    ''' <summary>Stops listening and drops every client.</summary>
    Public Sub [Stop]()
        m_Listener.Stop()
        SyncLock m_Sync
            For Each c As ClientLink In m_Clients
                c.Client.Close()
            Next
            m_Clients.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptLoop(oListener As Object)
        Dim listener As TcpListener = CType(oListener, TcpListener)
        Try
            Do
                Dim c As New ClientLink With {.Client = listener.AcceptTcpClient()}
                c.Writer = New BinaryWriter(c.Client.GetStream())
                SyncLock m_Sync
                    m_Clients.Add(c)
                End SyncLock
                Dim t As New Thread(AddressOf ClientLoop) With {.IsBackground = True}
                t.Start(c)
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub ClientLoop(oClient As Object)
        Dim c As ClientLink = CType(oClient, ClientLink)
        Try
            Dim reader As New BinaryReader(c.Client.GetStream())
            Do
                Dim request As dbPacket = dbPacket.Read(reader)
                SyncLock m_Sync
                    Dim answer As dbPacket = Handle(c, request)
                    answer.Value("Kind") = "RES"
                    answer.Value("RequestId") = request.Value("RequestId")
                    Post(c, answer)
                    If m_AfterAnswer.Count > 0 Then
                        Dim after As List(Of Action) = m_AfterAnswer.ToList
                        m_AfterAnswer.Clear()
                        ThreadPool.QueueUserWorkItem(Sub() Later(after))
                    End If
                End SyncLock
            Loop
        Catch ex As Exception
            SyncLock m_Sync
                m_Clients.Remove(c)
            End SyncLock
            c.Client.Close()
        End Try
    End Sub

    ''' <summary>Runs on the server's next timer tick, as the real server sends initial values.</summary>
    Private Sub Later(actions As List(Of Action))
        Thread.Sleep(TickMs)
        SyncLock m_Sync
            actions.ForEach(Sub(a) a())
        End SyncLock
    End Sub

    Private Sub Post(c As ClientLink, p As dbPacket)
        Try
            SyncLock c
                p.Write(c.Writer)
                c.Writer.Flush()
            End SyncLock
        Catch ex As Exception
            c.Client.Close()
        End Try
    End Sub

    Private Function Table(sKind As String) As List(Of dbPacket)
        If Not m_Tables.ContainsKey(sKind) Then m_Tables(sKind) = New List(Of dbPacket)
        Return m_Tables(sKind)
    End Function

    Private Shared Function Answer(bSuccess As Boolean, Optional sCode As String = "", Optional sText As String = "") As dbPacket
        Dim p As New dbPacket("Answer")
        p.Value("Success") = bSuccess
        p.Value("ErrorCode") = sCode
        p.Value("ErrorText") = sText
        Return p
    End Function

    Private Shared Function WithEntities(rows As IEnumerable(Of dbPacket)) As dbPacket
        Dim p As dbPacket = Answer(True)
        Dim list As dbPacket = p.SubPacket("Entities", True)
        For Each row As dbPacket In rows
            Dim e As dbPacket = row.Clone
            e.Name = CStr(list.SubPackets.Count)
            list.SetSubPacket(e)
        Next
        Return p
    End Function

    Private Shared Function WithResult(oResult As dbPacket) As dbPacket
        Dim p As dbPacket = Answer(CStr(oResult.Value("Result", "SUCCESS")) = "SUCCESS")
        oResult.Name = "Result"
        p.SetSubPacket(oResult)
        Return p
    End Function

    ''' <summary>A row matches when, for each field of the filter, it holds one of the values given for it.</summary>
    Private Shared Function Matches(oFilter As dbPacket, row As dbPacket) As Boolean
        If oFilter Is Nothing Then Return True
        For Each grp In oFilter.SubPackets.GroupBy(Function(f) CStr(f.Value("Field")), StringComparer.OrdinalIgnoreCase)
            Dim sHas As String = CStr(row.Value(grp.Key, ""))
            If Not grp.Any(Function(f) String.Equals(CStr(f.Value("Value")), sHas, StringComparison.OrdinalIgnoreCase)) Then Return False
        Next
        Return True
    End Function

    Private Function Find(sKind As String, oFilter As dbPacket) As List(Of dbPacket)
        Return Table(sKind).Where(Function(row) Matches(oFilter, row)).ToList
    End Function

    Private Function FindRow(sKind As String, sField As String, sValue As Object) As dbPacket
        Return Table(sKind).FirstOrDefault(Function(row) String.Equals(CStr(row.Value(sField, "")), CStr(sValue), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The fields asked for; Equipment\... is taken from the device's equipment.</summary>
    Private Function Project(row As dbPacket, sFields As String) As dbPacket
        Dim p As New dbPacket("Entity")
        p.Id = row.Id
        For Each sField As String In sFields.Split(","c)
            If sField.StartsWith("Equipment\", StringComparison.OrdinalIgnoreCase) Then
                Dim equipment As dbPacket = FindRow("EQUIPMENT", "Id", row.Value("EquipmentId", ""))
                If equipment IsNot Nothing Then p.Value(sField) = equipment.Value(sField.Substring(10))
            Else
                p.Value(sField) = row.Value(sField)
            End If
        Next
        Return p
    End Function

    Private Function Handle(c As ClientLink, request As dbPacket) As dbPacket
        Dim sOperation As String = CStr(request.Value("Operation"))
        Dim sEntity As String = CStr(request.Value("Entity", ""))
        Dim oFilter As dbPacket = request.SubPacket("Filter", False)
        If sOperation = "LOGIN" Then
            Dim user As dbPacket = FindRow("USER", "Name", request.Value("User", ""))
            c.LoggedIn = user IsNot Nothing AndAlso CStr(user.Value("Password")) = CStr(request.Value("Password", ""))
            If c.LoggedIn Then Return Answer(True)
            Return Answer(False, "LOGIN", "Invalid user or password")
        End If
        If Not c.LoggedIn Then Return Answer(False, "NOTLOGGEDIN", "Not logged in")

        Select Case sOperation
            Case "GETENTITIES"
                Dim sFields As String = CStr(request.Value("Fields"))
                If CStr(request.Value("Live")) = "True" Then
                    Dim list As dbPacket = If(oFilter, New dbPacket("Filter")).Clone
                    list.Value("Fields") = sFields
                    c.Lists(CStr(request.Value("ListId"))) = list
                End If
                Return WithEntities(Find(sEntity, oFilter).Select(Function(row) Project(row, sFields)))
            Case "GET"
                Return WithEntities(Find(sEntity, oFilter))
            Case "COMMAND"
                Dim p As dbPacket = request.SubPacket("Packet", True)
                If sEntity = "SESSION" AndAlso CStr(request.Value("Command")) = "GetLocations" Then
                    Dim result As New dbPacket("Result")
                    Dim locations As dbPacket = result.SubPacket("Locations", True)
                    For Each row As dbPacket In Table("LOCATION")
                        Dim loc As dbPacket = row.Clone
                        loc.Name = "Loc" & row.Id
                        locations.SetSubPacket(loc)
                    Next
                    Return WithResult(result)
                End If
                p.Value("Entity") = sEntity
                p.Value("Command") = request.Value("Command")
                Return WithResult(Execute(p))
            Case "SEND"
                Return WithResult(Execute(request.SubPacket("Packet", True)))
            Case "MONITOR"
                Dim sId As String = CStr(request.Value("MonitorId"))
                Dim monitor As dbPacket = If(oFilter, New dbPacket("Filter")).Clone
                monitor.Value("Entity") = sEntity
                c.Monitors(sId) = monitor
                ' The initial values follow the answer, on the next tick.
                If CStr(request.Value("Options", "")).Contains("InitialValues") Then
                    Dim rows As List(Of dbPacket) = If(sEntity = "DEVICE", Find("DEVICE", oFilter), m_Connections.Where(Function(x) Matches(oFilter, x)).ToList)
                    For Each row As dbPacket In rows
                        m_AfterAnswer.Add(Sub() PostMonitor(c, sId, If(sEntity = "DEVICE", "UPDATE", "ADD"), If(sEntity = "DEVICE", DeviceState(row), ConnectionData(row))))
                    Next
                End If
                Return Answer(True)
            Case "MONITOREND"
                c.Monitors.Remove(CStr(request.Value("MonitorId")))
                Return Answer(True)
            Case "RESOURCE"
                Return Answer(False, "NOLICENSE", "No licence can be granted")
            Case "CREATE"
                If sEntity <> "DEVICE" Then Return Answer(False, "NOTSUPPORTED", "Only devices are created")
                Dim row As dbPacket = request.SubPacket("Values", True).Clone
                row.Name = "DEVICE"
                row.Id = Guid.NewGuid.ToString
                For Each sDefault As String In {"State=ONLINE", "DndState=OFF", "ForwardState=OFF", "AgentState=LOGGEDOUT"}
                    Dim kv() As String = sDefault.Split("="c)
                    If row.Value(kv(0)) Is Nothing Then row.Value(kv(0)) = kv(1)
                Next
                Table("DEVICE").Add(row)
                PushList(row, "ADDED", "")
                Return RowsAffected(1, row.Id)
            Case "SET"
                Dim values As dbPacket = request.SubPacket("Values", True)
                Dim rows As List(Of dbPacket) = If(sEntity = "CALL", m_Connections.Select(Function(x) x.SubPacket("Call", True)).Distinct.Where(Function(x) Matches(oFilter, x)).ToList, Find(sEntity, oFilter))
                For Each row As dbPacket In rows
                    row.CopyFrom(values)
                    If sEntity = "DEVICE" Then PushList(row, "UPDATED", String.Join(",", values.Names))
                Next
                Return RowsAffected(rows.Count)
            Case "DELETE"
                Dim rows As List(Of dbPacket) = Find(sEntity, oFilter)
                For Each row As dbPacket In rows
                    Table(sEntity).Remove(row)
                    If sEntity = "DEVICE" Then PushList(row, "REMOVED", "")
                Next
                Return RowsAffected(rows.Count)
            Case "PING"
                Return Answer(True)
        End Select
        Return Answer(False, "NOTSUPPORTED", "Unknown request " & sOperation)
    End Function

    Private Shared Function RowsAffected(iRows As Integer, Optional sId As String = Nothing) As dbPacket
        Dim result As New dbPacket("Result")
        result.Value("RowsAffected") = iRows
        result.Value("Id") = sId
        Return WithResult(result)
    End Function

    Private Sub PostMonitor(c As ClientLink, sMonitorId As String, sEvent As String, data As dbPacket)
        Dim p As New dbPacket("Push")
        p.Value("Kind") = "MON"
        p.Value("MonitorId") = sMonitorId
        p.Value("Event") = sEvent
        data.Name = "Data"
        p.SetSubPacket(data)
        Post(c, p)
    End Sub

    ''' <summary>Reports to each monitor of sEntity whose filter the row matches.</summary>
    Private Sub PushMonitors(sEntity As String, row As dbPacket, sEvent As String, data As dbPacket)
        For Each c As ClientLink In m_Clients.ToList
            For Each m In c.Monitors.ToList
                If CStr(m.Value.Value("Entity")) = sEntity AndAlso Matches(m.Value, row) Then PostMonitor(c, m.Key, sEvent, data.Clone)
            Next
        Next
    End Sub

    ''' <summary>Reports a device added, removed or changed to each live list whose filter it matches.</summary>
    Private Sub PushList(row As dbPacket, sEvent As String, sChanges As String)
        For Each c As ClientLink In m_Clients.ToList
            For Each list In c.Lists.ToList
                If Not Matches(list.Value, row) Then Continue For
                Dim p As New dbPacket("Push")
                p.Value("Kind") = "LIST"
                p.Value("ListId") = list.Key
                p.Value("Event") = sEvent
                p.Value("Changes") = sChanges
                Dim data As dbPacket = Project(row, CStr(list.Value.Value("Fields")))
                data.Name = "Data"
                p.SetSubPacket(data)
                Post(c, p)
            Next
        Next
    End Sub

    Private Shared Function DeviceState(row As dbPacket) As dbPacket
        Dim p As New dbPacket("Data")
        p.Id = row.Id
        p.Value("Values\State") = row.Value("State")
        Return p
    End Function

    ''' <summary>A device's State (ONLINE, OFFLINE, NOMONITOR, NOCALLS, NOLICENSE), reported to its monitors.</summary>
    Public Sub SetDeviceState(sShortName As String, sState As String)
        SyncLock m_Sync
            Dim row As dbPacket = FindRow("DEVICE", "ShortName", sShortName)
            If row Is Nothing Then Return
            row.Value("State") = UCase(sState)
            PushMonitors("DEVICE", row, "UPDATE", DeviceState(row))
        End SyncLock
    End Sub
End Class
