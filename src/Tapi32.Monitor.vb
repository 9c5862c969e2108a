' Turns monitor events from the session into TAPI line and call messages, and keeps per-line and
' per-call state in TapiObject entries. Device monitors (ids starting "UC-DEV") become
' LINE_LINEDEVSTATE messages. Connection monitors ("UC-CONN") create, update or close call objects
' and emit LINE_APPNEWCALL, LINE_CALLSTATE and LINE_CALLINFO. Messages go straight out through
' SendTspLineMessage/SendTspConnMessage when m_Special is specialTSP, and otherwise through
' QueueMessage or QueueMessageDelay. TapiCallState turns the state names in the packets into
' LINECALLSTATE codes for these messages.
Imports System.Threading
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Net.WebRequestMethods
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports UCClient
Imports Microsoft.Win32

Partial Public Class Tapi32

    Private Sub m_Session_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles m_Session.AsyncMonitor
        ' Every failing statement is logged by HandleError and then skipped by Resume Next, so an
        ' error partway through still lets the later messages be sent.
        On Error GoTo ErrorHandler

        ' Locking mrSync keeps each event's read-compare-store of oObject and LastState whole
        ' against any other code that locks the same object.
        SyncLock mrSync
            '----------------------------------------------------
            ' Process Event received from monitored node
            '----------------------------------------------------
            Dim nStateMode As Integer
            TapiDef.DebugOutput(2, "Monitor " & sMonitorId & ": " & sEventName & ", " & xPacket.DebugOutput)

            If VB.Left(sMonitorId, 6) = "UC-DEV" Then ' UC-DEV:{node-id}
                '---------------------------------------------------
                ' Device state has changed
                '---------------------------------------------------
                Dim cLine As TapiObject = FetchObject(xPacket.Value("Id").ToString)
                If cLine Is Nothing Then GoTo ExitHandler
                ' Creating an empty packet on the first event lets the Case Else check and the
                ' final store of "State" below work without a null test.
                If cLine.oObject Is Nothing Then cLine.oObject = New dbPacket

                ' -1 marks "send nothing", and nReason travels as the second message parameter.
                ' For example, "nomonitor" upper-cases to "NOMONITOR" and gives OUTOFSERVICE with
                ' reason 1.
                Dim nState As Integer = -1
                Dim nReason As Integer = 0

                Select Case VB.UCase(xPacket.Value("Values\State"))
                    Case "ONLINE"
                        nState = TapiDef.LINEDEVSTATE_INSERVICE
                    Case "OFFLINE"
                        nState = TapiDef.LINEDEVSTATE_OUTOFSERVICE
                    Case "NOMONITOR"
                        nState = TapiDef.LINEDEVSTATE_OUTOFSERVICE
                        nReason = 1 'UC_STATE_NOMONITOR
                    Case "NOCALLS"
                        nState = TapiDef.LINEDEVSTATE_OUTOFSERVICE
                        nReason = 2 'UC_STATE_NOCALLS
                    Case "NOLICENSE"
                        nState = TapiDef.LINEDEVSTATE_OUTOFSERVICE
                        nReason = 3 'UC_STATE_NO ' Set Offline and also simulates a reason
                    Case Else
                        ' Was possible that an NOMONITOR was queued on server while line
                        ' was getting online already.
                        If cLine.oObject.Value("State") = "OFFLINE" Then
                            nState = TapiDef.LINEDEVSTATE_INSERVICE
                        End If
                End Select

                ' Inform TAPI application
                If nState <> -1 Then
                    ' TSP mode delivers the message at once through the line object; the other
                    ' modes queue it with the line's handle and LineInstance.
                    If m_Special = specialTSP Then
                        SendTspLineMessage(cLine, TapiDef.LINE_LINEDEVSTATE, nState, nReason, 0)
                    Else
                        QueueMessage(cLine.Handle, TapiDef.LINE_LINEDEVSTATE, cLine.LineInstance, nState, nReason, 0)
                    End If
                End If

                ' Before changing state make sure that at least a line open was received and CallbackInstance is set. Currently the line open is
                ' async and UCServer's Timer period may run it before line open function is executed in  UCClient, thus AddObject is not yet executed.

                cLine.oObject.Value("State") = VB.UCase(xPacket.Value("Values\State"))
            ElseIf VB.Left(sMonitorId, 7) = "UC-CONN" Then

                ' Nothing here means this is the first event for the call, and the call object is
                ' created under InvokeNew.
                Dim cConnection As TapiObject = FetchObject(xPacket.Value("Id").ToString)
                Dim oValues As dbPacket = xPacket.SubPacket("Values", True)
                Dim hCall As Integer
                Dim iLineInstance As Integer
                ' Monitor the client status including last state, redirecting tel info and caller/called contacts and all line events.

                Dim nChangedEvents As Integer = TapiDef.LINECALLINFOSTATE_ALL

                ' A REMOVE marks the cached state COMPLETED and announces the end in the form each
                ' mode expects. ADP first gets DISCONNECTED with normal mode and then IDLE, Oak
                ' gets a delayed IDLE, and the remaining modes get IDLE alone.
                If sEventName = "REMOVE" Then
                    ' Indicate client side about disconnect and idle event and then remove tapiline to prevent further monitoring
                    If Not cConnection Is Nothing Then
                        cConnection.oObject.Value("State") = "COMPLETED"

                        If (m_Special = specialTSP) Then
                            Dim cLine As TapiObject = FetchObject(CInt(VB.Mid(sMonitorId, 9)))
                            SendTspConnMessage(cLine, cConnection, TapiDef.LINE_CALLSTATE, TapiDef.LINECALLSTATE_IDLE, 0, 0)
                        ElseIf (m_Special = specialADP) Then
                            QueueMessage(cConnection.Handle, TapiDef.LINE_CALLSTATE, cConnection.LineInstance, TapiDef.LINECALLSTATE_DISCONNECTED, TapiDef.LINEDISCONNECTMODE_NORMAL, 0)
                            QueueMessage(cConnection.Handle, TapiDef.LINE_CALLSTATE, cConnection.LineInstance, TapiDef.LINECALLSTATE_IDLE, 0, 0)
                        ElseIf (m_Special = specialOak) Then
                            QueueMessageDelay(cConnection.Handle, TapiDef.LINE_CALLSTATE, cConnection.LineInstance, TapiDef.LINECALLSTATE_IDLE, 0, 0, 1500) ' IdleState with some delay, else Oak fails to detect closed sometimes
                        Else
                            QueueMessage(cConnection.Handle, TapiDef.LINE_CALLSTATE, cConnection.LineInstance, TapiDef.LINECALLSTATE_IDLE, 0, 0)
                        End If
                    End If

                Else
                    If Not cConnection Is Nothing Then
                        ' When the options contain "AllCallInfoState" (any case), nChangedEvents
                        ' stays LINECALLINFOSTATE_ALL and nothing is compared.
                        If (InStr(m_SpecialOptions, "AllCallInfoState", vbTextCompare) = 0) Then
                            Dim oOldValues As dbPacket = cConnection.oObject
                            ' Each field is compared once, so each bit is added at most once and
                            ' += works like Or. For example, if only the reason and the caller tel
                            ' changed, the result is REASON + CALLERID.
                            nChangedEvents = 0
                            ' check if any of relevant monitored fields have changed
                            If oValues.Value("Call\Reason") <> oOldValues.Value("Call\Reason") Then nChangedEvents += TapiDef.LINECALLINFOSTATE_REASON
                            If oValues.Value("Call\CallerContact\Tel") <> oOldValues.Value("Call\CallerContact\Tel") Then nChangedEvents += TapiDef.LINECALLINFOSTATE_CALLERID
                            If oValues.Value("Call\CalledContact\Tel") <> oOldValues.Value("Call\CalledContact\Tel") Then nChangedEvents += TapiDef.LINECALLINFOSTATE_CALLEDID
                            If oValues.Value("Direction") <> oOldValues.Value("Direction") Then nChangedEvents += TapiDef.LINECALLINFOSTATE_ORIGIN
                            If oValues.Value("RedirectingTel") <> oOldValues.Value("RedirectingTel") Then nChangedEvents += TapiDef.LINECALLINFOSTATE_REDIRECTINGID
                            If oValues.Value("Call\Trunk") <> oOldValues.Value("Call\Trunk") Then nChangedEvents += TapiDef.LINECALLINFOSTATE_TRUNK
                        End If
                        ' With specialPureCT this block runs only when the options contain
                        ' "NewCallId". The next test then leaves out option strings that contain
                        ' "NoNewCallId".
                        If (m_Special <> specialPureCT) OrElse (InStr(m_SpecialOptions, "NewCallId", vbTextCompare) > 0) Then

                            If (InStr(m_SpecialOptions, "NoNewCallId", vbTextCompare) <= 0) Then

                                ' A different CallId on a known connection means the switch reused
                                ' it for a new call, unless the old one is still CREATING. Non-TSP
                                ' modes close the old call with IDLE and then build a new object;
                                ' TSP mode only sends CALLINFO and keeps updating the same object.
                                If (oValues.Value("CallId") <> cConnection.oObject.Value("CallId")) Then
                                    If cConnection.oObject.Value("State") <> "CREATING" Then
                                        If (m_Special = specialTSP) Then
                                            Dim cLine As TapiObject = FetchObject(CInt(VB.Mid(sMonitorId, 9)))
                                            If nChangedEvents Then SendTspConnMessage(cLine, cConnection, TapiDef.LINE_CALLINFO, nChangedEvents, 0, 0)
                                        Else
                                            cConnection.oObject.Value("State") = "COMPLETED"

                                            If (m_Special = specialOak) Then
                                                QueueMessageDelay(cConnection.Handle, TapiDef.LINE_CALLSTATE, cConnection.LineInstance, TapiDef.LINECALLSTATE_IDLE, 0, 0, 1500) ' IdleState with some delay, else Oak fails to detect closed sometimes
                                            Else

                                                QueueMessage(cConnection.Handle, TapiDef.LINE_CALLSTATE, cConnection.LineInstance, TapiDef.LINECALLSTATE_IDLE, 0, 0)
                                            End If
                                            ' Clearing cConnection makes bStateNew true at ExitSub, so
                                            ' the new call's state is always announced.
                                            cConnection = Nothing
                                            GoTo InvokeNew

                                        End If

                                    End If
                                End If

                            End If

                        End If

                        ' Oak carries "_LastState" over into the new snapshot, because the
                        ' assignment below replaces the whole cached packet.
                        If m_Special = specialOak Then
                            If Not cConnection.oObject Is Nothing Then
                                oValues.Value("_LastState") = cConnection.oObject.Value("_LastState")
                            End If

                        End If
                        ' Known calls take hCall and iLineInstance from the existing object and
                        ' skip creation and the CONNECTED preamble.
                        cConnection.oObject = oValues
                        hCall = cConnection.Handle
                        iLineInstance = cConnection.LineInstance
                        GoTo ExitSub
                    Else
