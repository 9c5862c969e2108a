' Stand-in for the UC server (see Server.vb): its plain call model. A connection is one device's
' leg of a call; the legs of one call share its Call packet. Every change goes to the CONNECTION
' monitors of the leg's device, and a leg that ends goes as "REMOVE".

Partial Public Class Server
    Private ReadOnly m_Connections As New List(Of dbPacket)
    Private m_NextTrunk As Integer = 0

    ''' <summary>The legs as they stand now (copies).</summary>
    Public Function Connections() As List(Of dbPacket)
        SyncLock m_Sync
            Return m_Connections.Select(Function(x) x.Clone).ToList
        End SyncLock
    End Function

    ''' <summary>The devices as they stand now (copies).</summary>
    Public Function Devices() As List(Of dbPacket)
        SyncLock m_Sync
            Return Table("DEVICE").Select(Function(x) x.Clone).ToList
        End SyncLock
    End Function

    Private Shared Function ConnectionData(conn As dbPacket) As dbPacket
        Dim p As New dbPacket("Data")
        p.Id = conn.Id
        Dim values As dbPacket = conn.Clone
        values.Name = "Values"
        p.SetSubPacket(values)
        Return p
    End Function

    Private Sub Push(conn As dbPacket, sEvent As String)
        PushMonitors("CONNECTION", conn, sEvent, ConnectionData(conn))
    End Sub

    Private Sub SetState(conn As dbPacket, sState As String)
        conn.Value("State") = sState
        Push(conn, "UPDATE")
    End Sub

    Private Sub EndLeg(conn As dbPacket)
        If Not m_Connections.Remove(conn) Then Return
        conn.Value("State") = "DISCONNECTED"
        Push(conn, "REMOVE")
    End Sub

    Private Function Legs(sCallId As Object) As List(Of dbPacket)
        Return m_Connections.Where(Function(x) CStr(x.Value("CallId")) = CStr(sCallId)).ToList
    End Function

    Private Function OtherLegs(conn As dbPacket) As List(Of dbPacket)
        Return Legs(conn.Value("CallId")).Where(Function(x) x IsNot conn).ToList
    End Function

    Private Function Device(sNumber As Object) As dbPacket
        Return FindRow("DEVICE", "ShortName", sNumber)
    End Function

    Private Shared Sub SetContact(p As dbPacket, sPath As String, sTel As Object, sName As Object)
        p.Value(sPath & "\Tel") = sTel
        p.Value(sPath & "\DisplayName") = sName
    End Sub

    Private Function NewCall(sCallId As String, sFrom As String, sFromName As Object, sTo As String, bExternal As Boolean) As dbPacket
        Dim callee As dbPacket = Device(sTo)
        Dim p As New dbPacket("Call")
        p.Id = If(String.IsNullOrEmpty(sCallId), Guid.NewGuid.ToString, sCallId)
        p.Value("Reason") = "DIRECT"
        SetContact(p, "CallerContact", sFrom, sFromName)
        SetContact(p, "CalledContact", sTo, If(callee Is Nothing, Nothing, callee.Value("Name")))
        p.Value("CalledContact\LiteralTel") = sTo
        p.Value("External") = If(bExternal, 1, 0)
        If bExternal Then
            m_NextTrunk += 1
            p.Value("Trunk") = "T" & m_NextTrunk
        End If
        Return p
    End Function

    Private Function NewLeg(dev As dbPacket, oCall As dbPacket, sId As String, sDirection As String, sState As String, Optional sReason As String = Nothing, Optional redirecting As dbPacket = Nothing) As dbPacket
        Dim conn As New dbPacket("Connection")
        conn.Id = If(String.IsNullOrEmpty(sId), Guid.NewGuid.ToString, sId)
        conn.Value("DeviceId") = dev.Id
        conn.Value("CallId") = oCall.Id
        conn.Value("State") = sState
        conn.Value("Direction") = sDirection
        conn.Value("Reason") = sReason
        SetContact(conn, "Contact", dev.Value("ShortName"), dev.Value("Name"))
        If redirecting IsNot Nothing Then
            conn.Value("RedirectingTel") = redirecting.Value("ShortName")
            conn.Value("RedirectingName") = redirecting.Value("Name")
        End If
        conn.SetSubPacket(oCall)
        m_Connections.Add(conn)
        Push(conn, "ADD")
        Return conn
    End Function

    ''' <summary>The caller's leg goes DIALING then RINGBACK; a device called rings, one in DND answers BUSY.
    ''' A device that is OFFLINE or NOCALLS makes no call.</summary>
    Private Function MakeCall(dev As dbPacket, sDestination As String, sConnectionId As String, sCallId As String) As Boolean
        If {"OFFLINE", "NOCALLS"}.Contains(CStr(dev.Value("State"))) OrElse String.IsNullOrEmpty(sDestination) Then Return False
        Dim callee As dbPacket = Device(sDestination)
        Dim oCall As dbPacket = NewCall(sCallId, CStr(dev.Value("ShortName")), dev.Value("Name"), sDestination, callee Is Nothing)
        Dim conn As dbPacket = NewLeg(dev, oCall, sConnectionId, "O", "DIALING")
        If callee IsNot Nothing AndAlso CStr(callee.Value("DndState")) = "ON" Then
            SetState(conn, "BUSY")
            Return True
        End If
        SetState(conn, "RINGBACK")
        If callee IsNot Nothing Then NewLeg(callee, oCall, Nothing, "I", "RINGING")
        Return True
    End Function

    Private Sub Connect(conn As dbPacket)
        SetState(conn, "CONNECTED")
        For Each other As dbPacket In OtherLegs(conn).Where(Function(x) CStr(x.Value("State")) = "RINGBACK")
            SetState(other, "CONNECTED")
        Next
    End Sub

    ''' <summary>The leg ends, and the other leg of a two-party call too.</summary>
    Private Sub Hangup(conn As dbPacket)
        EndLeg(conn)
        Dim others As List(Of dbPacket) = OtherLegs(conn)
        If others.Count = 1 Then EndLeg(others(0))
    End Sub

    ''' <summary>A command packet (Entity, Command, Id, ...) from Send or dbCommand; Result SUCCESS or FAILURE.</summary>
    Private Function Execute(p As dbPacket) As dbPacket
        Dim result As New dbPacket("Result")
        result.Value("Result") = If(Run(p), "SUCCESS", "FAILURE")
        Return result
    End Function

    Private Function Run(p As dbPacket) As Boolean
        Dim sCommand As String = UCase(CStr(p.Value("Command", "")))
        Dim sDestination As String = CStr(p.Value("Destination", ""))
        If CStr(p.Value("Entity")) = "DEVICE" Then
            Dim dev As dbPacket = FindRow("DEVICE", "Id", p.Value("Id", ""))
            If dev Is Nothing Then Return False
            Select Case sCommand
                Case "MAKECALL"
                    Return MakeCall(dev, sDestination, CStr(p.Value("NewConnectionId", "")), CStr(p.Value("NewCallId", "")))
                Case "PICKUP"
                    Dim ringing As dbPacket = m_Connections.FirstOrDefault(Function(x) CStr(x.Value("Contact\Tel")) = sDestination AndAlso CStr(x.Value("State")) = "RINGING")
                    If ringing Is Nothing Then Return False
                    Dim oCall As dbPacket = ringing.SubPacket("Call", True)
                    EndLeg(ringing)
                    oCall.Value("Reason") = "PICKUP"
                    Connect(NewLeg(dev, oCall, Nothing, "I", "CONNECTED", "PICKUP"))
                Case "FEATURE"
                    Dim sField As String = If(UCase(CStr(p.Value("Feature"))) = "DND", "DndState", "ForwardState")
                    dev.Value(sField) = p.Value("State")
                    PushList(dev, "UPDATED", sField)
                Case "AGENTSTATE", "AGENTLOGOUT"
                    dev.Value("AgentState") = If(sCommand = "AGENTLOGOUT", "LOGGEDOUT", p.Value("AgentState"))
                    dev.Value("AgentReason") = p.Value("Reason")
                    PushList(dev, "UPDATED", "AgentState")
                Case Else
                    Return False
            End Select
            Return True
        End If

        Dim conn As dbPacket = m_Connections.FirstOrDefault(Function(x) x.Id = CStr(p.Value("Id", "")))
        Dim consult As dbPacket = m_Connections.FirstOrDefault(Function(x) x.Id = CStr(p.Value("ConsultId", "")))
        If conn Is Nothing Then Return False
        Dim owner As dbPacket = FindRow("DEVICE", "Id", conn.Value("DeviceId"))
        Select Case sCommand
            Case "ANSWER"
                Connect(conn)
            Case "HANGUP"
                Hangup(conn)
            Case "HOLD"
                SetState(conn, "HELD")
            Case "UNHOLD"
                SetState(conn, "CONNECTED")
            Case "TRANSFERBLIND", "DEFLECT"
                ' TransferBlind: the other party's call goes on to Destination. Deflect: the ringing call moves there.
                Dim oCall As dbPacket = conn.SubPacket("Call", True)
                Dim sReason As String = If(sCommand = "DEFLECT", "REDIRECT", "TRANSFER")
                EndLeg(conn)
                oCall.Value("Reason") = sReason
                Dim callee As dbPacket = Device(sDestination)
                SetContact(oCall, "CalledContact", sDestination, If(callee Is Nothing, Nothing, callee.Value("Name")))
                For Each other As dbPacket In Legs(oCall.Id)
                    other.Value("Reason") = sReason
                    SetState(other, "RINGBACK")
                Next
                If callee IsNot Nothing Then NewLeg(callee, oCall, Nothing, "I", "RINGING", sReason, If(sCommand = "DEFLECT", owner, Nothing))
            Case "SETUPTRANSFER"
                SetState(conn, "HELDXFER")
                Return MakeCall(owner, sDestination, CStr(p.Value("NewConnectionId", "")), CStr(p.Value("NewCallId", "")))
            Case "TRANSFERCOMPLETE", "CONFERENCECOMPLETE"
                If consult Is Nothing Then Return False
                If sCommand = "CONFERENCECOMPLETE" Then
                    SetState(conn, "CONFERENCED")
                    SetState(consult, "CONFERENCED")
                    Return True
                End If
                ' The two far parties are joined on the held call, and both local legs end.
                Dim oCall As dbPacket = conn.SubPacket("Call", True)
                Dim farA As List(Of dbPacket) = OtherLegs(conn)
                Dim farB As List(Of dbPacket) = OtherLegs(consult)
                Dim consultCall As dbPacket = consult.SubPacket("Call", True)
                EndLeg(conn)
                EndLeg(consult)
                Dim sSide As String = If(CStr(oCall.Value("CallerContact\Tel")) = CStr(owner.Value("ShortName")), "CallerContact", "CalledContact")
                SetContact(oCall, sSide, consultCall.Value("CalledContact\Tel"), consultCall.Value("CalledContact\DisplayName"))
                oCall.Value("Reason") = "TRANSFER"
                For Each leg As dbPacket In farA.Concat(farB)
                    leg.Value("CallId") = oCall.Id
                    leg.SetSubPacket(oCall)
                    leg.Value("Reason") = "TRANSFER"
                    SetState(leg, If(CStr(leg.Value("State")) = "RINGING", "RINGING", "CONNECTED"))
                Next
            Case "TRANSFERCANCEL"
                If consult Is Nothing OrElse CStr(conn.Value("State")) <> "HELDXFER" OrElse CStr(consult.Value("DeviceId")) <> CStr(conn.Value("DeviceId")) Then Return False
                Hangup(consult)
                SetState(conn, "CONNECTED")
            Case "SENDDTMF"
                conn.Value("DTMF") = CStr(conn.Value("DTMF", "")) & CStr(p.Value("DTMF"))
                Console.WriteLine("DTMF " & CStr(owner.Value("ShortName")) & ": " & CStr(p.Value("DTMF")))
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>An outside number calls a device (External 1, on a trunk).</summary>
    Public Sub ExternalCall(sFrom As String, sTo As String)
        SyncLock m_Sync
            Dim callee As dbPacket = Device(sTo)
            If callee IsNot Nothing Then NewLeg(callee, NewCall(Nothing, sFrom, Nothing, sTo, True), Nothing, "I", "RINGING")
        End SyncLock
    End Sub

    ''' <summary>The outside number called answers.</summary>
    Public Sub ExternalAnswer(sNumber As String)
        SyncLock m_Sync
            For Each conn As dbPacket In m_Connections.Where(Function(x) CStr(x.Value("Call\External")) = "1" AndAlso CStr(x.Value("Call\CalledContact\Tel")) = sNumber AndAlso CStr(x.Value("State")) = "RINGBACK").ToList
                SetState(conn, "CONNECTED")
            Next
        End SyncLock
    End Sub

    ''' <summary>The outside number hangs up: every call with it ends.</summary>
    Public Sub ExternalHangup(sNumber As String)
        SyncLock m_Sync
            For Each conn As dbPacket In m_Connections.Where(Function(x) CStr(x.Value("Call\External")) = "1" AndAlso (CStr(x.Value("Call\CalledContact\Tel")) = sNumber OrElse CStr(x.Value("Call\CallerContact\Tel")) = sNumber)).ToList
                EndLeg(conn)
            Next
        End SyncLock
    End Sub
End Class
