' Implements the line-initialization, call-setup and line-open part of a TAPI-style interface by
' turning each request into packets or monitors on m_Session and handing handles back through raw
' pointers. lineInitialize chooses a per-client behaviour mode in m_Special from the application
' name, the process name and registry overrides. lineOpen, lineMakeCall and the later calls branch
' on that mode, so lineInitialize (or lineInitializeEx, which forwards to it) must run first.
' Lines and calls become handles from AddObject that later calls resolve with FetchObject.
' Asynchronous requests return a request id, and their completion is posted through
' SendDelayedReply.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports UCClient

Partial Public Class Tapi32


#Region "tapi implementation"

  ''' <summary>
  ''' Later matches overwrite earlier ones. Application-name checks run first, then the process-name
  ''' Select, then registry values, so a registry "Special" value beats both. The checks use UCase,
  ''' so matching ignores case. The InStr test also ignores case through CompareMethod.Text. An
  ''' empty name ends up as specialBlank, because that check comes last among the name tests.
  ''' </summary>
  Public Function lineInitialize(ByVal lphLineApp As Long,
                                 ByVal hInstance As Integer,
                                 ByVal lpfnCallback As Long,
                                 ByVal lpszAppName As String,
                                 ByVal lpdwNumDevs As Long,
                                 ByVal bHidden As Boolean) As Integer
    ' The handler logs through HandleError, and Resume Next carries on with the statement after
    ' the one that failed.
    On Error GoTo ErrHandler
    This = Me

    Dim ProcessName As String = UCase(Process.GetCurrentProcess.ProcessName)

    If UCase(lpszAppName) = "FULLTSP" Then m_Special = specialTSP
    If UCase(lpszAppName) = "ADAPTIVE CTI GATEWAY" Then m_Special = specialAM
    If UCase(lpszAppName) = "CAS" Then m_Special = specialADP
    If UCase(lpszAppName) = "MONDAGO CTI CONNECTOR" Then m_Special = specialOak
    If UCase(lpszAppName) = "TAPIXHB.DLL" Then m_Special = specialSingular
    If UCase(lpszAppName) = "TAPI CLIENT" Then m_Special = specialRander
    If UCase(lpszAppName) = "SMART" Then bHidden = True
    If UCase(lpszAppName) = "NAVIGATEUR.EXE" Or
       UCase(lpszAppName) = "CTI.EXE" Then m_Special = specialAgenda5
    If UCase(lpszAppName) = "CTI DIVALTO" Then m_Special = specialDivalto
    If UCase(lpszAppName) = "RADIX" Then m_Special = specialRadix
    If UCase(lpszAppName) = "NCALL.EXE" Then m_Special = specialNcall
    If UCase(lpszAppName) = "DASTELEFONBUCH GELBE SEITEN MAP&ROUTE" Then m_Special = specialTelefonBuch
    If UCase(lpszAppName) = "ETB" Then m_Special = ""
    If UCase(lpszAppName) = "ACQUAINT" Then m_Special = "" 'Using standard apis save ACD group information for new call
    If UCase(lpszAppName) = "JPHONEDIALER" Then m_Special = specialJulmar
    If UCase(lpszAppName) = "ACCREDO SATURN" Then m_Special = specialAccredo
    If UCase(lpszAppName) = "PURECT TELEPHONY CONTROL" Then m_Special = specialPureCT
    If UCase(lpszAppName) = "TAPIADAPTER" Then m_Special = ""
    If UCase(lpszAppName) = "BLACK DOG BUSINESS MANAGMENT SYSTEM" Then m_Special = specialADP
    If UCase(lpszAppName) = "TCMTAPI1" Then m_Special = ""
    If UCase(lpszAppName) = "AUTOCABTELEPHONYSERVICE" Then m_Special = specialAutoCab
    If UCase(lpszAppName) = "CDSTAPILIB110.BPL" Then m_Special = specialCodas
    If UCase(lpszAppName) = "AMMON.EXE" Then m_Special = ""
    If UCase(lpszAppName) = "CTI CLIENT" Then m_Special = ""
    If UCase(lpszAppName) = "CDCSFE" Then m_Special = specialMirage
    If UCase(lpszAppName) = "CDCSFEWIZZ" Then m_Special = specialMirage
    If InStr(lpszAppName, "\eap", CompareMethod.Text) > 0 Then m_Special = specialEAP
    If Len(lpszAppName) = 0 Then m_Special = specialBlank

    ' Process-name matches override the application-name result. For example, a process named
    ' ACQUAINT gets specialAcquaint even though the application name ACQUAINT sets m_Special to
    ' "".
    Select Case ProcessName
      Case "ACQUAINT" : m_Special = specialAcquaint
      Case "SREPWC" : m_SpecialNumberName = True
      Case "CAMPORTAL" : m_Special = specialCam
      Case "ADPCOMSERVICE" : m_Special = specialADP
      Case "CANTECHXDS" : m_Special = specialCantech
    End Select

    ' Each registry read passes the value chosen so far as its default, so a value that is absent
    ' leaves the earlier choice in place. RepresentTransfer defaults to "1".
    m_Special = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "Special", m_Special)
    m_SpecialOptions = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "SpecialOptions", "")
    m_SpecialNumberName = IsTrue(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "NumberName", m_SpecialNumberName))
    m_SpecialRePresentTransfer = IsTrue(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "RepresentTransfer", "1"))

    If m_Special = specialADP Then
      ' This clears the TRUNK bit from the shared LINECALLINFOSTATE_ALL mask for the rest of the
      ' process, and it does so on every call made in ADP mode.
      LINECALLINFOSTATE_ALL = LINECALLINFOSTATE_ALL And Not LINECALLINFOSTATE_TRUNK
    End If

    ' m_LineApp counts calls to initialize, and each caller receives the running count as its app
    ' handle, so the second call writes 2. Init, the instance, the hidden window and the callback
    ' are set up only on the first call, except in Cantech mode, which redoes them on every call.
    m_LineApp += 1
    If m_LineApp = 1 OrElse m_Special = specialCantech Then
      Init()
      m_Instance = hInstance
      DebugOutput(1, "lineInitialize: {0}", ProcessName & ":" & lphLineApp.ToString & "," & hInstance & "," & lpfnCallback.ToString & "," & lpszAppName & "," & lpdwNumDevs.ToString &
                  "; " & m_LineApp)
      If bHidden = True Then
        m_HiddenWindow = New frmHidden
        ' The hidden window's handle is kept in m_UseWindow, and it belongs to the thread that
        ' made this call.
        m_HiddenWindow.CreateHandle(New CreateParams() With {.Caption = ""})
        m_UseWindow = m_HiddenWindow.Handle
        DebugOutput(1, "Window created: " & m_UseWindow & ", ThreadId: " & System.Threading.Thread.CurrentThread.ManagedThreadId)
      End If
      If lpfnCallback = 0 Then
        gEventProc = Nothing
      Else
        ' A zero pointer leaves gEventProc as Nothing. Otherwise the native pointer is wrapped as
        ' a MasterLineEvent_Delegate64.
        gEventProc = Marshal.GetDelegateForFunctionPointer(New IntPtr(lpfnCallback), GetType(Interfaces.MasterLineEvent_Delegate64))
      End If
    Else
      DebugOutput(1, "lineInitialize2: {0}", ProcessName & ":" & lphLineApp.ToString & "," & hInstance & "," & lpfnCallback.ToString & "," & lpszAppName & "," & lpdwNumDevs.ToString &
                  "; " & m_LineApp)
    End If
    If lphLineApp <> 0 Then Marshal.WriteInt32(lphLineApp, m_LineApp)
    ' A device count is reported only when the list is non-empty and its first entry has an Id.
    ' Otherwise zero is written. In ADP mode, the fixed placeholder Id on the first device makes
    ' the call return OperationUnavailable before any count is written.
    If m_DeviceList.Length > 0 AndAlso Len(m_DeviceList(0).Id) > 0 Then
      If m_Special = specialADP AndAlso m_DeviceList(0).Id = "eeeeeeee-eeee-eeee-eeee-eeeeeeeeeeee" Then Return ReturnCode.OperationUnavailable
      Marshal.WriteInt32(lpdwNumDevs, m_DeviceList.Length)
      Return 0
    Else
      Marshal.WriteInt32(lpdwNumDevs, 0)
      Return 0
    End If

    Exit Function