InvokeNew:
                        ' A new call is registered under the line taken from the monitor id;
                        ' AddObject returns the handle used as hCall in every later message.
                        Dim cLine = FetchObject(CInt(VB.Mid(sMonitorId, 9)))
                        If cLine Is Nothing Then GoTo ExitHandler
                        iLineInstance = cLine.LineInstance
                        hCall = AddObject("Connection", oValues, cLine.Handle, cLine.LineIndex, cLine.LineInstance, Nothing)
                        TapiDef.DebugOutput(2, ">>> AddObject: " & oValues.Id & ", " & cLine.Handle & "," & cLine.LineHandle & ", " & cLine.LineHandle & " = " & hCall)


                        If m_Special = specialTSP Then
                            ' In TSP mode cConnection is fetched again so the later TSP messages have a
                            ' call object.
                            cConnection = FetchObject(oValues.Id)

                            ' The TSP callback gets a 4-byte buffer and writes its own call handle
                            ' into it. The buffer must be read into TspHandle before FreeHGlobal,
                            ' which is why the reads and frees come in this order.
                            If Not cLine.EventProc Is Nothing Then
                                Dim p = Marshal.AllocHGlobal(4)
                                cLine.EventProc(cLine.TspHandle, 0, 500, hCall, p.ToInt64, 0)
                                cConnection.TspHandle = Marshal.ReadInt32(p) ' Get our created TSP call handle from the ptr sent to us
                                Marshal.FreeHGlobal(p) '       free mem allocated
                            End If
                        Else
                            ' Parameter 2 carries the new hCall and parameter 3 the monitor and
                            ' owner privileges. For a call first seen in DIALING, DIALTONE is
                            ' queued first; for RINGBACK, DIALTONE and then DIALING are queued.
                            ' The real state follows at ExitSub, so the application sees the
                            ' earlier stages in order. nStateMode is still 0 at this point.
                            QueueMessage(cLine.Handle, 23, iLineInstance, 0, hCall, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER) ' LINE_APPNEWCALL
                            Select Case (VB.UCase(oValues.Value("State")))
                                Case "DIALING"
                                    QueueMessage(hCall, TapiDef.LINE_CALLSTATE, iLineInstance, TapiCallState("DIALTONE"), nStateMode, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER)
                                Case "RINGBACK"
                                    QueueMessage(hCall, TapiDef.LINE_CALLSTATE, iLineInstance, TapiCallState("DIALTONE"), nStateMode, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER)
                                    QueueMessage(hCall, TapiDef.LINE_CALLSTATE, iLineInstance, TapiCallState("DIALING"), nStateMode, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER)
                            End Select
                        End If


                    End If
                    ' Only new calls reach this block, because known calls jump to ExitSub. A new
                    ' CONNECTED call in a mode other than ADP gets a lead-in state before
                    ' CONNECTED is sent at ExitSub: RINGBACK for outgoing calls in AM mode,
                    ' OFFERING for incoming ones.
                    Select Case VB.UCase(oValues.Value("State"))
                        Case "CONNECTED"

                            If (m_Special <> specialADP) Then
                                If m_Special = specialAM AndAlso (oValues.Value("Direction") = "O") Then
                                    ' hack to get active movie to detect outgoing call always:
                                    QueueMessage(hCall, TapiDef.LINE_CALLSTATE, iLineInstance, TapiDef.LINECALLSTATE_RINGBACK, nStateMode, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER)
                                    If nChangedEvents Then QueueMessage(hCall, TapiDef.LINE_CALLINFO, iLineInstance, nChangedEvents, 0, 0) ' Execute Queued Reason, displayinfo and number updates, independent of new event
                                ElseIf (oValues.Value("Direction") = "I") Then
                                    ' cConnection is usable here in TSP mode because it was
                                    ' fetched again after AddObject.
                                    If (m_Special = specialTSP) Then
                                        Dim cLine As TapiObject = FetchObject(CInt(VB.Mid(sMonitorId, 9)))
                                        SendTspConnMessage(cLine, cConnection, TapiDef.LINE_CALLSTATE, TapiDef.LINECALLSTATE_OFFERING, nStateMode, TapiDef.LINECALLPRIVILEGE_OWNER)
                                        If nChangedEvents Then SendTspConnMessage(cLine, cConnection, TapiDef.LINE_CALLINFO, nChangedEvents, 0, 0)
                                    Else
                                        QueueMessage(hCall, TapiDef.LINE_CALLSTATE, iLineInstance, TapiDef.LINECALLSTATE_OFFERING, nStateMode, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER)
                                        If nChangedEvents Then QueueMessage(hCall, TapiDef.LINE_CALLINFO, iLineInstance, nChangedEvents, 0, 0) ' Execute Queued Reason, displayinfo and number updates, independent of new event
                                    End If
                                    End If
                            End If

                    End Select
