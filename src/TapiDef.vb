Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports UCClient

''' <summary>
''' TAPI's constants, enums and structures (values and field order as in tapi.h), and the helpers
''' and globals that every Tapi32 file shares.
''' </summary>
Public Module TapiDef

#Region "Globals"
    ''' <summary>
    ''' DebugOutput writes a message only when its level is at most gDebug, so the default 0
    ''' silences DebugLevel 1 and 2 and lets only level-0 calls through.
    ''' </summary>
    Public gDebug As Integer = 0
    Public gEventProc As Interfaces.MasterLineEvent_Delegate64 = Nothing
    Public gSuppressCallInfo As Boolean = False
    Public glmCounter As Integer = 0
    Public This As Tapi32
    ' The call info fields whose changes are reported; ADP mode leaves TRUNK out.
    Public LINECALLINFOSTATE_ALL As Integer = LINECALLINFOSTATE_ORIGIN Or LINECALLINFOSTATE_REASON Or LINECALLINFOSTATE_TRUNK Or
        LINECALLINFOSTATE_CALLERID Or LINECALLINFOSTATE_CALLEDID Or LINECALLINFOSTATE_REDIRECTINGID
#End Region

#Region "Constants"
    ''' <summary>
    ''' The message id that goes with a CopyData block; SendMessage below hands such a block to a
    ''' window's WndProc.
    ''' </summary>
    Public Const WM_COPYDATA As Integer = &H4A
    Public Const NOERROR As Integer = 0
    Public Const LINEERR_NONE As Integer = 0
    ''' <summary>
    ''' Hex literals that fit 32 bits are Integer in VB, so &amp;H80000002 is stored as -2147483646,
    ''' the same bit pattern as TAPI's unsigned DWORD error code.
    ''' </summary>
    Public Const LINEERR_BADDEVICEID As Integer = &H80000002
    Public Const LINEERR_INVALCALLHANDLE As Integer = &H80000018
    Public Const LINEERR_INVALLINEHANDLE As Integer = &H8000002B
    Public Const LINEERR_STRUCTURETOOSMALL As Integer = &H8000004D

    ''' <summary>
    ''' TAPI message ids as carried in LINEMESSAGE.dwMessageID.
    ''' </summary>
    Public Const LINE_CALLINFO As Integer = 1
    Public Const LINE_CALLSTATE As Integer = 2
    Public Const LINE_LINEDEVSTATE As Integer = 8

    ''' <summary>
    ''' Each call state is a single bit, so states can be ORed into masks such as
    ''' LINECALLINFO.dwCallStates and tested with And.
    ''' </summary>
    Public Const LINECALLSTATE_IDLE As Integer = &H1
    Public Const LINECALLSTATE_OFFERING As Integer = &H2
    Public Const LINECALLSTATE_DIALTONE As Integer = &H8
    Public Const LINECALLSTATE_DIALING As Integer = &H10
    Public Const LINECALLSTATE_RINGBACK As Integer = &H20
    Public Const LINECALLSTATE_BUSY As Integer = &H40
    Public Const LINECALLSTATE_CONNECTED As Integer = &H100
    Public Const LINECALLSTATE_PROCEEDING As Integer = &H200
    Public Const LINECALLSTATE_ONHOLD As Integer = &H400
    Public Const LINECALLSTATE_CONFERENCED As Integer = &H800
    Public Const LINECALLSTATE_ONHOLDPENDTRANSFER As Integer = &H2000
    Public Const LINECALLSTATE_DISCONNECTED As Integer = &H4000
    Public Const LINECALLSTATE_UNKNOWN As Integer = &H8000

    ''' <summary>
    ''' Device-state bits, combinable in the same way as the call states.
    ''' </summary>
    Public Const LINEDEVSTATE_INSERVICE As Integer = &H40
    Public Const LINEDEVSTATE_OUTOFSERVICE As Integer = &H80
    Public Const LINEDEVSTATE_REINIT As Integer = &H40000

    Public Const LINEDISCONNECTMODE_NORMAL As Integer = &H1
    Public Const LINECALLPRIVILEGE_MONITOR As Integer = &H2
    Public Const LINECALLPRIVILEGE_OWNER As Integer = &H4

    ''' <summary>
    ''' These six bits make up LINECALLINFOSTATE_ALL: &amp;H100 Or &amp;H200 Or &amp;H4000 Or
    ''' &amp;H8000 Or &amp;H10000 Or &amp;H80000 = &amp;H9C300, and leaving TRUNK out gives
    ''' &amp;H98300.
    ''' </summary>
    Public Const LINECALLINFOSTATE_ORIGIN As Integer = &H100
    Public Const LINECALLINFOSTATE_REASON As Integer = &H200
    Public Const LINECALLINFOSTATE_TRUNK As Integer = &H4000
    Public Const LINECALLINFOSTATE_CALLERID As Integer = &H8000
    Public Const LINECALLINFOSTATE_CALLEDID As Integer = &H10000
    Public Const LINECALLINFOSTATE_REDIRECTINGID As Integer = &H80000

    Public Const LINECALLPARTYID_NAME As Integer = &H4
    Public Const LINECALLPARTYID_ADDRESS As Integer = &H8
    Public Const LINEADDRESSSHARING_PRIVATE As Integer = &H1
    Public Const LINEFORWARDMODE_UNCONDITIONAL As Integer = &H1
    Public Const LINETRANSFERMODE_CONFERENCE As Integer = &H2
    ''' <summary>
    ''' Bits for LINEINITIALIZEEXPARAMS.dwOptions; USEEVENT goes with that structure's hEvent field.
    ''' </summary>
    Public Const LINEINITIALIZEEXOPTION_USEHIDDENWINDOW As Integer = &H1
    Public Const LINEINITIALIZEEXOPTION_USEEVENT As Integer = &H2