ErrHandler:
    HandleError("Tapi32.lineInitialize", Err)
    Resume Next
  End Function

  ''' <summary>
  ''' When an options structure is supplied, it is read and then written back with hEvent replaced
  ''' by the handle of m_Event. m_UseEvent records whether the caller asked for event notification.
  ''' </summary>
  Public Function lineInitializeEx(ByVal bWide As Boolean, ByVal lphLineApp As Long, ByVal hInstance As Integer, ByVal lpfnCallback As Long, ByVal lpszAppName As String, ByVal lpdwNumDevs As Long, ByVal lpdwAPIVersion As Long, ByVal lpLineInitializeExParams As Long) As Integer
    Dim uLineInitializeEx As TapiDef.LINEINITIALIZEEXPARAMS
    On Error GoTo ErrHandler
    DebugOutput(1, "lineInitializeEx: {0}", lphLineApp.ToString & "," & hInstance & "," & lpfnCallback.ToString & "," & lpszAppName & "," & lpdwNumDevs.ToString & "," & lpdwAPIVersion.ToString & "," & lpLineInitializeExParams.ToString &
                                           IIf(bWide, ",Wide", ",Ansi"))

    If lpLineInitializeExParams <> 0 Then
      uLineInitializeEx = Marshal.PtrToStructure(New IntPtr(lpLineInitializeExParams), uLineInitializeEx.GetType())
      DebugOutput(1, "LineInitializeExParams: {0}", uLineInitializeEx.dwTotalSize & "," & uLineInitializeEx.dwOptions & "," & uLineInitializeEx.hEvent & "," & uLineInitializeEx.dwCompletionKey)
      m_UseEvent = uLineInitializeEx.dwOptions And LINEINITIALIZEEXOPTION_USEEVENT
      uLineInitializeEx.hEvent = CType(m_Event.SafeWaitHandle.DangerousGetHandle.ToInt32, IntPtr)
      Marshal.StructureToPtr(uLineInitializeEx, New IntPtr(lpLineInitializeExParams), False)
    End If

    Marshal.WriteInt32(lpdwAPIVersion, &H20001)
    ' The hidden-window option bit converts to True when it is non-zero. With no options pointer,
    ' dwOptions stays 0, so no hidden window is made. A fixed API version is written before
    ' control passes to lineInitialize.
    Return lineInitialize(lphLineApp, hInstance, lpfnCallback, lpszAppName, lpdwNumDevs, uLineInitializeEx.dwOptions And LINEINITIALIZEEXOPTION_USEHIDDENWINDOW)
    Exit Function
