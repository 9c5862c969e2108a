' Implements the remaining line, phone and service-provider entry points of the Tapi32 class. It
' turns TAPI-style calls into packets or record updates sent over m_Session, and answers callers
' by writing through the pointers they pass in. Call and line handles are resolved to TapiObject
' entries with FetchObject. Asynchronous operations allocate a request id when given -1, return it
' at once and report completion later through SendDelayedReply, QueueMessage or, when m_Special
' equals specialTSP, the TSP message helpers. providerInit, providerCreateLineDevice and
' lineShutdown all rewrite the shared m_DeviceList, and every method but Unsupported sends errors
' to HandleError and then uses Resume Next to carry on with the following statement.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.Threading
Imports System.ServiceProcess
Imports UCClient

Partial Public Class Tapi32


    ''' <summary>
    ''' Mode value compared with m_Special; in this mode lineShutdown returns at once without
    ''' touching the reference count or tearing anything down.
    ''' </summary>
    Private Const specialRadix As String = "Radix"

    ''' <summary>
    ''' Asynchronous: sends a Deflect command for the call's connection to the destination address,
    ''' then hands the request id to SendDelayedReply for completion. The caller gets the request id
    ''' back, not a result code.
    ''' </summary>
    Public Function lineRedirect(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal lpszDestAddress As String, ByVal dwCountryCode As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineRedirect: {0}", hCall & "," & lpszDestAddress & "," & dwCountryCode & IIf(bWide, ",Wide", ",Ansi"))

        Dim oObject As Tapi32.TapiObject

        oObject = FetchObject(hCall)
        If (oObject Is Nothing) Then Return LINEERR_INVALCALLHANDLE

        Dim oPacket As New dbPacket

        ' A request id of -1 means the caller has none, so a fresh one is allocated; the same id
        ' is then both returned and passed to the delayed reply.
        If (dwRequestId = -1) Then dwRequestId = GetNextRequestId()

        oPacket.Value("Entity", Nothing) = "CONNECTION"
        oPacket.Value("Command", Nothing) = "Deflect"

        oPacket.Value("Id", Nothing) = oObject.Id
        oPacket.Value("Destination", Nothing) = lpszDestAddress

        m_Session.Send(oPacket)

        SendDelayedReply(dwRequestId, oObject.LineInstance, dwRequestId, 0, 0)

        Return dwRequestId

Handler:
        HandleError("Tapi32.lineRedirect", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Synchronous: returns 0 once the packet is sent, or an error code without sending anything
    ''' when the low word of dwAgentState is not one of the handled values.
    ''' </summary>
    Public Function lineSetAgentState(ByVal HLine As Integer, ByVal dwAddressID As Integer, ByVal dwAgentState As Integer, ByVal dwNextAgentState As Integer) As Integer
        On Error GoTo Handler

        Dim oPacket As New dbPacket

        Dim oObject As Tapi32.TapiObject

        oObject = FetchObject(HLine)
        If (oObject Is Nothing) Then Return LINEERR_INVALLINEHANDLE

        oPacket.Value("Entity", Nothing) = "DEVICE"
        oPacket.Value("Command", Nothing) = "AGENTSTATE"
        oPacket.Value("Id", Nothing) = oObject.Id


        ' The high word of dwAgentState becomes the reason and the low word picks the state. For
        ' example, &H00030004 gives Reason 3 and low word 4, so AgentState becomes AVAILABLE.
        oPacket.Value("Reason", Nothing) = (dwAgentState And &HFFFF0000) >> 16

        Select Case (dwAgentState And &HFFFF&)
            Case 1
                ' Logout replaces the AGENTSTATE command set above, so this packet carries no
                ' AgentState field, only Id and Reason.
                oPacket.Value("Command", Nothing) = "AGENTLOGOUT"
            Case 2
                oPacket.Value("AgentState", Nothing) = "BREAK"
            Case 4
                oPacket.Value("AgentState", Nothing) = "AVAILABLE"
            Case 64
                oPacket.Value("AgentState", Nothing) = "BUSY"
            Case 128
                oPacket.Value("AgentState", Nothing) = "WRAPUP"
            Case Else
                Return &H80000013
        End Select

        m_Session.Send(oPacket)

        Return 0

Handler:
        HandleError("Tapi32.lineSetAgentState", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Only logs its arguments and reports success; no priority is stored or sent.
    ''' </summary>
    Public Function lineSetAppPriority(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal lpszAppFilename As String, ByVal dwMediaMode As Integer, ByVal dwRequestMode As Integer, ByVal dwPriority As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetAppPriority: {0}", lpszAppFilename & "," & dwMediaMode & "," & dwRequestMode & "," & dwPriority & IIf(bWide, ",Wide", ",Ansi"))

        Return 0

Handler:
        HandleError("Tapi32.linePickup", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Copies dwSize raw bytes from lpCallInfo into a string and stores it in the Custom1 field of
    ''' the CALL record whose Id is the connection's Call\Id.
    ''' </summary>
    Public Function lineSetCallData(ByVal hCall As Integer, ByVal lpCallInfo As Int64, ByVal dwSize As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetCallData: {0}", hCall & "," & lpCallInfo.ToString & "," & dwSize)

        Dim oObject As Tapi32.TapiObject

        oObject = FetchObject(hCall)
        If (oObject Is Nothing) Then Return LINEERR_INVALCALLHANDLE

        Dim sCallInfo As String = ""
        Dim oValues As New dbValues
        For i As Integer = 0 To dwSize - 1
            ' Each byte is widened to one Char through ChrW, so byte values 0 to 255 map
            ' one-to-one onto characters. A dwSize of 0 skips the loop and stores an empty string.
            sCallInfo &= ChrW(Runtime.InteropServices.Marshal.ReadByte(New IntPtr(lpCallInfo), i))
        Next
        oValues.Value("Custom1", Nothing) = sCallInfo
        m_Session.dbSet("CALL", New dbFilter("Id", oObject.oObject.Value("Call\Id", Nothing)), oValues, Nothing, "IGNORE")

        Return 0

Handler:
        HandleError("Tapi32.lineSetCallData", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Only logs its arguments and reports success; the call's privilege is left unchanged.
    ''' </summary>
    Public Function lineSetCallPrivilege(ByVal hCall As Integer, ByVal dwCallPrivilege As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetCallPrivilege: {0}", hCall & "," & dwCallPrivilege)

        Return 0

Handler:
        HandleError("Tapi32.lineSetCallPrivilege", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Only logs the device id, buffer and class and reports success; the configuration bytes are
    ''' never read.
    ''' </summary>
    Public Function lineSetDevConfig(ByVal bWide As Boolean, ByVal dwDeviceID As Integer, ByVal lpDeviceConfig As Int64, ByVal dwSize As Integer, ByVal lpszDeviceClass As String) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetDevConfig: {0}", dwDeviceID & "," & lpDeviceConfig.ToString & "," & dwSize & "," & lpszDeviceClass.ToString & lpszDeviceClass & IIf(bWide, ",Wide", ",Ansi"))

        Return 0

Handler:
        HandleError("Tapi32.lineSetDevConfig", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Only logs the requested state masks and reports success; nothing filters the messages sent
    ''' later.
    ''' </summary>
    Public Function lineSetStatusMessages(ByVal HLine As Integer, ByVal dwLineStates As Integer, ByVal dwAddressStates As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetStatusMessages: {0}", HLine & "," & dwLineStates & "," & dwAddressStates)

        Return 0

Handler:
        HandleError("Tapi32.lineSetStatusMessages", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Delegates to lineSetupTransfer with 0 as the TSP consult handle, so the consult call handle
    ''' is written through lphConsultCall. lphConfCall and dwNumParties are only logged.
    ''' </summary>
    Public Function lineSetupConference(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal HLine As Integer, ByVal lphConfCall As Int64, ByVal lphConsultCall As Int64, ByVal dwNumParties As Integer, ByVal lpCallParams As Int64) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetupConference: {0}", hCall & "," & HLine & "," & lphConfCall.ToString & "," & lphConsultCall.ToString & "," & dwNumParties & "," & lpCallParams.ToString & IIf(bWide, ",Wide", ",Ansi"))

        Return lineSetupTransfer(dwRequestId, bWide, hCall, 0, lphConsultCall, lpCallParams)

        Exit Function

Handler:
        HandleError("Tapi32.lineSetupConference", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Creates a local consultation connection tied to the existing call and writes its new handle
    ''' to lphConsultCall. It returns the request id at once and leaves the state reports to
    ''' lineSetupTransfer_Async.
    ''' </summary>
    Public Function lineSetupTransfer(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal htConsultCall As Integer, ByVal lphConsultCall As Int64, ByVal lpCallParams As Int64) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSetupTransfer: {0}", hCall & "," & lphConsultCall.ToString & "," & htConsultCall & "," & lpCallParams.ToString & IIf(bWide, ",Wide", ",Ansi"))

        Dim oObject, oNew As Tapi32.TapiObject

        oObject = FetchObject(hCall)
        If (oObject Is Nothing) Then Return LINEERR_INVALCALLHANDLE

        Dim oDevice As Tapi32.TapiObject
        ' The call's DeviceId is looked up as a second object so the new connection can inherit
        ' its device handle, line index and line instance.
        oDevice = FetchObject(oObject.oObject.Value("DeviceId", Nothing).ToString)
        If (oDevice Is Nothing) Then Return LINEERR_INVALLINEHANDLE

        Dim sId As String = GetGuid(False)
        Dim sCallId As String = GetGuid(False)
        Dim iNewHandle As Integer

        ' The new connection starts in state CREATING with fresh GUIDs for its Id and CallId.
        ' HeldCall links it back to the original call's Id.
        iNewHandle = AddObject("Connection", New dbPacket("Connection", "Id=" & sId & ",State=CREATING,HeldCall=" & oObject.Id & ",CallId=" & sCallId & ",DeviceId=" & oDevice.Id), oDevice.Handle, oDevice.LineIndex, oDevice.LineInstance, Nothing)

        If (m_Special = specialTSP) Then
            oNew = FetchObject(iNewHandle)
            ' In TSP mode the handle supplied for the consult call is stored on the new object so
            ' later TSP messages can address it.
            oNew.TspHandle = htConsultCall
        End If

        Runtime.InteropServices.Marshal.WriteInt32(lphConsultCall, iNewHandle)

        If (dwRequestId = -1) Then dwRequestId = GetNextRequestId()

        ' The worker gets the request id and the new handle as a two-element object array, read
        ' back in that order by lineSetupTransfer_Async.
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf lineSetupTransfer_Async), New Object() {dwRequestId, iNewHandle})

        Return dwRequestId

Handler:
        HandleError("Tapi32.lineSetupTransfer", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread. It completes the transfer request, reports the consult call as
    ''' having dial tone, and after a further wait ends the call only if it is still in state
    ''' CREATING.
    ''' </summary>
    Public Sub lineSetupTransfer_Async(ByVal state As Object)
        On Error GoTo Handler

        Dim oObject As Tapi32.TapiObject

        Dim dwRequestId As Integer = state(0)
        Dim hConsultCall As Integer = state(1)

        Dim sDeviceId As String
        Dim oDevice As Tapi32.TapiObject = Nothing

        ' The short delay comes before the completion report so the caller has already received
        ' the request id from lineSetupTransfer.
        Threading.Thread.Sleep(500)

        oObject = FetchObject(hConsultCall)
        ' The consult connection may be gone by now; in that case nothing is reported.
        If (oObject Is Nothing) Then Return

        sDeviceId = oObject.oObject.Value("DeviceId", Nothing).ToString
        oDevice = FetchObject(sDeviceId)

        If (m_Special = specialTSP) Then
            SendDelayedReply(dwRequestId, 0, 0, 0, 0)

            SendTspConnMessage(oDevice, oObject, LINE_CALLSTATE, LINECALLSTATE_DIALTONE, 0, 0)
        Else
            ' In non-TSP mode the request completion is queued on the device's line instance and
            ' carries the request id and the new call handle.
            QueueMessage(0, 12, oDevice.LineInstance, dwRequestId, 0, hConsultCall)

            QueueMessage(hConsultCall, LINE_CALLSTATE, oObject.LineInstance, LINECALLSTATE_DIALTONE, 0, 0)
        End If

        ' Gives the session eight seconds to move the connection out of CREATING before it is
        ' treated as abandoned.
        Threading.Thread.Sleep(8000)

        oObject = FetchObject(hConsultCall)
        If (oObject Is Nothing) Then Return

        ' Any other state means the connection was taken up in the meantime, so it is left alone.
        ' Only a connection still in CREATING is marked COMPLETED and reported as ended.
        If (oObject.oObject.Value("State", Nothing) = "CREATING") Then
            oObject.oObject.Value("State", Nothing) = "COMPLETED"

            If (m_Special = specialTSP) Then
                ' TSP mode reports DISCONNECTED and then IDLE, while the queued path below reports
                ' only IDLE.
                SendTspConnMessage(oDevice, oObject, LINE_CALLSTATE, LINECALLSTATE_DISCONNECTED, LINEDISCONNECTMODE_NORMAL, 0)
                SendTspConnMessage(oDevice, oObject, LINE_CALLSTATE, LINECALLSTATE_IDLE, 0, 0)
            Else
                QueueMessage(hConsultCall, LINE_CALLSTATE, oObject.LineInstance, LINECALLSTATE_IDLE, 0, 0)
            End If
        End If

        Exit Sub

Handler:
        HandleError("Tapi32.lineSetupTransfer_Async", Err)
        Resume Next
    End Sub

    ''' <summary>
    ''' Reference-counted against m_LineApp, so only the call that brings the count to zero tears
    ''' down the session, callbacks, registry key and entity cache.
    ''' </summary>
    Public Function lineShutdown(ByVal hLineApp As Integer) As Integer
        On Error GoTo Handler

        If (m_Special = specialRadix) Then Return 0

        m_LineApp -= 1

        DebugOutput(1, "lineShutdown: {0}", hLineApp & "; " & m_LineApp)

        ' Earlier shutdowns only decrement the count and return 0.
        If (m_LineApp <> 0) Then GoTo Exit1

        m_UseWindow = 0
        m_UseEvent = False

        gEventProc = Nothing

        ' The session is pinged before it is disconnected, and m_Quit is signalled only after the
        ' disconnect.
        m_Session.Ping("")
        m_Session.Disconnect()

        m_Quit.Set()

        m_RegKey.Close()

        If (Not (m_Entities Is Nothing)) Then
            m_Entities.Dispose()
            m_Entities = Nothing

            ' The device list is reset to a single element, not emptied, so later loops over
            ' UBound(m_DeviceList) still run once.
            ReDim m_DeviceList(0)
        End If

        ' With no gUcPath the UCServer service is never stopped.
        If (Len(gUcPath) = 0) Then GoTo Exit1

        Dim oUcServer As New ServiceProcess.ServiceController("UCServer")
        ' A true NoStop value under HKLM\SOFTWARE\UcTapi keeps the service running. When the value
        ' is absent, GetValue returns the empty default given here.
        If (IsTrue(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "NoStop", ""))) Then GoTo Exit1

        If (oUcServer.Status <> ServiceProcess.ServiceControllerStatus.Running) Then GoTo Exit1

        oUcServer.Stop()

Exit1:
        If oUcServer IsNot Nothing Then oUcServer.Dispose()
        Return 0

Handler:
        HandleError("Tapi32.lineShutdown", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Holds the active call and then unholds the held one, each with its own newly allocated
    ''' request id. Only lineUnhold's result reaches the caller; lineHold's return value is
    ''' discarded.
    ''' </summary>
    Public Function lineSwapHold(ByVal hActiveCall As Integer, ByVal hHeldCall As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineSwapHold: {0}", hActiveCall & "," & hHeldCall)

        lineHold(-1, hActiveCall)

        Return lineUnhold(-1, hHeldCall)

Handler:
        HandleError("Tapi32.lineSwapHold", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Fills a LINETRANSLATEOUTPUT in the caller's buffer, using the input address unchanged as
    ''' both the dialable and the displayable string. The first four bytes of the buffer give its
    ''' total size.
    ''' </summary>
    Public Function lineTranslateAddress(ByVal bWide As Boolean, ByVal hLineApp As Integer, ByVal dwDeviceID As Integer, ByVal dwAPIVersion As Integer, ByVal lpszAddressIn As String, ByVal dwCard As Integer, ByVal dwTranslateOptions As Integer, ByVal lpTranslateOutput As Int64) As Integer
        On Error GoTo Handler

        Dim iMemSize As Integer
        Dim iMemUsed As Integer
        Dim iStringSize As Integer

        If (lpTranslateOutput <> 0) Then iMemSize = Runtime.InteropServices.Marshal.ReadInt32(lpTranslateOutput)

        Dim oTranslateOutput As New LINETRANSLATEOUTPUT
        oTranslateOutput.mem = New Char(400) {}

        ' Strings are added only when the buffer is larger than the 40-byte fixed header. Offsets
        ' are relative to the start of the structure, so 40 is added to each position returned by
        ' AddNextData.
        If (iMemSize > 40) Then
            oTranslateOutput.dwDialableStringOffset = AddNextData(bWide, oTranslateOutput.mem, iMemUsed, iStringSize, lpszAddressIn, 999) + 40
            oTranslateOutput.dwDialableStringSize = iStringSize
            oTranslateOutput.dwDisplayableStringOffset = AddNextData(bWide, oTranslateOutput.mem, iMemUsed, iStringSize, lpszAddressIn, 999) + 40
            oTranslateOutput.dwDisplayableStringSize = iStringSize
            oTranslateOutput.dwTranslateResults = 0
        End If

        ' With no strings added, the used size is just the 40-byte header. A 40-byte buffer
        ' therefore gets the header alone, and anything smaller fails.
        oTranslateOutput.dwUsedSize = 40 + iMemUsed
        oTranslateOutput.dwNeededSize = oTranslateOutput.dwUsedSize

        DebugOutput(2, "lineTranslateAddress: {0}", lpszAddressIn)

        ' For example, a 30-byte buffer needs 40 bytes and fails, while a 200-byte buffer gets the
        ' header plus both copies of the address, as long as they fit.
        If (oTranslateOutput.dwUsedSize <= iMemSize) Then
            oTranslateOutput.dwTotalSize = iMemSize

            Dim SrcPtr As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf(oTranslateOutput))

            Runtime.InteropServices.Marshal.StructureToPtr(oTranslateOutput, SrcPtr, False)
            ' Only dwUsedSize bytes are copied, so nothing past the filled part of the caller's
            ' buffer is written.
            CopyMemory(lpTranslateOutput, SrcPtr, oTranslateOutput.dwUsedSize)
            Runtime.InteropServices.Marshal.FreeHGlobal(SrcPtr)
        Else
            DebugOutput(1, "Structure too small: lineTranslateAddress - Given: {0}, Needed: {1}", iMemSize, oTranslateOutput.dwUsedSize)
            ' Offset 4 is dwNeededSize. It is set to the measured size plus 1000 as a margin
            ' before the call reports the structure too small.
            Runtime.InteropServices.Marshal.WriteInt32(lpTranslateOutput + 4, oTranslateOutput.dwUsedSize + 1000)
            Return LINEERR_STRUCTURETOOSMALL
        End If

        Return 0

Handler:
        HandleError("Tapi32.lineTranslateAddress", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Asynchronous, like lineRedirect: sends an Unhold command for the connection and returns the
    ''' request id, whose completion goes through SendDelayedReply.
    ''' </summary>
    Public Function lineUnhold(ByVal dwRequestId As Integer, ByVal hCall As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineUnhold: {0}", hCall)

        Dim oObject As Tapi32.TapiObject

        oObject = FetchObject(hCall)
        If (oObject Is Nothing) Then Return LINEERR_INVALCALLHANDLE

        Dim oPacket As New dbPacket

        If (dwRequestId = -1) Then dwRequestId = GetNextRequestId()

        oPacket.Value("Entity", Nothing) = "CONNECTION"
        oPacket.Value("Command", Nothing) = "Unhold"

        oPacket.Value("Id", Nothing) = oObject.Id

        m_Session.Send(oPacket)

        SendDelayedReply(dwRequestId, oObject.LineInstance, dwRequestId, 0, 0)

        Return dwRequestId

Handler:
        HandleError("Tapi32.lineUnhold", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Handled as a pickup: all arguments are passed on to linePickup with 0 for the last
    ''' parameter, and its result is returned unchanged.
    ''' </summary>
    Public Function lineUnpark(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal HLine As Integer, ByVal dwAddressID As Integer, ByVal lphCall As Int64, ByVal lpszDestAddress As String) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineUnpark: {0}", HLine & "," & dwAddressID & "," & lphCall.ToString & "," & lpszDestAddress & IIf(bWide, ",Wide", ",Ansi"))

        Return linePickup(dwRequestId, bWide, HLine, dwAddressID, lphCall, lpszDestAddress, 0)

Handler:
        HandleError("Tapi32.lineUnpark", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Reports a fixed phone-app handle of 2 and zero phone devices; no callback is registered.
    ''' </summary>
    Public Function phoneInitialize(ByVal lphPhoneApp As Int64, ByVal hInstance As Integer, ByVal lpfnCallback As Int64, ByVal lpszAppName As String, ByVal lpdwNumDevs As Int64) As Integer
        On Error GoTo Handler

        DebugOutput(1, "phoneInitialize: {0}", lphPhoneApp.ToString & "," & hInstance & "," & lpfnCallback.ToString & "," & lpszAppName & "," & lpdwNumDevs.ToString)

        Runtime.InteropServices.Marshal.WriteInt32(lphPhoneApp, 2)
        Runtime.InteropServices.Marshal.WriteInt32(lpdwNumDevs, 0)

        Return 0

Handler:
        HandleError("Tapi32.phoneInitialize", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Reads the caller's init-params structure, writes the fixed version value &amp;H20001, and
    ''' replaces hEvent with this class's own m_Event handle before writing the structure back. It
    ''' then finishes through phoneInitialize.
    ''' </summary>
    Public Function phoneInitializeEx(ByVal lphPhoneApp As Int64, ByVal hInstance As Integer, ByVal lpfnCallback As Int64, ByVal lpszAppName As String, ByVal lpdwNumDevs As Int64, ByVal lpdwAPIVersion As Int64, ByVal lpPhoneInitializeExParams As Int64) As Integer
        On Error GoTo Handler

        DebugOutput(1, "phoneInitialize: {0}", lphPhoneApp.ToString & "," & hInstance & "," & lpfnCallback.ToString & "," & lpszAppName & "," & lpdwNumDevs.ToString & "," & lpdwAPIVersion.ToString & "," & lpPhoneInitializeExParams.ToString)

        Dim oInitParams As New LINEINITIALIZEEXPARAMS

        oInitParams = Runtime.InteropServices.Marshal.PtrToStructure(New IntPtr(lpPhoneInitializeExParams), oInitParams.GetType)
        DebugOutput(1, "PhoneInitializeExParams: {0}", oInitParams.dwTotalSize & "," & oInitParams.dwOptions & "," & oInitParams.hEvent & "," & oInitParams.dwCompletionKey)

        Runtime.InteropServices.Marshal.WriteInt32(lpdwAPIVersion, &H20001)

        ' The caller receives the handle of m_Event, which stays owned by this class.
        oInitParams.hEvent = m_Event.SafeWaitHandle.DangerousGetHandle

        Runtime.InteropServices.Marshal.StructureToPtr(oInitParams, New IntPtr(lpPhoneInitializeExParams), False)

        Return phoneInitialize(lphPhoneApp, hInstance, lpfnCallback, lpszAppName, lpdwNumDevs)

Handler:
        HandleError("Tapi32.phoneInitialize", Err)
        Resume Next
    End Function

    Public Function phoneShutdown(ByVal hPhoneApp As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "phoneShutdown: {0}", hPhoneApp)

        Return 0

Handler:
        HandleError("Tapi32.phoneShutdown", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Logs which operation was requested and returns OperationUnavailable. It has no error
    ''' handler, unlike the other entry points.
    ''' </summary>
    Public Function Unsupported(ByVal sText As String) As Integer

        DebugOutput(1, "Unsupported: {0}", sText)

        Return ReturnCode.OperationUnavailable

    End Function

    ''' <summary>
    ''' Reacts to entity updates whose change list mentions ForwardState or DndState, matched
    ''' without regard to case. It sends a line status message with parameter 64 for the matching
    ''' object.
    ''' </summary>
    Private Sub m_Entities_Updated(ByVal sEntityId As String, ByVal _Entity As Entity, ByVal sChanges As String) Handles m_Entities.Updated
        On Error GoTo Handler

        If (InStr(sChanges, "ForwardState", CompareMethod.Text) = 0 And InStr(sChanges, "DndState", CompareMethod.Text) = 0) Then Exit Sub

        Dim oObject As TapiObject

        oObject = FetchObject(sEntityId)
        ' Updates for entities with no TapiObject are ignored.
        If (oObject Is Nothing) Then Exit Sub

        If (m_Special = specialTSP) Then
            SendTspLineMessage(oObject, 0, 0, 64, 0)
        Else
            QueueMessage(oObject.Handle, 0, oObject.LineInstance, 0, 64, 0)
        End If

        Exit Sub

Handler:
        HandleError("Tapi32.m_Entities_Updated", Err)
        Resume Next
    End Sub

    Public Function lineNegotiateTSPIVersion(ByVal dwDeviceID As Integer, ByVal dwLowVersion As Integer, ByVal dwHighVersion As Integer, ByVal lpdwTSPIVersion As Int64) As Integer
        On Error GoTo Handler

        DebugOutput(1, "lineNegotiateTSPIVersion: {0}", dwDeviceID & "," & dwLowVersion & "," & dwHighVersion & "," & lpdwTSPIVersion.ToString)

        Runtime.InteropServices.Marshal.WriteInt32(lpdwTSPIVersion, &H20001)

        Return 0

Handler:
        HandleError("Tapi32.lineNegotiateTSPIVersion", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Records the provider id and handle for later use, reports zero phones, and performs the line
    ''' enumeration through lineInitialize with the line-create callback. lineInitialize writes the
    ''' line count to lpdwNumLines.
    ''' </summary>
    Public Function providerEnumDevices(ByVal dwPermanentProviderID As UInt32, ByVal lpdwNumLines As Int64, ByVal lpdwNumPhones As Int64, ByVal hProvider As Int64, ByVal lpfnLineCreateProc As Int64, ByVal lpfnPhoneCreateProc As Int64) As Integer
        On Error GoTo Handler

        m_ProviderID = dwPermanentProviderID
        m_hProvider = hProvider
        DebugOutput(1, "providerEnumDevices: {0}, {1}", dwPermanentProviderID, hProvider)

        Runtime.InteropServices.Marshal.WriteInt32(lpdwNumPhones, 0)

        Return lineInitialize(0, 0, lpfnLineCreateProc, "FullTsp", lpdwNumLines, False)

Handler:
        HandleError("Tapi32.providerEnumDevices", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Replaces a temporary device index with the permanent device id. Only the first entry that
    ''' matches is changed; with no match the list is untouched and 0 is still returned.
    ''' </summary>
    Public Function providerCreateLineDevice(ByVal dwTempID As Int64, ByVal dwDeviceID As Integer) As Integer
        On Error GoTo Handler

        DebugOutput(1, "providerCreateLineDevice: {0}, {1}", dwTempID, dwDeviceID)

        For i As Integer = 0 To UBound(m_DeviceList)
            If (m_DeviceList(i).DeviceIndex = dwTempID) Then
                m_DeviceList(i).DeviceIndex = dwDeviceID
                DebugOutput(1, "Matched: {0}, {1}", i, dwDeviceID)
                Exit For
            End If
        Next

        Return 0

Handler:
        HandleError("Tapi32.providerCreateLineDevice", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Wraps the completion callback pointer as a delegate, or clears it when the pointer is 0. It
    ''' then shifts every device index by the line base id, so with a base of 5 the indexes 0 and 1
    ''' become 5 and 6.
    ''' </summary>
    Public Function providerInit(ByVal dwTSPIVersion As Integer, ByVal dwPermanentProviderID As Integer, ByVal dwLineDeviceIDBase As Integer, ByVal dwPhoneDeviceIDBase As Integer, ByVal dwNumLines As Integer, ByVal dwNumPhones As Integer, ByVal lpfnCompletionProc As Int64, ByVal lpdwTSPIOptions As Int64) As Integer
        On Error GoTo Handler

        If (lpfnCompletionProc = 0) Then
            m_AsyncProc = Nothing
        Else
            m_AsyncProc = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(New IntPtr(lpfnCompletionProc), GetType(Interfaces.AsyncCompletion_Delegate))
        End If

        For i As Integer = 0 To UBound(m_DeviceList)
            m_DeviceList(i).DeviceIndex += dwLineDeviceIDBase
        Next

        Return 0

Handler:
        HandleError("Tapi32.providerInit", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Runs the same teardown as lineShutdown, including its reference count and Radix check, and
    ''' always reports success.
    ''' </summary>
    Public Function providerShutdown(ByVal dwTSPIVersion As Integer, ByVal dwPermanentProviderID As Integer) As Integer
        On Error GoTo Handler

        lineShutdown(0)

        Return 0

Handler:
        HandleError("Tapi32.providerShutdown", Err)
        Resume Next
    End Function


End Class