#End Region

#Region "Enums"
    ''' <summary>
    ''' Compared against gDebug in DebugOutput: gDebug 1 shows Elements only, and gDebug 2 shows
    ''' both levels.
    ''' </summary>
    Public Enum DebugLevel
        Elements = 1
        Inputs = 2
    End Enum

    ''' <summary>
    ''' Its values repeat the LINEERR_ constants (InvalidCallHandle equals LINEERR_INVALCALLHANDLE),
    ''' so a ReturnCode converted to Integer compares directly with them.
    ''' </summary>
    Public Enum ReturnCode
        Success = 0
        InvalidCallHandle = &H80000018
        LineBadLineHandle = &H8000002B
        OperationUnavailable = &H80000049
        StructureTooSmall = &H8000004D
    End Enum

    ''' <summary>
    ''' The same codes in enum form; like the constants, these negative Integer values carry the
    ''' unsigned TAPI bit patterns.
    ''' </summary>
    Public Enum TapiError
        LINEERR_SUCCESS = 0
        LINEERR_BADDEVICEID = &H80000002
        LINEERR_INVALCALLHANDLE = &H80000018
        LINEERR_INVALLINEHANDLE = &H8000002B
        LINEERR_NODEVICE = &H80000042
        LINEERR_OPERATIONFAILED = &H80000048
        LINEERR_STRUCTURETOOSMALL = &H8000004D
    End Enum

    Public Enum LINEERR
        LINEERR_SUCCESS = 0
    End Enum

    Public Enum LINECALLPARTYID
        NAME = &H4
        ADDRESS = &H8
    End Enum

    Public Enum LINECALLREASON
        DIRECT = &H1
        PICKUP = &H10
        UNPARK = &H20
        REDIRECT = &H40
        TRANSFER = &H100
        PARKED = &H2000
    End Enum

    Public Enum LINECALLORIGIN
        OUTBOUND = &H1
        INTERNAL = &H2
        EXTERNAL = &H4
        INBOUND = &H80
    End Enum

    ''' <summary>
    ''' Two names share each value here and in LINEBEARERMODE, so either spelling compares equal.
    ''' </summary>
    Public Enum LINEMEDIAMODE
        interactivevoice = &H4
        LINEMEDIAMODE_INTERACTIVEVOICE = &H4
    End Enum

    Public Enum LINEBEARERMODE
        VOICE = &H1
        LINEBEARERMODE_VOICE = &H1
    End Enum

    Public Enum LINECALLPRIVILEGE
        MONITOR = &H2
        OWNER = &H4
    End Enum

    Public Enum LINECALLSTATEMODE
        SPECIFIC = &H1
    End Enum

    ''' <summary>
    ''' Values of LINEDEVCAPS.dwStringFormat; with UNICODE each string char takes two mem entries,
    ''' and with ASCII it takes one.
    ''' </summary>
    Public Enum StringFormat
        STRINGFORMAT_ASCII = 1
        STRINGFORMAT_UNICODE = 3
    End Enum

    Public Enum LINEADDRESSMODE
        LINEADDRESSMODE_ADDRESSID = &H1
        LINEADDRESSMODE_DIALABLEADDR = &H2
    End Enum
#End Region

#Region "Messages"
    ''' <summary>
    ''' A class, not a structure, so copies share one instance; the UInteger fields keep DWORD
    ''' values at or above 2147483648 positive.
    ''' </summary>
    Public Class LINEMESSAGE
        Public iCounter As UInteger
        Public hDevice As UInteger
        Public dwMessageID As UInteger
        Public dwCallbackInstance As UInteger
        Public dwParam1 As UInteger
        Public dwParam2 As UInteger
        Public dwParam3 As UInteger
    End Class

    ''' <summary>
    ''' Sequential layout with pointer-sized dwData and lpData; on 64-bit, Marshal.SizeOf gives 24
    ''' bytes (8 + 4 + 4 padding + 8), and on 32-bit it gives 12.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure CopyData
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure
#End Region