ExitSub:
                    ' When the stored LastState is missing, "y" stands in, so any real state
                    ' counts as new. With cConnection Nothing, the state is always new.
                    Dim bStateNew As Boolean = True
                    If Not cConnection Is Nothing Then bStateNew = (cConnection.LastState <> oValues.Value("State", "y"))



                    ' A Static local in an instance method keeps its value across events for this
                    ' Tapi32 instance. For example, CONNECTED with caller "100" while cDial is "x"
                    ' sends the state and stores "100". A second CONNECTED with "100" is
                    ' suppressed, and any other state resets cDial to "x".
                    If m_Special = specialCam Then
                        Static cDial As String = "x"


                        ' A change in caller id is considered as new connection
                        If oValues.Value("State", "y") = "CONNECTED" Then
                            If oValues.Value("Call\CallerContact\Tel") = cDial Then
                                bStateNew = False
                            End If

                            cDial = oValues.Value("Call\CallerContact\Tel")
                        Else
                            cDial = "x"
                        End If

                    End If



                    ' nStateMode stays 0 unless the state is CONNECTED or DISCONNECTED.
                    If VB.UCase(oValues.Value("State")) = "CONNECTED" Then nStateMode = 1
                    If VB.UCase(oValues.Value("State")) = "DISCONNECTED" Then nStateMode = 1

                    ' The line is fetched again from the monitor id; if it is gone, the handler
                    ' exits before LastState is recorded.
                    If m_Special = specialTSP Then
                        Dim cLine As TapiObject = FetchObject(CInt(VB.Mid(sMonitorId, 9)))
                        If cLine Is Nothing Then GoTo ExitHandler

                        If bStateNew Then
                            ' The call state goes out only when it differs from LastState, while
                            ' CALLINFO goes out whenever any info bit is set.
                            SendTspConnMessage(cLine, cConnection, TapiDef.LINE_CALLSTATE, TapiCallState(oValues.Value("State")), nStateMode, TapiDef.LINECALLPRIVILEGE_OWNER)
                        End If
                        If nChangedEvents Then SendTspConnMessage(cLine, cConnection, TapiDef.LINE_CALLINFO, nChangedEvents, 0, 0)
                    Else
                        If bStateNew Then
                            ' A state name that TapiCallState does not list yields 0 as the state
                            ' parameter.
                            QueueMessage(hCall, TapiDef.LINE_CALLSTATE, iLineInstance, TapiCallState(oValues.Value("State")), nStateMode, TapiDef.LINECALLPRIVILEGE_MONITOR Or TapiDef.LINECALLPRIVILEGE_OWNER)
                        End If

                        If nChangedEvents Then QueueMessage(hCall, TapiDef.LINE_CALLINFO, iLineInstance, nChangedEvents, 0, 0) ' Execute Queued Reason, displayinfo and number updates, independent of new event

                    End If

                    ' For new non-TSP calls cConnection is Nothing here, so no LastState is recorded on
                    ' this pass.
                    If Not cConnection Is Nothing Then cConnection.LastState = oValues.Value("State")
                End If
            End If

        End SyncLock