ErrHandler:
    HandleError("Tapi32.lineInitializeEx", Err)
    Resume Next
  End Function


  ''' <summary>
  ''' The line handle is checked first, and an empty destination returns a fixed error code before
  ''' any objects are created. A new Connection object with State=CREATING is registered under the
  ''' line. Its connection and call GUIDs are sent with the MakeCall packet, so that later server
  ''' events can match it.
  ''' </summary>
  Public Function lineMakeCall(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hLine As Integer, ByVal htCall As Integer, ByVal lphCall As Long, ByVal lpszDestAddress As String, ByVal dwCountryCode As Integer, ByVal lpCallParams As Long) As Integer
    On Error GoTo ErrHandler
    DebugOutput(1, "lineMakeCall: {0}", hLine & "," & htCall & "," & lphCall.ToString & "," & lpszDestAddress & "," & dwCountryCode & "," & lpCallParams.ToString &
                                       IIf(bWide, ",Wide", ",Ansi"))

    Dim oDev As TapiObject = FetchObject(hLine)
    Dim oPacket As New dbPacket

    If oDev Is Nothing Then Return LINEERR_INVALLINEHANDLE
    If Len(lpszDestAddress) = 0 Then Return &H80000032

    Dim ConnID As String = GetGuid(False)
    Dim CallID As String = GetGuid(False)

    DebugOutput(1, "lineMakeCall-oDev: {0}", oDev.Handle & ",Id=" & oDev.Id & ",LH=" & oDev.LineHandle & ",LInd=" & oDev.LineIndex & ",LInst=" & oDev.LineInstance & ",Ty=" & oDev.Type &
                                             ",Dest=" & lpszDestAddress)
    Dim hNewCall As Integer = AddObject("Connection", New dbPacket("Connection", "Id=" & ConnID & ",State=CREATING,CallId=" & CallID & ",DeviceId=" & oDev.Id), oDev.Handle, oDev.LineIndex, oDev.LineInstance, Nothing)
    ' A request id of -1 means the caller supplied none, so the next id is generated here.
    If dwRequestId = -1 Then dwRequestId = GetNextRequestId()

    If m_Special = specialTSP Then FetchObject(hNewCall).TspHandle = htCall

    If m_Special = specialDivalto Then
      ' In Divalto mode, a '+' is added to destinations longer than six characters that do not
      ' already start with one. "0123456789" becomes "+0123456789", while "12345" stays unchanged.
      If Len(lpszDestAddress) > 6 AndAlso Left(lpszDestAddress, 1) <> "+" Then lpszDestAddress = "+" & lpszDestAddress
    End If

    oPacket.Value("Entity") = "DEVICE"
    oPacket.Value("Command") = "MakeCall"
    oPacket.Value("Id") = oDev.Id
    oPacket.Value("Destination") = lpszDestAddress
    oPacket.Value("NewConnectionId") = ConnID
    oPacket.Value("NewCallId") = CallID
    If m_Special = specialDivalto Then
      m_Session.dbCommand("DEVICE", "MakeCall", oPacket)
    Else
      m_Session.Send(oPacket)
    End If
    ' The call handle is written out and success is posted at once. The worker queued next then
    ' watches for a call that never leaves CREATING.
    Marshal.WriteInt32(lphCall, hNewCall)
    SendDelayedReply(dwRequestId, oDev.LineInstance, dwRequestId, 0, hNewCall)

    ' The state array holds the request id at index 0 and the handle at index 1, which is the
    ' order lineMakeCall_Async reads them in.
    ThreadPool.QueueUserWorkItem(AddressOf lineMakeCall_Async, New Object() {dwRequestId, hNewCall})

    DebugOutput(1, "lineMakeCall-result: {0}", dwRequestId)
    Return dwRequestId

    Exit Function