#Region "Structures"
    ' Variable data follows each fixed part as bytes, one char of mem a byte (its low byte):
    ' Mono's marshaller stops a Char() ByValArray at the first NUL.
    Private Function MemChars(bytes() As Byte) As Char()
        ' Every byte becomes the char with the same code (0 to 255), so MemBytes turns it back
        ' unchanged. A Nothing buffer, as in a structure never filled, reads as Nothing rather
        ' than an empty array.
        If bytes Is Nothing Then Return Nothing
        Return Array.ConvertAll(bytes, Function(b) ChrW(b))
    End Function

    ''' <summary>
    ''' The result is always exactly iSize bytes: longer input is cut, and shorter or Nothing input
    ''' is zero-padded. This keeps the array at the SizeConst length each structure declares.
    ''' </summary>
    Private Function MemBytes(chars() As Char, iSize As Integer) As Byte()
        ' bytes(iSize - 1) allocates iSize elements; an iSize of 0 gives an empty array.
        Dim bytes(iSize - 1) As Byte
        If chars IsNot Nothing Then
            For i As Integer = 0 To Math.Min(chars.Length, iSize) - 1
                ' Only the low byte is kept; And &HFF stops CByte from overflowing, so
                ' ChrW(&H263A) is stored as &H3A.
                bytes(i) = CByte(AscW(chars(i)) And &HFF)
            Next
        End If
        Return bytes
    End Function

    ''' <summary>
    ''' TAPI offsets count from the start of the structure. The 57 Integer fields fill 228 bytes, so
    ''' offset 228 is mem(0) and offset 240 is mem(12).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEADDRESSCAPS
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwLineDeviceID As Integer
        Public dwAddressSize, dwAddressOffset, dwDevSpecificSize, dwDevSpecificOffset As Integer
        Public dwAddressSharing, dwAddressStates, dwCallInfoStates, dwCallerIDFlags, dwCalledIDFlags As Integer
        Public dwConnectedIDFlags, dwRedirectionIDFlags, dwRedirectingIDFlags, dwCallStates As Integer
        Public dwDialToneModes, dwBusyModes, dwSpecialInfo, dwDisconnectModes As Integer
        Public dwMaxNumActiveCalls, dwMaxNumOnHoldCalls, dwMaxNumOnHoldPendingCalls, dwMaxNumConference As Integer
        Public dwMaxNumTransConf, dwAddrCapFlags, dwCallFeatures, dwRemoveFromConfCaps, dwRemoveFromConfState As Integer
        Public dwTransferModes, dwParkModes, dwForwardModes, dwMaxForwardEntries, dwMaxSpecificEntries As Integer
        Public dwMinFwdNumRings, dwMaxFwdNumRings, dwMaxCallCompletions, dwCallCompletionConds As Integer
        Public dwCallCompletionModes, dwNumCompletionMessages, dwCompletionMsgTextEntrySize As Integer
        Public dwCompletionMsgTextSize, dwCompletionMsgTextOffset, dwAddressFeatures As Integer
        Public dwPredictiveAutoTransferStates, dwNumCallTreatments, dwCallTreatmentListSize As Integer
        Public dwCallTreatmentListOffset, dwDeviceClassesSize, dwDeviceClassesOffset, dwMaxCallDataSize As Integer
        Public dwCallFeatures2, dwMaxNoAnswerTimeout, dwConnectedModes, dwOfferingModes, dwAvailableMediaModes As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=401)> Private memBytes() As Byte
        ''' <summary>
        ''' Each Get builds a new array, so changing an element of the result leaves the structure
        ''' untouched; assign the whole array back through Set instead.
        ''' </summary>
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 401)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEADDRESSSTATUS
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwNumInUse, dwNumActiveCalls, dwNumOnHoldCalls As Integer
        Public dwNumOnHoldPendCalls, dwAddressFeatures, dwNumRingsNoAnswer, dwForwardNumEntries As Integer
        Public dwForwardSize, dwForwardOffset, dwTerminalModesSize, dwTerminalModesOffset As Integer
        Public dwDevSpecificSize, dwDevSpecificOffset As Integer
        ' The one 32-byte LINEFORWARD entry that lineGetAddressStatus reports at offset 64.
        Public dwForwardMode As Integer
        ''' <summary>
        ''' With the 16 header fields (64 bytes), these 8 fields make the whole structure 96 bytes.
        ''' </summary>
        Public dwCallerAddressSize, dwCallerAddressOffset, dwDestCountryCode, dwDestAddressSize, dwDestAddressOffset As Integer
        Public dwCallerAddressType, dwDestAddressType As Integer
    End Structure

    ''' <summary>
    ''' Fixed part only: 14 Integer fields, or 56 bytes, with no buffer for the group list or
    ''' activity text.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEAGENTSTATUS
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwNumEntries, dwGroupListSize, dwGroupListOffset As Integer
        Public dwState, dwNextState, dwActivityID, dwActivitySize, dwActivityOffset As Integer
        Public dwAgentFeatures, dwValidStates, dwValidNextStates As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINECALLINFO
        ''' <summary>
        ''' 86 Integer fields make 344 bytes, so a caller ID with dwCallerIDOffset 344 starts at
        ''' mem(0) and runs for dwCallerIDSize entries.
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, HLine, dwLineDeviceID, dwAddressID As Integer
        Public dwBearerMode, dwRate, dwMediaMode, dwAppSpecific, dwCallID, dwRelatedCallID As Integer
        Public dwCallParamFlags, dwCallStates, dwMonitorDigitModes, dwMonitorMediaModes As Integer
        Public dwDialPause, dwDialSpeed, dwDigitDuration, dwWaitForDialtone As Integer
        Public dwOrigin, dwReason, dwCompletionID, dwNumOwners, dwNumMonitors, dwCountryCode, dwTrunk As Integer
        Public dwCallerIDFlags, dwCallerIDSize, dwCallerIDOffset, dwCallerIDNameSize, dwCallerIDNameOffset As Integer
        Public dwCalledIDFlags, dwCalledIDSize, dwCalledIDOffset, dwCalledIDNameSize, dwCalledIDNameOffset As Integer
        Public dwConnectedIDFlags, dwConnectedIDSize, dwConnectedIDOffset, dwConnectedIDNameSize, dwConnectedIDNameOffset As Integer
        Public dwRedirectionIDFlags, dwRedirectionIDSize, dwRedirectionIDOffset, dwRedirectionIDNameSize, dwRedirectionIDNameOffset As Integer
        Public dwRedirectingIDFlags, dwRedirectingIDSize, dwRedirectingIDOffset, dwRedirectingIDNameSize, dwRedirectingIDNameOffset As Integer
        Public dwAppNameSize, dwAppNameOffset, dwDisplayableAddressSize, dwDisplayableAddressOffset As Integer
        Public dwCalledPartySize, dwCalledPartyOffset, dwCommentSize, dwCommentOffset, dwDisplaySize, dwDisplayOffset As Integer
        Public dwUserUserInfoSize, dwUserUserInfoOffset, dwHighLevelCompSize, dwHighLevelCompOffset As Integer
        Public dwLowLevelCompSize, dwLowLevelCompOffset, dwChargingInfoSize, dwChargingInfoOffset As Integer
        Public dwTerminalModesSize, dwTerminalModesOffset, dwDevSpecificSize, dwDevSpecificOffset As Integer
        Public dwCallTreatment, dwCallDataSize, dwCallDataOffset As Integer
        Public dwSendingFlowspecSize, dwSendingFlowspecOffset, dwReceivingFlowspecSize, dwReceivingFlowspecOffset As Integer
        Public dwCallerIDAddressType, dwCalledIDAddressType, dwConnectedIDAddressType As Integer
        Public dwRedirectionIDAddressType, dwRedirectingIDAddressType As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=601)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 601)
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Fixed part only: 9 fields, or 36 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINECALLSTATUS
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwCallState, dwCallStateMode As Integer
        Public dwCallPrivilege, dwCallFeatures, dwDevSpecificSize, dwDevSpecificOffset As Integer
    End Structure

    ''' <summary>
    ''' The 6-field list header (24 bytes) is followed inline by one country entry starting at
    ''' dwCountryID, so a dwCountryListOffset of 24 points at it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINECOUNTRYLIST
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwNumCountries, dwCountryListSize, dwCountryListOffset As Integer
        Public dwCountryID, dwCountryCode, dwNextCountryID, dwCountryNameSize, dwCountryNameOffset As Integer
        Public dwSameAreaRuleSize, dwSameAreaRuleOffset, dwLongDistanceRuleSize, dwLongDistanceRuleOffset As Integer
        Public dwInternationalRuleSize, dwInternationalRuleOffset As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINECALLLIST
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwCallsNumEntries, dwCallsSize, dwCallsOffset As Integer
        ''' <summary>
        ''' hCall1 sits at byte 24, right after the header, and holds one call handle; dwCallsOffset
        ''' 24 with dwCallsSize 4 describes it.
        ''' </summary>
        Public hCall1 As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEDEVCAPS
        ''' <summary>
        ''' 63 Integer fields fill 252 bytes, so a line name at dwLineNameOffset 252 starts at
        ''' mem(0).
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwProviderInfoSize, dwProviderInfoOffset As Integer
        Public dwSwitchInfoSize, dwSwitchInfoOffset, dwPermanentLineID, dwLineNameSize, dwLineNameOffset As Integer
        Public dwStringFormat, dwAddressModes, dwNumAddresses, dwBearerModes, dwMaxRate, dwMediaModes As Integer
        Public dwGenerateToneModes, dwGenerateToneMaxNumFreq, dwGenerateDigitModes, dwMonitorToneMaxNumFreq As Integer
        Public dwMonitorToneMaxNumEntries, dwMonitorDigitModes, dwGatherDigitsMinTimeout, dwGatherDigitsMaxTimeout As Integer
        Public dwMedCtlDigitMaxListSize, dwMedCtlMediaMaxListSize, dwMedCtlToneMaxListSize, dwMedCtlCallStateMaxListSize As Integer
        Public dwDevCapFlags, dwMaxNumActiveCalls, dwAnswerMode, dwRingModes, dwLineStates As Integer
        Public dwUUIAcceptSize, dwUUIAnswerSize, dwUUIMakeCallSize, dwUUIDropSize, dwUUISendUserUserInfoSize, dwUUICallInfoSize As Integer
        Public dwMinDialPause, dwMinDialSpeed, dwMinDigitDuration, dwMinWaitForDialtone As Integer
        Public dwMaxDialPause, dwMaxDialSpeed, dwMaxDigitDuration, dwMaxWaitForDialtone As Integer
        Public dwDefaultDialPause, dwDefaultDialSpeed, dwDefaultDigitDuration, dwDefaultWaitForDialtone As Integer
        Public dwNumTerminals, dwTerminalCapsSize, dwTerminalCapsOffset, dwTerminalTextEntrySize As Integer
        Public dwTerminalTextSize, dwTerminalTextOffset, dwDevSpecificSize, dwDevSpecificOffset, dwLineFeatures As Integer
        Public dwSettableDevStatus, dwDeviceClassesSize, dwDeviceClassesOffset As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=401)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 401)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEDEVSTATUS
        ''' <summary>
        ''' 22 Integer fields, or 88 bytes, come before the 401-byte mem buffer, so offset 88 is
        ''' mem(0).
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwNumOpens, dwOpenMediaModes, dwNumActiveCalls As Integer
        Public dwNumOnHoldCalls, dwNumOnHoldPendCalls, dwLineFeatures, dwNumCallCompletions, dwRingMode As Integer
        Public dwSignalLevel, dwBatteryLevel, dwRoamMode, dwDevStatusFlags, dwTerminalModesSize As Integer
        Public dwTerminalModesOffset, dwDevSpecificSize, dwDevSpecificOffset, dwAvailableMediaModes As Integer
        Public dwAppInfoSize, dwAppInfoOffset As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=401)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 401)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINETRANSLATECAPS
        ''' <summary>
        ''' The 11 header fields (44 bytes) run up to dwCurrentPreferredCardID. One location entry
        ''' follows from dwPermanentLocationID at byte 44, and mem starts at byte 112.
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwNumLocations, dwLocationListSize, dwLocationListOffset As Integer
        Public dwCurrentLocationID, dwNumCards, dwCardListSize, dwCardListOffset, dwCurrentPreferredCardID As Integer
        Public dwPermanentLocationID, dwLocationNameSize, dwLocationNameOffset, dwCountryCode As Integer
        Public dwCityCodeSize, dwCityCodeOffset, dwPreferredCardID, dwLocalAccessCodeSize, dwLocalAccessCodeOffset As Integer
        Public dwLongDistanceAccessCodeSize, dwLongDistanceAccessCodeOffset, dwTollPrefixListSize As Integer
        Public dwTollPrefixListOffset, dwCountryID, dwOptions, dwCancelCallWaitingSize, dwCancelCallWaitingOffset As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=201)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 201)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEPROVIDERLIST
        ''' <summary>
        ''' A header of 6 fields is followed by one provider entry at byte 24; its file name offset
        ''' counts from the start, so offset 36 is mem(0).
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwNumProviders, dwProviderListSize, dwProviderListOffset As Integer
        Public dwPermanentProviderId1, dwPermanentFilenameSize1, dwPermanentFilenameOffset1 As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=401)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 401)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINETRANSLATEOUTPUT
        ''' <summary>
        ''' Ten fields fill 40 bytes, so a dwDialableStringOffset of 40 is mem(0).
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwDialableStringSize, dwDialableStringOffset As Integer
        Public dwDisplayableStringSize, dwDisplayableStringOffset, dwCurrentCountry, dwDestCountry As Integer
        Public dwTranslateResults As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=401)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 401)
            End Set
        End Property
    End Structure

    ''' <summary>A LINEFORWARDLIST with its one LINEFORWARD entry; its strings follow 32 bytes in.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEFORWARDLIST2
        Public dwTotalSize, dwNumEntries As Integer
        Public dwForwardMode, dwSourceAddressSize, dwSourceAddressOffset, dwDestCountryCode As Integer
        Public dwDestAddressSize, dwDestAddressOffset As Integer
        ''' <summary>
        ''' This buffer is 400 bytes, not 401, making 432 bytes in all.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=400)> Private memBytes() As Byte
        Public Property mem As Char()
            Get
                Return MemChars(memBytes)
            End Get
            Set(value As Char())
                memBytes = TapiDef.MemBytes(value, 400)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure LINEINITIALIZEEXPARAMS
        ''' <summary>
        ''' Four Integers put hEvent at byte 16, already 8-aligned, and dwCompletionKey at 24;
        ''' Marshal.SizeOf pads the whole to 32.
        ''' </summary>
        Public dwTotalSize, dwNeededSize, dwUsedSize, dwOptions As Integer
        ' The handle union, pointer-sized as in the 64-bit layout.
        Public hEvent As Long
        Public dwCompletionKey As Integer
    End Structure