' Normal completion falls through End SyncLock to here; early GoTo exits land here directly.
ExitHandler:
        Exit Sub

ErrorHandler:
        TapiDef.HandleError("Tapi32.m_Session_AsyncMonitor", Err)
        ' Execution resumes after the failing statement, which may still be inside the SyncLock
        ' block.
        Resume Next
    End Sub
    '---------------------------------------------------------------------------
    ' Async Response from UCServer:
    ' One time indication of success/failure of our TSPI fucntions
    '---------------------------------------------------------------------------
    Private Sub m_Session_AsyncResponse(ByVal sRequestId As String, ByVal Result As dbResult) Handles m_Session.AsyncResponse
        On Error GoTo ErrorHandler

        ' Every response is logged at level 1; the "PENDING:" test below takes no action for
        ' either result.
        TapiDef.DebugOutput(1, "Response " & sRequestId & ": " & Result.DebugOutput())

        '----------------------------------------------------
        ' Asynchronous server call was completed
        '----------------------------------------------------
        If VB.Left(sRequestId, 8) = "PENDING:" Then
            If (Result.Success) Or (Result.Pending) Then
            Else

            End If
        End If

ExitHandler:
        Exit Sub

ErrorHandler:
        TapiDef.HandleError("Tapi32.m_Session_AsyncResponse", Err)
        Resume Next
    End Sub