ErrHandler:
    HandleError("Tapi32.lineMakeCall", Err)
    Resume Next
  End Function

  ''' <summary>
  ''' After 8 seconds, a connection still in CREATING is marked COMPLETED and reported as
  ''' DISCONNECTED and then IDLE. TSP mode sends these through SendTspConnMessage to the owning
  ''' device, and the other modes queue them against the connection's line instance. A connection
  ''' that has already left CREATING, or has gone, is left alone.
  ''' </summary>
  Public Sub lineMakeCall_Async(state As Object)
    On Error GoTo ErrHandler

    Dim DwRequestId As Integer = state(0)
    Dim hNewCall As Integer = state(1)
    Dim oConnection As TapiObject
    Dim oDev As TapiObject

    Thread.Sleep(8000)
    oConnection = FetchObject(hNewCall)
    If oConnection Is Nothing Then Exit Sub

    If oConnection.oObject.Value("State") = "CREATING" Then
      oConnection.oObject.Value("State") = "COMPLETED"
      If m_Special = specialTSP Then
        Dim devId As String = oConnection.oObject.Value("DeviceId").ToString()
        oDev = FetchObject(devId)
        SendTspConnMessage(oDev, oConnection, LINE_CALLSTATE, LINECALLSTATE_DISCONNECTED, LINEDISCONNECTMODE_NORMAL, 0)
        SendTspConnMessage(oDev, oConnection, LINE_CALLSTATE, LINECALLSTATE_IDLE, 0, 0)
      Else
        QueueMessage(hNewCall, LINE_CALLSTATE, oConnection.LineInstance, LINECALLSTATE_DISCONNECTED, LINEDISCONNECTMODE_NORMAL, 0)
        QueueMessage(hNewCall, LINE_CALLSTATE, oConnection.LineInstance, LINECALLSTATE_IDLE, 0, 0)
      End If
    End If

    Exit Sub
