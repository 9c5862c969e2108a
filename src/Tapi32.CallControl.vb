' Implements the call-control and status parts of a TAPI-style line interface. Each request either
' becomes a packet sent over the shared m_Session connection or fills a caller-supplied structure
' in unmanaged memory. Call and line handles are resolved to TapiObject entries through
' FetchObject, and a missing entry ends the request with an invalid-handle code before anything is
' sent. Asynchronous operations take or allocate a request id, send their packet, queue a
' zero-result reply through SendDelayedReply on the object's line instance, and return the id. The
' Get functions read the caller's buffer size from its first 32-bit field, build a managed
' structure, and copy as many bytes as the rules allow.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Threading
Imports Microsoft.Win32


Partial Public Class Tapi32

    ''' <summary>
    ''' When m_Special holds this value, lineDrop returns 0 at once and sends nothing.
    ''' </summary>
    Private Const specialAcquaint As String = "Acquaint"

    ''' <summary>
    ''' Hands the call to the destination without a consultation leg by sending TransferBlind keyed
    ''' by the call's Id; dwCountryCode and bWide are only logged.
    ''' </summary>
    Function lineBlindTransfer(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal lpszDestAddress As String, ByVal dwCountryCode As Integer) As Integer
        ' The handler label sits above Start and is skipped by the GoTo, so it runs only on error.
        ' Resume Next then continues with the statement after the failing one, so a failure does
        ' not abort the function and later steps still run with whatever state was left. The same
        ' layout is used by every function below.
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineBlindTransfer", Err)
        Resume Next
Start:
        Dim oTapiObjectCall As TapiObject

        DebugOutput(1, "lineBlindTransfer: {0}", hCall & "," & lpszDestAddress & "," & dwCountryCode & IIf(bWide, ",Wide", ",Ansi"))

        oTapiObjectCall = FetchObject(hCall)
        If oTapiObjectCall Is Nothing Then
            lineBlindTransfer = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket

        ' -1 asks for a fresh id from GetNextRequestId, while any other value is used as given.
        ' The same id is both returned and passed to SendDelayedReply, so the caller can match the
        ' later reply.
        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())

        oPacket.Value("Entity") = "CONNECTION"
        oPacket.Value("Command") = "TransferBlind"
        oPacket.Value("Id") = oTapiObjectCall.Id
        oPacket.Value("Destination") = lpszDestAddress

        m_Session.Send(oPacket)
        ' The reply is queued rather than awaited, and the result it reports is 0 whatever the
        ' server later does with the packet.
        SendDelayedReply(dwRequestId, oTapiObjectCall.LineInstance, dwRequestId, 0, 0)
        lineBlindTransfer = dwRequestId

    End Function

    ''' <summary>
    ''' Starts a consultation transfer by sending SetupTransfer for the existing call with the new
    ''' destination. lineDial sends the same command when a held call is present.
    ''' </summary>
    Function lineConsult(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal lpszDestAddress As String, ByVal dwCountryCode As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineConsult", Err)
        Resume Next
Start:
        Dim oTapiObjectCall As TapiObject

        DebugOutput(1, "lineConsult: {0}", hCall & "," & lpszDestAddress & "," & dwCountryCode & IIf(bWide, ",Wide", ",Ansi"))

        oTapiObjectCall = FetchObject(hCall)
        If oTapiObjectCall Is Nothing Then
            lineConsult = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket

        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())

        oPacket.Value("Entity") = "CONNECTION"
        oPacket.Value("Command") = "SetupTransfer"
        oPacket.Value("Id") = oTapiObjectCall.Id
        oPacket.Value("Destination") = lpszDestAddress

        m_Session.Send(oPacket)
        SendDelayedReply(dwRequestId, oTapiObjectCall.LineInstance, dwRequestId, 0, 0)

        lineConsult = dwRequestId

    End Function

    ''' <summary>
    ''' Closes a line handle. It first shrinks the license request by one and re-syncs it with what
    ''' the server grants, then ends both monitors for the handle and drops its object.
    ''' </summary>
    Function lineClose(ByVal hLine As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineClose", Err)
        Resume Next
Start:

        Dim oTapiObjectLine As TapiObject
        DebugOutput(1, "lineClose: {0}", hLine)
        oTapiObjectLine = FetchObject(hLine)
        If oTapiObjectLine Is Nothing Then
            lineClose = TapiDef.LINEERR_INVALLINEHANDLE
            Exit Function
        End If

        Dim oDbResult As UCClient.dbResult

        ' m_LicenseReq is a running count of requested TAPI licenses. If the server grants fewer
        ' (Count in the result), the request count is clamped down to the granted count. Example:
        ' requested 3, close lowers it to 2, the server answers Count 1, so both end at 1. If the
        ' request fails, m_LicenseRes keeps its old value and the clamp uses that.
        m_LicenseReq -= 1
        oDbResult = m_Session.RequestResource("TAPI", m_LicenseReq)

        If oDbResult.Success Then
            m_LicenseRes = CInt(Val(oDbResult.Value("Count")))
        End If

        If m_LicenseReq > m_LicenseRes Then
            m_LicenseReq = m_LicenseRes
        End If

        ' Monitor names are the handle prefixed with UC-CONN- and UC-DEV-, so these two calls end
        ' only the monitors registered under exactly those names for this handle.
        m_Session.dbMonitorEnd("UC-CONN-" & hLine)
        m_Session.dbMonitorEnd("UC-DEV-" & hLine)

        ' Removed last, after the monitors are ended. A handle that no longer resolves makes later
        ' calls on it fail with LINEERR_INVALLINEHANDLE.
        RemoveObject(hLine)
        lineClose = NOERROR
    End Function


    ''' <summary>
    ''' Withdraws a pending consultation transfer by naming both the original call and the
    ''' consultation call; lphConfCall is only logged.
    ''' </summary>
    Function lineCancelTransfer(ByVal dwRequestId As Integer, ByVal hCall As Integer, ByVal hConsultCall As Integer,
        ByVal lphConfCall As Long, ByVal dwTransferMode As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineCancelTransfer", Err)
        Resume Next
Start:

        Dim oTapiObjectCall As TapiObject
        Dim oTapiObjectCallConsult As TapiObject

        DebugOutput(1, "lineCancelTransfer: {0}", hCall & "," & hConsultCall & "," & lphConfCall.ToString & "," & dwTransferMode)

        ' Conference mode is refused before the handles are checked. An invalid handle in this
        ' mode therefore still yields LINEERR_OPERATIONFAILED rather than an invalid-handle code.
        If dwTransferMode = TapiDef.LINETRANSFERMODE_CONFERENCE Then
            lineCancelTransfer = TapiError.LINEERR_OPERATIONFAILED
            Exit Function
        End If

        oTapiObjectCall = FetchObject(hCall)
        oTapiObjectCallConsult = FetchObject(hConsultCall)
        If oTapiObjectCall Is Nothing Then
            lineCancelTransfer = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If
        If oTapiObjectCallConsult Is Nothing Then
            lineCancelTransfer = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket

        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())

        oPacket.Value("Entity") = "CONNECTION"
        oPacket.Value("Command") = "TransferCancel"
        oPacket.Value("Id") = oTapiObjectCall.Id
        oPacket.Value("ConsultId") = oTapiObjectCallConsult.Id

        m_Session.Send(oPacket)
        SendDelayedReply(dwRequestId, oTapiObjectCall.LineInstance, dwRequestId, 0, 0)

        lineCancelTransfer = dwRequestId
    End Function

    ''' <summary>
    ''' Finishes a transfer set up earlier by joining the original and consultation calls.
    ''' Conference mode picks ConferenceComplete instead of TransferComplete, and the two Ids go in
    ''' the same fields either way.
    ''' </summary>
    Function lineCompleteTransfer(ByVal dwRequestId As Integer, ByVal hCall As Integer, ByVal hConsultCall As Integer,
    ByVal lphConfCall As Long, ByVal dwTransferMode As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineCompleteTransfer", Err)
        Resume Next
Start:
        Dim oTapiObject As TapiObject
        Dim oTapiObjectCallConsult As TapiObject

        DebugOutput(1, "lineCompleteTransfer: {0}", hCall & "," & hConsultCall & "," & lphConfCall.ToString & "," & dwTransferMode)

        ' Both handles are resolved before either is checked. Either one missing gives the same
        ' LINEERR_INVALCALLHANDLE, so the caller cannot tell which handle was bad.
        oTapiObject = FetchObject(hCall)
        oTapiObjectCallConsult = FetchObject(hConsultCall)
        If oTapiObject Is Nothing Then
            lineCompleteTransfer = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If
        If oTapiObjectCallConsult Is Nothing Then
            lineCompleteTransfer = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket

        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())

        oPacket.Value("Entity") = "CONNECTION"

        If dwTransferMode = TapiDef.LINETRANSFERMODE_CONFERENCE Then
            oPacket.Value("Command") = "ConferenceComplete"
        Else
            oPacket.Value("Command") = "TransferComplete"
        End If

        oPacket.Value("Id") = oTapiObject.Id
        oPacket.Value("ConsultId") = oTapiObjectCallConsult.Id

        m_Session.Send(oPacket)
        SendDelayedReply(dwRequestId, oTapiObject.LineInstance, dwRequestId, 0, 0)

        lineCompleteTransfer = dwRequestId

    End Function

    ''' <summary>
    ''' Device id, device class and bWide are ignored. Passing -1 as the provider id means TspMode
    ''' is false if the built-in form is shown, and hwndOwner widens from Short to Integer.
    ''' </summary>
    Function lineConfigDialog(ByVal bWide As Boolean, ByVal dwDeviceID As Integer, ByVal hwndOwner As Short, ByVal lpszDeviceClass As String) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineConfigDialog", Err)
        Resume Next
