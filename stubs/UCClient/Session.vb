' Stand-in for the maker's UCClient library, which can't be had here (see README): the session to
' the UC server. It connects over TCP to the stand-in in stubs/UCServer ("host" or "host:port",
' port 21050 by default), sends requests and waits for their answers. What the server pushes is
' raised in order on an event thread of its own, so a handler may wait for a lock that a caller
' holds while it waits for an answer.

Imports System.Net.Sockets

Public Class Session
    Implements IDisposable

    Public Event AsyncEvent(sEventCategory As String, sEventName As String, xPacket As dbPacket)
    Public Event AsyncMonitor(sMonitorId As String, sEventName As String, xPacket As dbPacket)
    Public Event AsyncResponse(sRequestId As String, Result As dbResult)

    Private Const DefaultPort As Integer = 21050
    Private Const RequestTimeoutMs As Integer = 10000

    Private m_Client As TcpClient
    Private m_Reader As BinaryReader
    Private m_Writer As BinaryWriter
    Private m_EventThread As Thread
    Private m_Connected As Boolean
    Private m_Closing As Boolean
    Private m_NextId As Integer
    ' Request id -> answer; Nothing until the answer comes.
    Private ReadOnly m_Answers As New Dictionary(Of String, dbPacket)
    ' Pushed packets waiting for the event thread, and how many were queued and raised so far.
    Private ReadOnly m_Events As New Queue(Of dbPacket)
    Private m_Queued, m_Raised As Integer
    Private ReadOnly m_Lists As New Dictionary(Of String, Entities)

    Public ReadOnly Property Connected As Boolean
        Get
            Return m_Connected
        End Get
    End Property

    Public Function AutoConnect(sServer As String, sApplication As String, sUser As String, sPassword As String, sResource As String) As dbResult
        Dim sHost As String = sServer
        Dim iPort As Integer = DefaultPort
        Dim i As Integer = sServer.LastIndexOf(":"c)
        If i > 0 Then
            sHost = sServer.Substring(0, i)
            iPort = CInt(sServer.Substring(i + 1))
        End If
        Try
            m_Client = New TcpClient()
            m_Client.Connect(sHost, iPort)
            Dim stream As NetworkStream = m_Client.GetStream()
            m_Reader = New BinaryReader(stream)
            m_Writer = New BinaryWriter(stream)
        Catch ex As Exception
            Return Failure("NOCONNECTION", ex.Message)
        End Try
        m_Connected = True
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "UCClient reader"}
        reader.Start()
        m_EventThread = New Thread(AddressOf EventLoop) With {.IsBackground = True, .Name = "UCClient events"}
        m_EventThread.Start()

        Dim p As New dbPacket("Login")
        p.Value("User") = sUser
        p.Value("Password") = sPassword
        p.Value("Application") = sApplication
        p.Value("Resource") = sResource
        Dim res As dbResult = Request("LOGIN", p)
        If Not res.Success Then Disconnect()
        Return res
    End Function

    Public Function dbGetEntities(sEntity As String, oFilter As dbFilter, oFields As dbFields, bLive As Boolean) As Entities
        Dim list As New Entities With {.ListId = Guid.NewGuid.ToString, .Owner = Me}
        If bLive Then
            SyncLock m_Lists
                m_Lists(list.ListId) = list
            End SyncLock
        End If
        Dim p As dbPacket = NewRequest(sEntity, oFilter)
        p.Value("Fields") = oFields.List
        p.Value("ListId") = list.ListId
        p.Value("Live") = bLive
        Dim res As dbResult = Request("GETENTITIES", p)
        If Not res.Success Then
            EndList(list)
            Return Nothing
        End If
        For Each e As dbPacket In res.EntityList
            list.Add(New Entity(e))
        Next
        Return list
    End Function

    Public Function dbGet(sEntity As String, oFilter As dbFilter) As dbResult
        Return Request("GET", NewRequest(sEntity, oFilter))
    End Function

    Public Function dbCommand(sEntity As String, sCommand As String, oPacket As dbPacket) As dbResult
        Dim p As dbPacket = NewRequest(sEntity, Nothing)
        p.Value("Command") = sCommand
        p.SetSubPacket(WithName(oPacket, "Packet"))
        Return Request("COMMAND", p)
    End Function

    Public Function dbMonitor(sEntity As String, sMonitorId As String, oFilter As dbFilter, oValues As Object, oFields As dbFields, oOptions As dbOptions, sDuplicates As String, oContext As Object) As dbResult
        Dim p As dbPacket = NewRequest(sEntity, oFilter)
        p.Value("MonitorId") = sMonitorId
        p.Value("Fields") = oFields.List
        If oOptions IsNot Nothing Then p.Value("Options") = oOptions.List
        Return Request("MONITOR", p)
    End Function

    Public Function dbMonitorEnd(sMonitorId As String) As dbResult
        Dim p As New dbPacket("Request")
        p.Value("MonitorId") = sMonitorId
        Return Request("MONITOREND", p)
    End Function

    ''' <summary>Sends a command without waiting; its answer comes as AsyncResponse.</summary>
    Public Function Send(oPacket As dbPacket) As String
        Dim p As New dbPacket("Request")
        p.SetSubPacket(WithName(oPacket, "Packet"))
        Dim sId As String = "PENDING:" & Interlocked.Increment(m_NextId)
        Write("SEND", sId, p)
        Return sId
    End Function

    Public Function RequestResource(sName As String, iCount As Integer, Optional sText As String = "") As dbResult
        Dim p As New dbPacket("Request")
        p.Value("Name") = sName
        p.Value("Count") = iCount
        p.Value("Text") = sText
        Return Request("RESOURCE", p)
    End Function

    ' A change to entities returns after the live lists have raised what it changed.
    Public Function dbCreate(sEntity As String, oValues As dbPacket) As dbResult
        Dim p As dbPacket = NewRequest(sEntity, Nothing)
        p.SetSubPacket(WithName(oValues, "Values"))
        Return Request("CREATE", p, True)
    End Function

    Public Function dbSet(sEntity As String, oFilter As dbFilter, oValues As dbPacket, Optional oContext As Object = Nothing, Optional sDuplicates As String = "") As dbResult
        Dim p As dbPacket = NewRequest(sEntity, oFilter)
        p.SetSubPacket(WithName(oValues, "Values"))
        Return Request("SET", p, True)
    End Function

    Public Function dbDelete(sEntity As String, oFilter As dbFilter) As dbResult
        Return Request("DELETE", NewRequest(sEntity, oFilter), True)
    End Function

    Public Function Ping(sText As String) As dbResult
        Dim p As New dbPacket("Request")
        p.Value("Text") = sText
        Return Request("PING", p)
    End Function

    ''' <summary>Closes the link on purpose: no DISCONNECTED event follows.</summary>
    Public Sub Disconnect()
        m_Closing = True
        m_Connected = False
        If m_Client IsNot Nothing Then m_Client.Close()
        SyncLock m_Answers
            Monitor.PulseAll(m_Answers)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

    Friend Sub EndList(oList As Entities)
        SyncLock m_Lists
            m_Lists.Remove(oList.ListId)
        End SyncLock
    End Sub

    Private Shared Function NewRequest(sEntity As String, oFilter As dbFilter) As dbPacket
        Dim p As New dbPacket("Request")
        p.Value("Entity") = sEntity
        If oFilter IsNot Nothing Then p.SetSubPacket(oFilter.Packet.Clone)
        Return p
    End Function

    Private Shared Function WithName(oPacket As dbPacket, sName As String) As dbPacket
        Dim p As dbPacket = If(oPacket Is Nothing, New dbPacket, oPacket.Clone)
        p.Name = sName
        Return p
    End Function

    Private Shared Function Failure(sCode As String, sText As String) As dbResult
        Return New dbResult With {.ErrorCode = sCode, .ErrorText = sText}
    End Function

    Private Function Write(sOperation As String, sRequestId As String, p As dbPacket) As Boolean
        p.Value("Kind") = "REQ"
        p.Value("Operation") = sOperation
        p.Value("RequestId") = sRequestId
        Try
            SyncLock Me
                p.Write(m_Writer)
                m_Writer.Flush()
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Sends a request and waits for its answer; with bFence, also for the event thread to
    ''' raise what was pushed before the answer.</summary>
    Private Function Request(sOperation As String, p As dbPacket, Optional bFence As Boolean = False) As dbResult
        If Not m_Connected Then Return Failure("NOTCONNECTED", "Not connected")
        Dim sId As String = CStr(Interlocked.Increment(m_NextId))
        SyncLock m_Answers
            m_Answers(sId) = Nothing
        End SyncLock
        Dim answer As dbPacket = Nothing
        If Write(sOperation, sId, p) Then
            Dim limit As Date = Now.AddMilliseconds(RequestTimeoutMs)
            SyncLock m_Answers
                Do While m_Answers(sId) Is Nothing AndAlso m_Connected AndAlso Now < limit
                    Monitor.Wait(m_Answers, 200)
                Loop
                answer = m_Answers(sId)
                m_Answers.Remove(sId)
            End SyncLock
        End If
        If answer Is Nothing Then Return Failure(If(m_Connected, "TIMEOUT", "NOTCONNECTED"), "No answer from the server")
        If bFence AndAlso Thread.CurrentThread IsNot m_EventThread Then
            Dim iQueued As Integer = CInt(answer.Value("_Queued"))
            SyncLock m_Events
                Do While m_Raised < iQueued AndAlso m_Connected
                    Monitor.Wait(m_Events, 200)
                Loop
            End SyncLock
        End If
        Return ToResult(answer)
    End Function

    Private Shared Function ToResult(answer As dbPacket) As dbResult
        Dim res As New dbResult With {
            .Success = CStr(answer.Value("Success", "")) = "True",
            .Pending = CStr(answer.Value("Pending", "")) = "True",
            .ErrorCode = CStr(answer.Value("ErrorCode", "")),
            .ErrorText = CStr(answer.Value("ErrorText", ""))}
        res.Packet = If(answer.SubPacket("Result", False), res.Packet)
        Dim list As dbPacket = answer.SubPacket("Entities", False)
        If list IsNot Nothing Then
            res.EntityList.AddRange(list.SubPackets.OrderBy(Function(e) CInt(e.Name)))
        End If
        Return res
    End Function

    ''' <summary>Answers go to their waiting requests; everything else to the event thread.</summary>
    Private Sub ReadLoop()
        Try
            Do
                Dim p As dbPacket = dbPacket.Read(m_Reader)
                Dim sId As String = CStr(p.Value("RequestId", ""))
                If CStr(p.Value("Kind")) = "RES" AndAlso Not sId.StartsWith("PENDING:") Then
                    SyncLock m_Events
                        p.Value("_Queued") = m_Queued
                    End SyncLock
                    SyncLock m_Answers
                        If m_Answers.ContainsKey(sId) Then m_Answers(sId) = p
                        Monitor.PulseAll(m_Answers)
                    End SyncLock
                Else
                    Enqueue(p)
                End If
            Loop
        Catch ex As Exception
            Dim bWasUp As Boolean = m_Connected AndAlso Not m_Closing
            m_Connected = False
            SyncLock m_Answers
                Monitor.PulseAll(m_Answers)
            End SyncLock
            If bWasUp Then Enqueue(New dbPacket("Event", "Kind=EVT,Category=SESSION,Event=DISCONNECTED"))
            Enqueue(Nothing)
        End Try
    End Sub

    Private Sub Enqueue(p As dbPacket)
        SyncLock m_Events
            m_Events.Enqueue(p)
            m_Queued += 1
            Monitor.PulseAll(m_Events)
        End SyncLock
    End Sub

    ''' <summary>Raises the pushed packets in order, until the link is gone.</summary>
    Private Sub EventLoop()
        Do
            Dim p As dbPacket
            SyncLock m_Events
                Do While m_Events.Count = 0
                    Monitor.Wait(m_Events)
                Loop
                p = m_Events.Dequeue()
            End SyncLock
            If p Is Nothing Then Exit Do
            Try
                Dispatch(p)
            Catch ex As Exception
                ' A handler's error does not stop the events that follow.
            End Try
            SyncLock m_Events
                m_Raised += 1
                Monitor.PulseAll(m_Events)
            End SyncLock
        Loop
    End Sub

    Private Sub Dispatch(p As dbPacket)
        Dim data As dbPacket = p.SubPacket("Data", True)
        Select Case CStr(p.Value("Kind", ""))
            Case "RES"
                RaiseEvent AsyncResponse(CStr(p.Value("RequestId")), ToResult(p))
            Case "MON"
                RaiseEvent AsyncMonitor(CStr(p.Value("MonitorId")), CStr(p.Value("Event")), data)
            Case "EVT"
                RaiseEvent AsyncEvent(CStr(p.Value("Category")), CStr(p.Value("Event")), data)
            Case "LIST"
                Dim list As Entities = Nothing
                SyncLock m_Lists
                    m_Lists.TryGetValue(CStr(p.Value("ListId")), list)
                End SyncLock
                If list Is Nothing Then Return
                Select Case CStr(p.Value("Event"))
                    Case "ADDED" : list.OnAdded(data)
                    Case "REMOVED" : list.OnRemoved(data.Id)
                    Case "UPDATED" : list.OnUpdated(data, CStr(p.Value("Changes", "")))
                End Select
        End Select
    End Sub
End Class