ErrHandler:
    HandleError("Tapi32.lineMakeCall_Async", Err)
    Resume Next
  End Sub

  ''' <summary>
  ''' Only logs the request and reports success. No digit monitoring is set up.
  ''' </summary>
  Public Function lineMonitorDigits(ByVal hCall As Integer, ByVal dwDigitModes As Integer) As Integer
    On Error GoTo ErrHandler
    DebugOutput(1, "lineMonitorDigits: {0}", hCall & "," & dwDigitModes)
    Return LINEERR_NONE

    Exit Function
ErrHandler:
    HandleError("Tapi32.lineMonitorDigits", Err)
    Resume Next
  End Function

  ''' <summary>
  ''' The low and high bounds are ignored. A fixed version is always written, and the 16-byte
  ''' extension ID is filled with the Int32 values 1, 2, 3 and 4 at offsets 0, 4, 8 and 12.
  ''' </summary>
  Public Function lineNegotiateAPIVersion(ByVal hLineApp As Integer, ByVal dwDeviceID As Integer, ByVal dwAPILowVersion As Integer, ByVal dwAPIHighVersion As Integer, ByVal lpdwAPIVersion As Long, ByVal lpExtensionID As Long) As Integer
    On Error GoTo ErrHandler
    DebugOutput(1, "lineNegotiateAPIVersion: {0}", hLineApp & "," & dwDeviceID & "," & dwAPILowVersion & "," & dwAPIHighVersion & "," & lpdwAPIVersion.ToString & "," & lpExtensionID.ToString)

    Marshal.WriteInt32(lpdwAPIVersion, &H20001)
    Marshal.WriteInt32(lpExtensionID, 1)
    Marshal.WriteInt32(lpExtensionID + 4, 2)
    Marshal.WriteInt32(lpExtensionID + 8, 3)
    Marshal.WriteInt32(lpExtensionID + 12, 4)


    Return LINEERR_NONE

    Exit Function
ErrHandler:
    HandleError("Tapi32.lineNegotiateAPIVersion", Err)
    Resume Next
  End Function

  Public Function lineOpen(ByVal bWide As Boolean,
                           ByVal hLineApp As Integer,
                           ByVal dwDeviceID As Integer,
                           ByVal lphLine As Long,
                           ByVal dwAPIVersion As Integer,
                           ByVal dwExtVersion As Integer,
                           ByVal dwCallbackInstance As Integer,
                           ByVal dwPrivileges As Integer,
                           ByVal dwMediaModes As Integer,
                           ByVal lpCallParams As Long,
                           ByVal lpfnEventProc As Long) As Integer
    On Error GoTo ErrHandler
    DebugOutput(1, "lineOpen: {0}", hLineApp & "," & dwDeviceID & "," & lphLine.ToString & "," & dwAPIVersion & "," & dwExtVersion & "," & dwCallbackInstance & "," & dwPrivileges & "," & dwMediaModes & "," & lpCallParams.ToString &
                                   IIf(bWide, ",Wide", ",Ansi"))

    ' dwCallbackInstance is actually the TSP handle of the device
    Dim oDeviceDef As dbPacket = GetDeviceFromDeviceIndex(dwDeviceID)
    Dim hNewLine As Integer
    If oDeviceDef Is Nothing OrElse Not oDeviceDef.Valid Then Return LINEERR_BADDEVICEID

    ' Each open asks for one more license than before. When the count goes past what was granted,
    ' the new total is requested. If the server still grants fewer, the count is set back to the
    ' grant and a fixed error code is returned. For example, with 2 granted, a third open requests
    ' 3; if only 2 come back, the count returns to 2 and the open fails.
    m_LicenseReq += 1
    If m_LicenseReq > m_LicenseRes Then
      Dim lic As dbResult = m_Session.RequestResource("TAPI", m_LicenseReq, "")
      If lic.Success Then
        m_LicenseRes = Val(lic.Value("Count"))
      End If
      If m_LicenseReq > m_LicenseRes Then
        m_LicenseReq = m_LicenseRes
        Return &H8000004B
      End If
    End If


    ' A zero lpfnEventProc registers the line with no delegate of its own. The device index and
    ' dwCallbackInstance are stored on the object.
    If lpfnEventProc = 0 Then
      hNewLine = AddObject("Line", oDeviceDef, -1, dwDeviceID, dwCallbackInstance, Nothing)
    Else
      Dim EventProc As Interfaces.LineEvent_Delegate64 = Marshal.GetDelegateForFunctionPointer(New IntPtr(lpfnEventProc), GetType(Interfaces.LineEvent_Delegate64))
      hNewLine = AddObject("Line", oDeviceDef, -1, dwDeviceID, dwCallbackInstance, EventProc)
    End If

    ' Monitor names carry the new line handle, for example "UC-CONN-5". AM mode watches
    ' connections only and asks for no initial values. Every other mode also watches the device
    ' State, and both of its monitors request InitialValues.
    If m_Special = specialAM Then
      m_Session.dbMonitor("CONNECTION", "UC-CONN-" & hNewLine, New dbFilter("DeviceId", oDeviceDef.Id), Nothing, New dbFields("All,Call\All"), Nothing, "IGNORE", Nothing)
    Else
      m_Session.dbMonitor("DEVICE", "UC-DEV-" & hNewLine, New dbFilter("Id", oDeviceDef.Id), Nothing, New dbFields("State"), New dbOptions("InitialValues"), "IGNORE", Nothing)
      m_Session.dbMonitor("CONNECTION", "UC-CONN-" & hNewLine, New dbFilter("DeviceId", oDeviceDef.Id), Nothing, New dbFields("All,Call\All"), New dbOptions("InitialValues"), "IGNORE", Nothing)
    End If
    ' This handle check runs after the monitors are registered.
    If hNewLine < 0 Then Return TapiError.LINEERR_OPERATIONFAILED
    If m_Special = specialTSP Then FetchObject(hNewLine).TspHandle = dwCallbackInstance

    Marshal.WriteInt32(lphLine, hNewLine)
    Return LINEERR_NONE

    Exit Function
ErrHandler:
    HandleError("Tapi32.lineOpen", Err)
    Resume Next
  End Function

  Public Function linePark(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal hCall As Integer, ByVal dwParkMode As Integer, ByVal lpszDirAddress As String, ByVal lpNonDirAddress As Long) As Integer
    On Error GoTo ErrHandler
    DebugOutput(1, "linePark: {0}", hCall & "," & dwParkMode & "," & lpszDirAddress & "," & lpNonDirAddress.ToString &
                                   IIf(bWide, ",Wide", ",Ansi"))

    ' Mode 1 becomes a blind transfer to lpszDirAddress. Any other mode becomes a hold, and the
    ' address is ignored.
    If dwParkMode = 1 Then
      linePark = lineBlindTransfer(dwRequestId, bWide, hCall, lpszDirAddress, 0)
    Else
      linePark = lineHold(dwRequestId, hCall)
    End If

    Exit Function
ErrHandler:
    HandleError("Tapi32.linePark", Err)
    Resume Next
  End Function

  ''' <summary>
  ''' Sends a Pickup command for the line's device. No call object is created, so zero is written as
  ''' the call handle and posted with the delayed reply.
  ''' </summary>
  Public Function linePickup(ByVal dwRequestId As Integer, ByVal bWide As Boolean, ByVal HLine As Integer, ByVal dwAddressID As Integer, ByVal lphCall As Long, ByVal lpszDestAddress As String, ByVal lpszGroupID As Long) As Integer
    On Error GoTo ErrHandler
    DebugOutput(1, "linePickup: {0}", HLine & "," & dwAddressID & "," & lphCall.ToString & "," & lpszDestAddress & "," & lpszGroupID.ToString &
                                     IIf(bWide, ",Wide", ",Ansi"))

    Dim oDev As TapiObject = FetchObject(HLine)
    Dim oPacket As New dbPacket

    If oDev Is Nothing Then Return LINEERR_INVALLINEHANDLE
    If dwRequestId = -1 Then dwRequestId = GetNextRequestId()

    oPacket.Value("Entity") = "DEVICE"
    oPacket.Value("Command") = "Pickup"
    oPacket.Value("Id") = oDev.Id
    oPacket.Value("Destination") = lpszDestAddress
    m_Session.Send(oPacket)
    Marshal.WriteInt32(lphCall, 0)
    SendDelayedReply(dwRequestId, oDev.LineInstance, dwRequestId, 0, 0)
    Return dwRequestId

    Exit Function
ErrHandler:
    HandleError("Tapi32.linePickup", Err)
    Resume Next
  End Function


#End Region


End Class