#End Region

#Region "Helpers"
    Public Sub HandleError(sWhere As String, oErr As ErrObject)
        ' Folds the VB error into one line: number 13 with description Type mismatch gives "13:
        ' Type mismatch".
        HandleError(sWhere, oErr.Number & ": " & oErr.Description)
    End Sub

    Public Sub HandleError(sWhere As String, sText As String)
        ' Any failure while tracing is swallowed, so logging from an On Error handler cannot raise
        ' a second error.
        Try
            Trace.WriteLine(Now.ToString("HH:mm:ss.fff") & " Error in " & sWhere & ": " & sText)
        Catch
        End Try
    End Sub

    ''' <summary>Logs sText when level is at most the Debug setting; formats it only when args are given.</summary>
    Public Sub DebugOutput(level As Integer, sText As String, ParamArray args() As Object)
        If level > gDebug Then Exit Sub
        Try
            ' Formatting only when args are given keeps literal braces in plain messages; with
            ' args, a bad format string throws, the Catch takes it and the line is lost.
            If args IsNot Nothing AndAlso args.Length > 0 Then sText = String.Format(sText, args)
            Trace.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & sText)
        Catch
        End Try
    End Sub

    ''' <summary>True for registry and packet values such as 1, "1", "True" or True.</summary>
    Public Function IsTrue(value As Object) As Boolean
        If value Is Nothing Then Return False
        ' CStr gives "True" for a Boolean and "1" for a registry DWORD of 1, and "-1" matches
        ' CInt(True). Everything else, including "0", "", "2" and "no", is False.
        Select Case UCase(Trim(CStr(value)))
            Case "1", "-1", "TRUE", "YES"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Copies through a managed buffer: the whole source is read before the destination is written,
    ''' so overlapping ranges come out as with memmove. Both pointers must be valid for len bytes,
    ''' and a zero or negative len does nothing.
    ''' </summary>
    Public Sub CopyMemory(dest As IntPtr, src As IntPtr, len As Integer)
        If len <= 0 Then Exit Sub
        Dim buffer(len - 1) As Byte
        Marshal.Copy(src, buffer, 0, len)
        Marshal.Copy(buffer, 0, dest, len)
    End Sub

    Public Sub CopyMemory(dest As Long, src As IntPtr, len As Integer)
        ' For addresses held in a Long, like the buffer pointers tapiGetLocationInfo receives.
        CopyMemory(New IntPtr(dest), src, len)
    End Sub

    ''' <summary>Hands the message to the window of this process that owns hWnd, as user32 does.</summary>
    Public Function SendMessage(hWnd As Integer, wMsg As Integer, wParam As Integer, ByRef lParam As CopyData) As Integer
        ' Only windows of this process are found; with none, 0 is returned, the same as a handler
        ' that leaves Result at 0.
        Dim window As NativeWindow = NativeWindow.FromHandle(New IntPtr(hWnd))
        If window Is Nothing Then Return 0
        ' The CopyData is marshalled into an unmanaged block whose address becomes lParam. The
        ' block is freed as soon as WndProc returns, so the receiver must copy what it needs
        ' before returning.
        Dim lp As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(lParam))
        Try
            ' fDeleteOld is False because the block is freshly allocated and holds nothing to
            ' release.
            Marshal.StructureToPtr(lParam, lp, False)
            Dim args() As Object = {Message.Create(New IntPtr(hWnd), wMsg, New IntPtr(wParam), lp)}
            ' WndProc is Protected, hence the NonPublic lookup. Message is a structure passed
            ' ByRef, and Invoke writes the changed value back into args(0), which is why Result is
            ' read from there.
            GetType(NativeWindow).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(window, args)
            Return CType(args(0), Message).Result.ToInt32
        Finally
            Marshal.FreeHGlobal(lp)
        End Try
    End Function
#End Region

End Module