Start:
        Return lineConfigProvider(hwndOwner, -1)

    End Function

    ''' <summary>
    ''' Chooses between an external configuration program and the built-in form: a non-empty UcPath
    ''' registry value selects the program, an empty one the form. gUcPath is overwritten on every
    ''' call.
    ''' </summary>
    Function lineConfigProvider(ByVal hwndOwner As Integer, ByVal dwPermanentProviderID As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineConfigProvider", Err)
        Resume Next
Start:
        gUcPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "UcPath", ""))
        ' A trailing backslash is added only when missing. For example, a value of Uc becomes Uc\,
        ' and the program is then started as Uc\UcConfig.exe.
        If Len(gUcPath) > 0 Then
            If Right(gUcPath, 1) <> "\" Then
                gUcPath += "\"
            End If
        End If

        If Len(gUcPath) > 0 Then
            Dim oServiceController As New System.ServiceProcess.ServiceController("UCServer")
            ' The UCServer service is started only if it is stopped or stopping. A fixed
            ' five-second pause follows before the configuration program is launched.
            If oServiceController.Status = ServiceProcess.ServiceControllerStatus.Stopped OrElse oServiceController.Status = ServiceProcess.ServiceControllerStatus.StopPending Then
                oServiceController.Start()
                System.Threading.Thread.Sleep(5000)
            End If
            oServiceController.Dispose()
            Process.Start(gUcPath & "UcConfig.exe")
        Else
            Dim oUI As frmConfig
            oUI = New frmConfig
            ' Provider id 999 switches the form into TSP mode; the -1 passed by lineConfigDialog
            ' never does.
            oUI.TspMode = (dwPermanentProviderID = 999)
            oUI.ShowDialog()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs synchronously: the call's object is removed and no packet is sent. A handle that
    ''' RemoveObject cannot find gives LINEERR_INVALCALLHANDLE.
    ''' </summary>
    Function lineDeallocateCall(ByVal hCall As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineDeallocateCall", Err)
        Resume Next
Start:
        DebugOutput(1, "lineDeallocateCall: {0}", hCall)

        If RemoveObject(hCall) = False Then
            DebugOutput(1, "lineDeallocateCall: LINEERR_INVALCALLHANDLE")
            Return TapiDef.LINEERR_INVALCALLHANDLE

        End If

        Return NOERROR
    End Function

    ''' <summary>
    ''' Dialing on an existing call takes one of two paths. When the call object carries a HeldCall
    ''' id, the consultation setup runs from that held call towards the new destination. Otherwise
    ''' the destination is sent as DTMF digits on the call itself.
    ''' </summary>
    Function lineDial(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal lpszDestAddress As String, ByVal dwCountryCode As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineDial", Err)
        Resume Next
Start:

        Dim sHeldCall As String
        Dim sNewCall As String
        Dim oTapiObjectCall As TapiObject

        DebugOutput(1, "lineDial: {0}", hCall & "," & lpszDestAddress.ToString & IIf(bWide, ",Wide", ",Ansi"))

        oTapiObjectCall = FetchObject(hCall)
        If oTapiObjectCall Is Nothing Then
            lineDial = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        ' An empty destination returns this fixed code at once, before any request id is
        ' allocated.
        If Len(lpszDestAddress) = 0 Then
            lineDial = &H80000032
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket

        ' When non-empty, HeldCall supplies the Id sent as the transfer's source. The new leg
        ' takes this call object's Id as NewConnectionId and the CallId lookup (made with
        ' GetGuid(False) as its second argument) as NewCallId.
        sHeldCall = CStr(oTapiObjectCall.oObject.Value("HeldCall"))
        sNewCall = CStr(oTapiObjectCall.oObject.Value("CallId", GetGuid(False)))

        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())
        If Len(sHeldCall) > 0 Then
            oPacket.Value("Entity") = "CONNECTION"
            oPacket.Value("Command") = "SetupTransfer"
            oPacket.Value("Id") = sHeldCall
            oPacket.Value("NewConnectionId") = oTapiObjectCall.Id
            oPacket.Value("NewCallId") = sNewCall
            oPacket.Value("Destination") = lpszDestAddress
            m_Session.Send(oPacket)
        Else
            ' The digit path ignores the return value of lineGenerateDigits, so the caller still
            ' gets the request id and a zero-result reply.
            lineGenerateDigits(bWide, hCall, 0, lpszDestAddress, 0)
        End If

        SendDelayedReply(dwRequestId, oTapiObjectCall.LineInstance, dwRequestId, 0, 0)
        lineDial = dwRequestId

    End Function

    ''' <summary>
    ''' Hangs up a call. If the call's device has a held call, it first tries to cancel the pending
    ''' transfer. User-user info and dwSize are unused.
    ''' </summary>
    Function lineDrop(ByVal dwRequestId As Integer, ByVal hCall As Integer, ByVal lpsUserUserInfo As String, ByVal dwSize As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineDrop", Err)
        Resume Next
Start:
        Dim oTapiObjectCall As TapiObject

        If m_Special = specialAcquaint Then
            Return 0
        End If

        DebugOutput(1, "lineDrop: {0}", hCall)

        oTapiObjectCall = FetchObject(hCall)
        If oTapiObjectCall Is Nothing Then
            lineDrop = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket
        Dim oResult As UCClient.dbResult

        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())

        oPacket.Value("Entity") = "CONNECTION"

        Dim sCallId As String

        ' GetHeldId looks up a held call for the same device. A non-empty id means TransferCancel
        ' is tried synchronously through dbCommand, with this call as ConsultId and the held call
        ' as Id.
        sCallId = GetHeldId(CStr(oTapiObjectCall.oObject.Value("DeviceId")))
        If Len(sCallId) > 0 Then
            oPacket.Value("ConsultId") = oTapiObjectCall.Id
            oPacket.Value("Id") = sCallId

            oResult = m_Session.dbCommand("CONNECTION", "TransferCancel", oPacket)
            ' Only a Result of FAILURE, in any letter case, sends the drop on: the held id's
            ' object is removed and a normal Hangup follows. Any other result counts as the cancel
            ' having handled this call, and the Hangup is skipped.
            If UCase(oResult.Value("Result")) = "FAILURE" Then
                ' Doesn't apply to us.
                RemoveObject(sCallId)
            Else
                ' Applies to us.
                GoTo END_LINEDROP
            End If
        End If

        ' Command is set only here. The packet passed to dbCommand above carried only Entity and
        ' the Ids, with the command given as a separate argument.
        oPacket.Value("Command") = "Hangup"
        oPacket.Value("Id") = oTapiObjectCall.Id

        m_Session.Send(oPacket)

' Both paths meet here, so a request id is always answered and returned.
END_LINEDROP:

        SendDelayedReply(dwRequestId, oTapiObjectCall.LineInstance, dwRequestId, 0, 0)
        lineDrop = dwRequestId

    End Function

    ''' <summary>
    ''' Maps a TAPI forward list onto two device features, DND and FORWARD. One destination address
    ''' is read from the list structure; the address id, ring count, consult-call pointer and call
    ''' params are only logged.
    ''' </summary>
    Function lineForward(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal HLine As Integer, ByVal bAllAddresses As Integer, ByVal dwAddressID As Integer, ByVal lpForwardList As Long, ByVal dwNumRingsNoAnswer As Integer, ByVal lphConsultCall As Long, ByVal lpCallParams As Long) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineForward", Err)
        Resume Next
Start:

        DebugOutput(1, "lineForward: {0}", HLine & "," & bAllAddresses & "," & dwAddressID & "," & lpForwardList.ToString & "," & dwNumRingsNoAnswer & "," & lphConsultCall.ToString & "," & lpCallParams.ToString & IIf(bWide, ",Wide", ",Ansi"))

        Dim oTapiObjectLine As TapiObject
        oTapiObjectLine = FetchObject(HLine)
        If oTapiObjectLine Is Nothing Then
            lineForward = TapiDef.LINEERR_INVALLINEHANDLE
            Exit Function
        End If

        Dim oForwardList As New TapiDef.LINEFORWARDLIST2
        Dim sDestination As String
        Dim oPacket As New UCClient.dbPacket

        ' mem holds the variable part of the list that follows the fixed fields, and the
        ' destination string is cut out of it below.
        oForwardList.mem = CType(Space(400), Char())

        oForwardList = CType(Marshal.PtrToStructure(New IntPtr(lpForwardList), oForwardList.GetType), TapiDef.LINEFORWARDLIST2)

        If oForwardList.dwDestAddressSize <= 0 Then
            sDestination = ""
        Else
            ' dwDestAddressOffset is counted from the start of the structure, while mem starts
            ' after 32 fixed bytes. So 32 is subtracted and 1 added for the 1-based indexing of
            ' Mid, and the length drops the last character, the string terminator. Example: offset
            ' 40 and size 5 read 4 characters starting at position 9 of mem.
            sDestination = Mid(New String(oForwardList.mem), oForwardList.dwDestAddressOffset - 32 + 1, oForwardList.dwDestAddressSize - 1)
        End If

        If dwRequestId = -1 Then dwRequestId = CInt(GetNextRequestId())

        oPacket.Value("Entity") = "DEVICE"
        oPacket.Value("Command") = "Feature"
        oPacket.Value("Id") = oTapiObjectLine.Id

        ' An empty list turns both DND and forwarding off; the DND packet is sent as a clone
        ' because the same packet is changed and sent again. A list whose destination is empty
        ' turns DND on. Any other list forwards to the destination, which travels as the State
        ' value.
        If oForwardList.dwNumEntries = 0 Then
            oPacket.Value("Feature") = "DND"
            oPacket.Value("State") = "OFF"
            m_Session.Send(oPacket.Clone)
            oPacket.Value("Feature") = "FORWARD"
            oPacket.Value("State") = "OFF"
        ElseIf Len(sDestination) = 0 Then
            oPacket.Value("Feature") = "DND"
            oPacket.Value("State") = "ON"
        Else
            oPacket.Value("Feature") = "FORWARD"
            oPacket.Value("State") = sDestination
        End If

        m_Session.Send(oPacket)
        SendDelayedReply(dwRequestId, oTapiObjectLine.LineInstance, dwRequestId, 0, 0)

        lineForward = dwRequestId
    End Function

    ''' <summary>
    ''' Sends the digits as DTMF on the call's connection and returns NOERROR at once; digit mode
    ''' and duration are logged but not sent. lineDial relies on this for dialing when no held call
    ''' exists.
    ''' </summary>
    Function lineGenerateDigits(ByVal bWide As Boolean, ByVal hCall As Integer, ByVal dwDigitMode As Integer, ByVal lpszDigits As String, ByVal dwDuration As Integer) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineGenerateDigits", Err)
        Resume Next
Start:

        DebugOutput(1, "lineGenerateDigits: {0}", hCall & "," & dwDigitMode & "," & lpszDigits & "," & dwDuration)

        Dim oTapiObjectCall As TapiObject
        oTapiObjectCall = FetchObject(hCall)
        If oTapiObjectCall Is Nothing Then
            lineGenerateDigits = TapiDef.LINEERR_INVALCALLHANDLE
            Exit Function
        End If

        Dim oPacket As New UCClient.dbPacket

        oPacket.Value("Entity") = "CONNECTION"
        oPacket.Value("Command") = "SendDTMF"
        oPacket.Value("Id") = oTapiObjectCall.Id
        oPacket.Value("DTMF") = lpszDigits
        m_Session.Send(oPacket)
        lineGenerateDigits = NOERROR

    End Function


    ''' <summary>
    ''' Fills the caller's LINEADDRESSCAPS buffer with fixed capability values plus the device's
    ''' ShortName as the address. The device is found by its index through GetDeviceFromDeviceIndex,
    ''' not by a line handle.
    ''' </summary>
    Function lineGetAddressCaps(ByVal bWide As Boolean, ByVal hLineApp As Integer, ByVal dwDeviceID As Integer, ByVal dwAddressID As Integer, ByVal dwAPIVersion As Integer, ByVal dwExtVersion As Integer, ByVal lpAddressCaps As Long) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineGetAddressCaps", Err)
        Resume Next
Start:

        Dim lngBytes As Integer
        Dim lngOffset As Integer
        Dim lngSizeGiv As Integer
        Dim hMem As IntPtr
        Dim oDevice As UCClient.dbPacket
        Dim sShortName As String

        DebugOutput(1, "lineGetAddressCaps: {0}", hLineApp & "," & dwDeviceID & "," & dwAddressID & "," & dwAPIVersion & "," & dwExtVersion & "," & lpAddressCaps.ToString & IIf(bWide, ",Wide", ",Ansi"))

        oDevice = GetDeviceFromDeviceIndex(dwDeviceID)
        If oDevice Is Nothing Then
            lineGetAddressCaps = TapiDef.LINEERR_BADDEVICEID
            Exit Function
        End If
        sShortName = CStr(oDevice.Value("ShortName"))
        ' The first 32-bit field of the caller's buffer is its total size; a zero pointer leaves
        ' the size at 0.
        If lpAddressCaps <> 0 Then
            lngSizeGiv = Marshal.ReadInt32(New IntPtr(lpAddressCaps))
        End If

        Dim oAddressCaps As New TapiDef.LINEADDRESSCAPS
        ReDim oAddressCaps.mem(400)

        oAddressCaps.dwAddressSharing = TapiDef.LINEADDRESSSHARING_PRIVATE
        oAddressCaps.dwCallInfoStates = &H1B870
        oAddressCaps.dwCallerIDFlags = TapiDef.LINECALLPARTYID_ADDRESS Or TapiDef.LINECALLPARTYID_NAME
        oAddressCaps.dwCalledIDFlags = TapiDef.LINECALLPARTYID_ADDRESS Or TapiDef.LINECALLPARTYID_NAME
        oAddressCaps.dwCallStates = &HC31F
        oAddressCaps.dwDisconnectModes = &H20021
        oAddressCaps.dwMaxNumActiveCalls = 10
        oAddressCaps.dwMaxNumOnHoldCalls = 10
        oAddressCaps.dwMaxNumOnHoldPendingCalls = 1
        oAddressCaps.dwMaxNumConference = 1
        oAddressCaps.dwAddrCapFlags = &H60
        oAddressCaps.dwCallFeatures = &HF021AEC
        oAddressCaps.dwAddressFeatures = 7

        ' 228 is used as the size of the fixed part, and the ShortName is appended only when the
        ' buffer is larger than that. AddNextData writes the name into mem, advancing lngOffset
        ' and setting lngBytes, and its returned position plus 228 gives the offset from the start
        ' of the structure. When the buffer is too small, lngOffset and lngBytes stay 0.
        If lngSizeGiv > 228 Then
            oAddressCaps.dwAddressOffset = AddNextData(bWide, oAddressCaps.mem, lngOffset, lngBytes, sShortName, 999) +
                                 228
        End If

        oAddressCaps.dwAddressSize = lngBytes
        ' Example: with a 300-byte buffer and a name that advances lngOffset by 20, dwUsedSize is
        ' 248, which fits and is copied in full. With a 200-byte buffer the name is skipped,
        ' dwUsedSize is 228, only the first 200 bytes are copied, and the needed size written back
        ' is 1228.
        oAddressCaps.dwUsedSize = 228 + lngOffset
        oAddressCaps.dwNeededSize = oAddressCaps.dwUsedSize

        ' Only dwUsedSize bytes are copied, so caller memory past the used part is left as it was.
        If oAddressCaps.dwUsedSize <= lngSizeGiv Then
            oAddressCaps.dwTotalSize = lngSizeGiv
            hMem = Marshal.AllocHGlobal(Marshal.SizeOf(oAddressCaps))
            Marshal.StructureToPtr(oAddressCaps, hMem, False)
            CopyMemory(New IntPtr(lpAddressCaps), hMem, oAddressCaps.dwUsedSize)
            Marshal.FreeHGlobal(hMem)
            lineGetAddressCaps = NOERROR
        Else
            oAddressCaps.dwTotalSize = lngSizeGiv
            hMem = Marshal.AllocHGlobal(Marshal.SizeOf(oAddressCaps))
            Marshal.StructureToPtr(oAddressCaps, hMem, False)
            CopyMemory(New IntPtr(lpAddressCaps), hMem, Math.Min(oAddressCaps.dwUsedSize, lngSizeGiv))
            Marshal.FreeHGlobal(hMem)
            DebugOutput(1, "Structure too small: lineGetAddressCaps - Given: {0}, Needed: {1}", lngSizeGiv, oAddressCaps.dwUsedSize)
            ' Offset 4 is dwNeededSize in the caller's structure. The value written is the used
            ' size plus 1000, which replaces the needed size copied just before.
            Marshal.WriteInt32(New IntPtr(lpAddressCaps + 4), oAddressCaps.dwUsedSize + 1000)
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Reports active and held call counts for the line and, when DND is on, one unconditional
    ''' forwarding entry.
    ''' </summary>
    Function lineGetAddressStatus(ByVal bWide As Boolean, ByVal HLine As Integer, ByVal dwAddressID As Integer, ByVal lpAddressStatus As Long) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineGetAddressStatus", Err)
        Resume Next
Start:
        Dim lngSizeGiv As Integer

        DebugOutput(1, "lineGetAddressStatus: {0}", HLine & "," & dwAddressID & "," & lpAddressStatus.ToString & IIf(bWide, ",Wide", ",Ansi"))

        Dim oTapiObjectLine As TapiObject
        oTapiObjectLine = FetchObject(HLine)
        If oTapiObjectLine Is Nothing Then
            lineGetAddressStatus = TapiDef.LINEERR_INVALLINEHANDLE
            Exit Function
        End If

        Dim sForwardStatus As String
        Dim sDndStatus As String

        sForwardStatus = CStr(oTapiObjectLine.oObject.Value("ForwardState"))
        sDndStatus = CStr(oTapiObjectLine.oObject.Value("DndState"))

        If lpAddressStatus <> 0 Then
            lngSizeGiv = Marshal.ReadInt32(New IntPtr(lpAddressStatus))
        End If

        ' Empty states are treated as OFF, so only a non-empty DndState other than OFF counts as
        ' DND on.
        sForwardStatus = IIf(Len(sForwardStatus) = 0, "OFF", sForwardStatus)
        sDndStatus = IIf(Len(sDndStatus) = 0, "OFF", sDndStatus)

        Dim oAddressStatus As New TapiDef.LINEADDRESSSTATUS
        ' GetNumCalls is asked twice for the line's Id: False counts active calls and True counts
        ' calls on hold.
        oAddressStatus.dwNumActiveCalls = GetNumCalls(oTapiObjectLine.Id, False)
        oAddressStatus.dwNumOnHoldCalls = GetNumCalls(oTapiObjectLine.Id, True)
        oAddressStatus.dwAddressFeatures = 7
        ' 64 is used as the fixed size; with no forward entry nothing else is reported.
        oAddressStatus.dwUsedSize = 64
        oAddressStatus.dwNeededSize = oAddressStatus.dwUsedSize

        If sDndStatus <> "OFF" Then
            oAddressStatus.dwForwardNumEntries = 1
            oAddressStatus.dwForwardSize = 32
            oAddressStatus.dwForwardOffset = 64
            oAddressStatus.dwForwardMode = TapiDef.LINEFORWARDMODE_UNCONDITIONAL
            ' The entry is copied when the caller's buffer holds it; else dwNeededSize asks for it.
            oAddressStatus.dwNeededSize = 64 + 32
            If lngSizeGiv >= oAddressStatus.dwNeededSize Then oAddressStatus.dwUsedSize = oAddressStatus.dwNeededSize
        End If

        ' Example: with DND on and a 64-byte buffer, dwNeededSize becomes 96 but dwUsedSize stays
        ' 64, so the fixed part is copied and NOERROR returned. A buffer of 96 bytes or more gets
        ' all 96.
        If oAddressStatus.dwUsedSize <= lngSizeGiv Then
            oAddressStatus.dwTotalSize = lngSizeGiv
            Dim hMem As IntPtr
            hMem = Marshal.AllocHGlobal(Marshal.SizeOf(oAddressStatus))
            Marshal.StructureToPtr(oAddressStatus, hMem, False)
            CopyMemory(New IntPtr(lpAddressStatus), hMem, oAddressStatus.dwUsedSize)

            Marshal.FreeHGlobal(hMem)
            lineGetAddressStatus = NOERROR
        Else
            DebugOutput(1, "Structure too small: lineGetAddressStatus - Given: {0}, Needed: {1}", lngSizeGiv, oAddressStatus.dwUsedSize)
            ' Reached only when the buffer is under 64 bytes; nothing but the needed size is
            ' written to the caller's memory.
            Marshal.WriteInt32(New IntPtr(lpAddressStatus + 4), oAddressStatus.dwUsedSize + 1000)
            lineGetAddressStatus = TapiDef.LINEERR_STRUCTURETOOSMALL
        End If

    End Function

    ''' <summary>
    ''' Reports a single agent entry whose state comes from the line object's AgentState text, with
    ''' empty group and activity lists.
    ''' </summary>
    Function lineGetAgentStatus(ByVal bWide As Boolean, ByVal hLine As Integer, ByVal dwAddressID As Integer, ByVal lpAgentStatus As Long) As Integer
        On Error GoTo HandleError
        GoTo Start
HandleError:
        TapiDef.HandleError("Tapi32.lineGetAgentStatus", Err)
        Resume Next
Start:

        DebugOutput(1, "lineGetAgentStatus: {0}", hLine & "," & dwAddressID & "," & lpAgentStatus.ToString)

        Dim oTapiObjectLine As TapiObject
        Dim sAgentState As String
        Dim oStatus As TapiDef.LINEAGENTSTATUS
        Dim lngSizeGiv As Integer

        oTapiObjectLine = FetchObject(hLine)
        If oTapiObjectLine Is Nothing Then
            lineGetAgentStatus = TapiDef.LINEERR_INVALLINEHANDLE
            Exit Function
        End If
        DebugOutput(1, oTapiObjectLine.oObject.DebugOutput(""))
        ' UCase makes the comparison below case-insensitive, and an empty or unknown state falls
        ' to Case Else.
        sAgentState = UCase(oTapiObjectLine.oObject.Value("AgentState"))

        If lpAgentStatus <> 0 Then
            lngSizeGiv = Marshal.ReadInt32(New IntPtr(lpAgentStatus))
        End If


        oStatus = New TapiDef.LINEAGENTSTATUS
        oStatus.dwNumEntries = 1
        oStatus.dwGroupListOffset = 0
        oStatus.dwGroupListSize = 0
        oStatus.dwActivityID = 0
        oStatus.dwActivitySize = 0
        oStatus.dwActivityOffset = 0


        ' Each known state text maps to one fixed code, for example WRAPUP gives 128. Any other
        ' text, including an empty value, gives 256.
        Select Case sAgentState
            Case "AVAILABLE"
                oStatus.dwState = 4
            Case "BREAK"
                oStatus.dwState = 2
            Case "BUSY"
                oStatus.dwState = 8
            Case "LOGGEDOUT"
                oStatus.dwState = 1
            Case "WRAPUP"
                oStatus.dwState = 128
            Case Else
                oStatus.dwState = 256
        End Select

        ' 56 is used as the whole structure size, so the copy below writes at most 56 bytes. A
        ' buffer under 56 gets only the needed size written back, as in the other Get functions.
        oStatus.dwValidStates = &H8F
        oStatus.dwUsedSize = 56
        oStatus.dwNeededSize = oStatus.dwUsedSize

        If oStatus.dwUsedSize <= lngSizeGiv Then
            oStatus.dwTotalSize = lngSizeGiv
            Dim hMem As IntPtr
            hMem = Marshal.AllocHGlobal(Marshal.SizeOf(oStatus))
            Marshal.StructureToPtr(oStatus, hMem, False)
            CopyMemory(New IntPtr(lpAgentStatus), hMem, oStatus.dwUsedSize)
            Marshal.FreeHGlobal(hMem)
            lineGetAgentStatus = NOERROR
        Else
            DebugOutput(1, "Structure too small: lineGetAgentStatus - Given: {0}, Needed: {1}", lngSizeGiv, oStatus.dwUsedSize)
            Marshal.WriteInt32(New IntPtr(lpAgentStatus + 4), oStatus.dwUsedSize + 1000)
            lineGetAgentStatus = TapiDef.LINEERR_STRUCTURETOOSMALL
        End If

    End Function

End Class