#Region "Generic Tapi function"
    '===========================================================================
    ' Get Guid value for line/call binding
    '===========================================================================

    Function GetGuid(Optional ByVal bRaw As Boolean = False) As String
        On Error GoTo ErrorHandler

        ' The raw form removes the four hyphens, so the 36-character lowercase GUID becomes 32 hex
        ' characters.
        If bRaw Then
            GetGuid = Replace(System.Guid.NewGuid.ToString.ToLower, "-", "")
        Else
            GetGuid = System.Guid.NewGuid.ToString.ToLower
        End If

ExitHandler:
        Exit Function

ErrorHandler:
        TapiDef.HandleError("Tapi32.GetGuid", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' The name is upper-cased first, so matching ignores case. Names not listed return 0, the
    ''' default of an Integer function. Several names share a code: RINGING and DIALBACK become
    ''' OFFERING, and HELD and PARKED become ONHOLD.
    ''' </summary>
    Function TapiCallState(ByVal sState As String) As Integer
        On Error GoTo ErrorHandler

        Select Case (VB.UCase(sState))
            Case "CREATING"
                TapiCallState = TapiDef.LINECALLSTATE_DIALTONE
            Case "BUSY"
                TapiCallState = TapiDef.LINECALLSTATE_BUSY
            Case "COMPLETED"
                TapiCallState = TapiDef.LINECALLSTATE_IDLE
            Case "CONFERENCED"
                ' Oak mode reports a conference leg as a plain connected call.
                If m_Special = specialOak Then
                    Return TapiDef.LINECALLSTATE_CONNECTED
                Else

                    TapiCallState = TapiDef.LINECALLSTATE_CONFERENCED
                End If
            Case "CONNECTED"
                TapiCallState = TapiDef.LINECALLSTATE_CONNECTED
            Case "DIALBACK"
                TapiCallState = TapiDef.LINECALLSTATE_OFFERING
            Case "DIALING"
                TapiCallState = TapiDef.LINECALLSTATE_DIALING
            Case "DIALTONE"
                TapiCallState = TapiDef.LINECALLSTATE_DIALTONE
            Case "DISCONNECTED" ' Equal to Disconnected
                ' IIf evaluates both arguments and returns Object, which is converted back to
                ' Integer. In ADP mode DISCONNECTED is reported as CONNECTED, and ADP sees the
                ' actual DISCONNECTED only on REMOVE.
                TapiCallState = IIf(m_Special = specialADP, TapiDef.LINECALLSTATE_CONNECTED, TapiDef.LINECALLSTATE_DISCONNECTED)
            Case "HELD"
                TapiCallState = TapiDef.LINECALLSTATE_ONHOLD
            Case "HELDXFER"
                TapiCallState = TapiDef.LINECALLSTATE_ONHOLDPENDTRANSFER
            Case "NETWORK"
                TapiCallState = TapiDef.LINECALLSTATE_PROCEEDING
            Case "PARKED"
                TapiCallState = TapiDef.LINECALLSTATE_ONHOLD
            Case "RINGBACK"
                TapiCallState = TapiDef.LINECALLSTATE_RINGBACK
            Case "RINGING"
                TapiCallState = TapiDef.LINECALLSTATE_OFFERING
            Case "UNKNOWN"
                TapiCallState = TapiDef.LINECALLSTATE_UNKNOWN
        End Select

ExitHandler:
        Exit Function

ErrorHandler:
        TapiDef.HandleError("Tapi32.TapiCallState", Err)
        Resume Next
    End Function

#End Region
End Class
