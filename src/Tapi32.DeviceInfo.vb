' Builds the answers for a block of TAPI line functions from device records held by the client
' session. The size-checked getters share one pattern. Each reads the caller's dwTotalSize from
' offset 0 and fills a managed structure: a fixed header plus a char buffer of appended strings.
' It then marshals that structure to unmanaged memory and copies dwUsedSize bytes back, or writes
' a needed size at offset 4 when the buffer is too small. lineGetMessage drains the shared
' m_Messages queue that m_Event signals, and lineHold forwards a request over m_Session. Each
' function uses On Error with HandleError and Resume Next, so a failing statement is logged and
' execution continues after it.
Imports System.Runtime.InteropServices
Imports UCClient
Imports System.Threading

Partial Public Class Tapi32

    ''' <summary>
    ''' m_Special is compared against these values to change naming and capability fields in
    ''' lineGetDevCaps, unless m_SpecialOptions contains "Hosted".
    ''' </summary>
    Private Const specialAM As String = "AM"
    Private Const specialSingular As String = "Singular"
    Private Const specialRander As String = "Rander"
    Private Const specialEAP As String = "EAP"
    Private Const specialAccredo As String = "Accredo"
    Private Const specialNcall As String = "nCall"
    Private Const specialTelefonBuch As String = "TelefonBuch"
#Region "Interface"
    ''' <summary>
    ''' Fills a LINEDEVCAPS for the device at index dwDeviceID, with bWide choosing Unicode or ANSI
    ''' strings. Name, provider info and switch info are appended after the fixed &amp;HFC-byte
    ''' (252) header only when the caller's buffer is larger than that header. Otherwise only the
    ''' fixed fields are returned.
    ''' </summary>
    Public Function lineGetDevCaps(ByVal bWide As Boolean, ByVal hLineApp As Int32, ByVal dwDeviceID As Int32,
                                   ByVal dwAPIVersion As Int32, ByVal dwExtVersion As Int32,
                                   ByVal lpLineDevCaps As Int64) As Int32
        On Error GoTo errlabel
        Dim lNeededMemory As Integer
        DebugOutput (1, "lineGetDevCaps: {0}", hLineApp & "," & dwDeviceID & "," & dwAPIVersion & "," & dwExtVersion & "," & lpLineDevCaps.ToString & IIf(bWide, ",Wide", ",Ansi"))
        ' An unknown index returns LINEERR_BADDEVICEID before any caller memory is read or
        ' written.
        Dim oDevice As UCClient.dbPacket = GetDeviceFromDeviceIndex(dwDeviceID)
        If oDevice Is Nothing Then
            Return TapiError.LINEERR_BADDEVICEID
        End If
        Dim isTelefonBuch As Boolean = False
        Dim lSize As Integer = 0
        ' A null pointer leaves lSize at 0, which later leads to the too-small branch.
        If (lpLineDevCaps <> 0) Then
            lSize = Marshal.ReadInt32(lpLineDevCaps)
        End If
        Dim LineDevCaps As New LINEDEVCAPS
        LineDevCaps.mem = New Char(400) {}
        Dim sName As String = oDevice.Value("Name")
        Dim sDepartment As String = "Unified Communications"
        Dim sSwitchName As String = oDevice.Value("Equipment\PBXFullType", "UC Tapi")
        Dim nMemoryPos As Integer = 0
        ' The text compare also matches "hosted". Hosted mode takes the department field and keeps
        ' the full name, whatever m_Special is.
        If InStr(m_SpecialOptions, "Hosted", vbTextCompare) > 0 Then
            sDepartment = oDevice.Value("Department")
        Else
            Select Case m_Special
                Case specialAM, specialADP, specialNcall, specialEAP
                    sDepartment = oDevice.Value("Equipment\Name")
                    sName = oDevice.Value("ShortName")
                Case specialSingular
                    sDepartment = "Avaya"
                Case Else
                    ' m_SpecialNumberName forces the same short-number naming as the listed
                    ' integrations, and Rander naming applies only when it is off.
                    If m_SpecialNumberName Then
                        sDepartment = oDevice.Value("Equipment\Name")
                        sName = oDevice.Value("ShortName")
                    Else
                        Select Case m_Special
                            Case specialRander
                                ' The short name is padded to four digits or cut to its last four:
                                ' "42" gives "EXT0042", and "12345" gives "EXT2345".
                                sName = "EXT" & Right("0000" & oDevice.Value("ShortName"), 4)
                        End Select
                    End If
            End Select
        End If

        ' Val takes the leading numeric part, so a short name "4912345678" yields 345678 and a
        ' non-numeric one yields 0. The modulo keeps the ID below one million before CInt.
        LineDevCaps.dwPermanentLineID = CInt(Val(oDevice.Value("ShortName")) Mod 1000000I)
        LineDevCaps.dwStringFormat = IIf(bWide, StringFormat.STRINGFORMAT_UNICODE, StringFormat.STRINGFORMAT_ASCII)
        LineDevCaps.dwAddressModes = LINEADDRESSMODE.LINEADDRESSMODE_ADDRESSID Or LINEADDRESSMODE.LINEADDRESSMODE_DIALABLEADDR
        LineDevCaps.dwBearerModes = LINEBEARERMODE.LINEBEARERMODE_VOICE
        LineDevCaps.dwMediaModes = LINEMEDIAMODE.LINEMEDIAMODE_INTERACTIVEVOICE
        If m_Special = specialEAP Then
            LineDevCaps.dwMediaModes = &H10
        End If
        LineDevCaps.dwNumAddresses = 1
        LineDevCaps.dwDevCapFlags = 0
        LineDevCaps.dwMaxNumActiveCalls = 10
        LineDevCaps.dwRingModes = 1
        LineDevCaps.dwLineStates = &H440600
        LineDevCaps.dwLineFeatures = &H70010C + IIf(m_Special = specialADP, &H800000, 0)
        If m_Special = specialAccredo Then
        End If
        ' In TelefonBuch mode a 240-byte buffer is always treated as too small, so the call takes
        ' the partial-copy branch.
        If m_Special = specialTelefonBuch Then
            isTelefonBuch = (lSize = 240)
        End If
        ' Each AddNextData result is stored as a string's offset and lNeededMemory as its size.
        ' nMemoryPos is shared across the three calls and later gives the used size, so the call
        ' order fixes the layout.
        If (lSize > &HFC) Then
            LineDevCaps.dwLineNameOffset = AddNextData(bWide, LineDevCaps.mem, nMemoryPos, lNeededMemory, sName, lSize, &HFC)
            LineDevCaps.dwLineNameSize = lNeededMemory

            LineDevCaps.dwProviderInfoOffset = AddNextData(bWide, LineDevCaps.mem, nMemoryPos, lNeededMemory, sDepartment, lSize, &HFC)
            LineDevCaps.dwProviderInfoSize = lNeededMemory


            LineDevCaps.dwSwitchInfoOffset = AddNextData(bWide, LineDevCaps.mem, nMemoryPos, lNeededMemory, sSwitchName, lSize, &HFC)
            LineDevCaps.dwSwitchInfoSize = lNeededMemory
        End If

        ' A 240-byte request is answered with exactly 240 bytes and no strings. Any other size
        ' reports the header plus the appended bytes, for example 252 when nothing was appended.
        If (lSize = &HF0) Then
            LineDevCaps.dwUsedSize = &HF0
        Else
            LineDevCaps.dwUsedSize = nMemoryPos + &HFC
        End If
        LineDevCaps.dwNeededSize = LineDevCaps.dwUsedSize
        ' And evaluates both sides, so a TelefonBuch 240-byte buffer fails here even though 240 <=
        ' 240.
        If ((LineDevCaps.dwUsedSize <= lSize) And Not isTelefonBuch) Then
            LineDevCaps.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(LineDevCaps))
            Marshal.StructureToPtr(LineDevCaps, ToLineParams, False)
            CopyMemory(lpLineDevCaps, ToLineParams, LineDevCaps.dwUsedSize)
            Marshal.FreeHGlobal(ToLineParams)
            Return LINEERR.LINEERR_SUCCESS
        Else
            LineDevCaps.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(LineDevCaps))
            Marshal.StructureToPtr(LineDevCaps, ToLineParams, False)
            ' Only Math.Min(dwUsedSize, lSize) bytes are copied, so a 100-byte buffer receives the
            ' first 100 bytes of the header, and the call still returns success.
            CopyMemory(New IntPtr(lpLineDevCaps), ToLineParams, Math.Min(LineDevCaps.dwUsedSize, lSize))
            Marshal.FreeHGlobal(ToLineParams)
            ' After logging, the dwNeededSize field at offset 4 is set to the used size plus 1000,
            ' so a retry allocates with room to spare.
            DebugOutput(1, "Structure too small: lineGetDevCaps - Given: {0}, Needed: {1}", lSize, LineDevCaps.dwUsedSize)
            'Needed memory
            Marshal.WriteInt32(lpLineDevCaps + 4, LineDevCaps.dwUsedSize + 1000)
            Return LINEERR.LINEERR_SUCCESS
        End If
        Exit Function

errlabel:
        HandleError("Tapi32.lineGetDevCaps", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Logs the request and returns 0 without writing to lpDeviceConfig.
    ''' </summary>
    Public Function lineGetDevConfig(ByVal bWide As Boolean, ByVal dwDeviceID As Int32,
                                     ByVal lpDeviceConfig As Int64, ByVal lpszDeviceClass As String) As Int32
        On Error GoTo errlabel
        DebugOutput(1, "lineGetDevConfig: {0}", dwDeviceID & "," & lpDeviceConfig.ToString & "," & lpszDeviceClass & IIf(bWide, ",Wide", ",Ansi"))
        Return 0

errlabel:
        HandleError("Tapi32.lineGetDevConfig", Err)
        Resume Next
    End Function
    Public Function lineGetIcon(ByVal bWide As Boolean, ByVal dwDeviceID As Int32, ByVal lpszDeviceClass As String, ByVal lphIcon As Int64) As Int32
        On Error GoTo errlabel
        ' The icon is kept for this object's life, and its handle fills the caller's pointer-sized slot.
        Static oIcon As System.Drawing.Icon = My.Resources.telephone
        ' WriteIntPtr writes 4 or 8 bytes to match the process bitness.
        Marshal.WriteIntPtr(lphIcon, oIcon.Handle)
        Return 0

errlabel:
        HandleError("Tapi32.lineGetIcon", Err)
        Resume Next
    End Function
    Public Function lineGetID(ByVal bWide As Boolean, ByVal hLine As Int32, ByVal dwAddressID As Int32, ByVal hCall As Int32, ByVal dwSelect As Int32,
                              ByVal lpDeviceID As Int64, ByVal lpszDeviceClass As String, ByVal hTargetProcess As Int32) As Int32
        On Error GoTo errlabel
        ' Every device class gets LINEERR_NODEVICE, and nothing is written to lpDeviceID.
        Return TapiError.LINEERR_NODEVICE

errlabel:
        HandleError("Tapi32.lineGetID", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Reports status for an open line handle. The used size is fixed at &amp;H1DC (476) whatever
    ''' bWide is, since no strings are appended.
    ''' </summary>
    Public Function lineGetLineDevStatus(ByVal bWide As Boolean, ByVal hLine As Int32, ByVal lpLineDevStatus As Int64) As Int32
        On Error GoTo errlabel
        Dim lSize As Integer
        DebugOutput(1, "lineGetLineDevStatus: {0}", hLine & "," & lpLineDevStatus.ToString & IIf(bWide, ",Wide", ",Ansi"))
        Dim oTapiObjectLine As TapiObject
        oTapiObjectLine = FetchObject(hLine)
        If oTapiObjectLine Is Nothing Then
            Return TapiError.LINEERR_INVALLINEHANDLE
        End If
        If (lpLineDevStatus <> 0) Then
            lSize = Marshal.ReadInt32(lpLineDevStatus)
        End If
        Dim LineDevStatus As New LINEDEVSTATUS
        LineDevStatus.Mem = New Char(400) {}
        LineDevStatus.dwOpenMediaModes = LINEMEDIAMODE.LINEMEDIAMODE_INTERACTIVEVOICE
        LineDevStatus.dwNumActiveCalls = 0
        LineDevStatus.dwNumOnHoldCalls = 0
        LineDevStatus.dwLineFeatures = &H10C
        LineDevStatus.dwUsedSize = &H1DC
        ' UCase makes the match case-insensitive. Offline-like states and an empty state leave
        ' dwDevStatusFlags at zero, and any other state sets &H44.
        Select Case UCase(oTapiObjectLine.oObject.Value("State"))
            Case "OFFLINE", "NOMONITOR", "NOLICENSE", "FAILED", "UNKNOWN", ""
            Case Else
                LineDevStatus.dwDevStatusFlags = &H44
        End Select
        LineDevStatus.dwNeededSize = LineDevStatus.dwUsedSize
        ' Unlike lineGetDevCaps, a short buffer gets nothing copied, and LINEERR_STRUCTURETOOSMALL
        ' is returned.
        If (LineDevStatus.dwUsedSize <= lSize) Then
            LineDevStatus.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(LineDevStatus))
            Marshal.StructureToPtr(LineDevStatus, ToLineParams, False)
            CopyMemory(lpLineDevStatus, ToLineParams, LineDevStatus.dwUsedSize)
            Marshal.FreeHGlobal(ToLineParams)
            Return LINEERR.LINEERR_SUCCESS
        Else
            DebugOutput(1, "Structure too small: lineGetLineDevStatus - Given: {0}, Needed: {1}", lSize, LineDevStatus.dwUsedSize)
            'Needed memory
            Marshal.WriteInt32(lpLineDevStatus + 4, LineDevStatus.dwUsedSize + 1000)
            Return TapiError.LINEERR_STRUCTURETOOSMALL
        End If
        Exit Function

errlabel:
        HandleError("Tapi32.lineGetLineDevStatus", Err)
        Resume Next
    End Function
    Public Function lineGetMessage(ByVal hLineApp As Int32, ByVal lpLineMessage As Int64, ByVal dwTimeout As Int32) As Int32
        On Error GoTo errlabel
        DebugOutput(1, "lineGetMessage: {0}", hLineApp & "," & lpLineMessage.ToString & "," & dwTimeout)
        Dim lm As LINEMESSAGE
        ' A non-empty queue skips the wait. Otherwise the thread blocks on m_Event for up to
        ' dwTimeout milliseconds, and -1 waits without limit.
        If m_Messages.Count > 0 Then

        Else
            m_Event.WaitOne(dwTimeout, True)
        End If
        ' The count is checked again under the lock, because the wait may have timed out or
        ' another caller may have taken the last message. An empty queue then fails the call.
        SyncLock m_Messages.SyncRoot
            If m_Messages.Count = 0 Then
                Return TapiError.LINEERR_OPERATIONFAILED
            Else
                lm = m_Messages.Dequeue
                ' The event is reset only once the queue is empty, so it stays signalled while
                ' messages remain and later callers do not block.
                If m_Messages.Count = 0 Then
                    m_Event.Reset()
                End If
            End If
        End SyncLock

        If lm Is Nothing Then
            Return TapiError.LINEERR_OPERATIONFAILED
        End If
        ' hDevice and dwMessageID are written as 32-bit values at offsets 0 and 4, and the
        ' remaining fields follow from offset 8.
        Marshal.WriteInt32(lpLineMessage + 0 * 4, lm.hDevice)
        Marshal.WriteInt32(lpLineMessage + 1 * 4, CInt(lm.dwMessageID))
        ' In a 64-bit process each remaining field takes 8 bytes, at offsets 8, 16, 24 and 32. In
        ' a 32-bit process each takes 4 bytes, at 8, 12, 16 and 20, and CInt narrows the values.
        If IntPtr.Size = 8 Then
            Marshal.WriteInt64(lpLineMessage + 2 * 4, lm.dwCallbackInstance)
            Marshal.WriteInt64(lpLineMessage + 4 * 4, lm.dwParam1)
            Marshal.WriteInt64(lpLineMessage + 6 * 4, lm.dwParam2)
            Marshal.WriteInt64(lpLineMessage + 8 * 4, lm.dwParam3)
        Else
            Marshal.WriteInt32(lpLineMessage + 2 * 4, CInt(lm.dwCallbackInstance))
            Marshal.WriteInt32(lpLineMessage + 3 * 4, CInt(lm.dwParam1))
            Marshal.WriteInt32(lpLineMessage + 4 * 4, CInt(lm.dwParam2))
            Marshal.WriteInt32(lpLineMessage + 5 * 4, CInt(lm.dwParam3))
        End If
        Return TapiError.LINEERR_SUCCESS

errlabel:
        HandleError("Tapi32.lineGetMessage", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Always reports an empty call list whatever hLine, dwAddressID and dwSelect are, returning
    ''' only the 28-byte header.
    ''' </summary>
    Public Function lineGetNewCalls(ByVal hLine As Int32, ByVal dwAddressID As Int32, ByVal dwSelect As Int32, ByVal lpCallList As Int64) As Int32
        On Error GoTo errlabel
        Dim lSize As Integer
        DebugOutput(1, "lineGetNewCalls: {0}", hLine & "," & dwAddressID & "," & dwSelect & "," & lpCallList.ToString)
        Dim LineCallList As New LINECALLLIST
        If (lpCallList <> 0) Then
            lSize = Marshal.ReadInt32(lpCallList)
        End If

        LineCallList.dwUsedSize = 28
        LineCallList.dwNeededSize = LineCallList.dwUsedSize
        LineCallList.dwCallsNumEntries = 0
        LineCallList.dwCallsSize = 0
        LineCallList.dwCallsOffset = 0
        If (LineCallList.dwUsedSize <= lSize) Then
            LineCallList.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(LineCallList))
            Marshal.StructureToPtr(LineCallList, ToLineParams, False)
            CopyMemory(lpCallList, ToLineParams, LineCallList.dwUsedSize)
            Marshal.FreeHGlobal(ToLineParams)
            Return LINEERR.LINEERR_SUCCESS
        Else
            DebugOutput(1, "Structure too small: lineGetNewCalls - Given: {0}, Needed: {1}", lSize, LineCallList.dwUsedSize)
            'Needed memory
            Marshal.WriteInt32(lpCallList + 4, LineCallList.dwUsedSize + 1000)
            Return TapiError.LINEERR_STRUCTURETOOSMALL
        End If
        Exit Function

errlabel:
        HandleError("Tapi32.lineGetNewCalls", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Describes a single location. Its strings sit after a &amp;H70-byte (112) header, which is
    ''' why &amp;H70 is added to every offset AddNextData returns.
    ''' </summary>
    Public Function lineGetTranslateCaps(ByVal bWide As Boolean, ByVal hLineApp As Int32, ByVal dwAPIVersion As Int32, ByVal lpTranslateCaps As Int64) As Int32
        On Error GoTo errlabel
        Dim lSize As Integer
        Dim nNeededMemory As Int32
        Dim nMemoryPos As Integer = 0
        DebugOutput(1, "lineGetTranslateCaps: {0}", hLineApp & "," & dwAPIVersion & "," & lpTranslateCaps.ToString & IIf(bWide, ",Wide", ",Ansi"))
        If (lpTranslateCaps <> 0) Then
            lSize = Marshal.ReadInt32(lpTranslateCaps)
        End If

        Dim ltc As New LINETRANSLATECAPS
        ltc.mem = New Char(200) {}
        ltc.dwLocationListOffset = &H2C
        ' Below 112 bytes nothing is appended, so the used size stays 112 and the call returns
        ' LINEERR_STRUCTURETOOSMALL. Whenever the appended strings take bytes, the used size
        ' exceeds 112, so an exactly 112-byte buffer also fails and the caller must retry.
        If (lSize >= (112)) Then
            ltc.dwNumLocations = 1
            ltc.dwNumCards = 0
            ltc.dwCurrentLocationID = 1
            ltc.dwPermanentLocationID = 1
            ltc.dwLocationNameOffset = AddNextData(bWide, ltc.mem, nMemoryPos, nNeededMemory, "My location", 999) + &H70
            ltc.dwLocationNameSize = nNeededMemory
            ltc.dwCountryCode = &H2C
            ltc.dwCityCodeOffset = AddNextData(bWide, ltc.mem, nMemoryPos, nNeededMemory, "0", 999) + &H70
            ltc.dwCityCodeSize = nNeededMemory
            ltc.dwLocalAccessCodeOffset = AddNextData(bWide, ltc.mem, nMemoryPos, nNeededMemory, "", 999) + &H70
            ltc.dwLocalAccessCodeSize = nNeededMemory
            ltc.dwLongDistanceAccessCodeOffset = AddNextData(bWide, ltc.mem, nMemoryPos, nNeededMemory, "", 999) + &H70
            ltc.dwLongDistanceAccessCodeSize = nNeededMemory
            ltc.dwTollPrefixListOffset = AddNextData(bWide, ltc.mem, nMemoryPos, nNeededMemory, "", 999) + &H70
            ltc.dwTollPrefixListSize = nNeededMemory
            ltc.dwCountryID = &H2C
            ltc.dwOptions = 0
            ltc.dwCancelCallWaitingOffset = AddNextData(bWide, ltc.mem, nMemoryPos, nNeededMemory, "", 999) + &H70
            ltc.dwCancelCallWaitingSize = nNeededMemory
            ltc.dwLocationListOffset = &H2C
            ltc.dwLocationListSize = &H44
        End If
        ltc.dwUsedSize = nMemoryPos + (&H70)
        ltc.dwNeededSize = ltc.dwUsedSize
        If ltc.dwUsedSize <= lSize Then
            ltc.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(ltc))
            Marshal.StructureToPtr(ltc, ToLineParams, False)
            CopyMemory(lpTranslateCaps, ToLineParams, ltc.dwUsedSize)
            Marshal.FreeHGlobal(ToLineParams)
            Return LINEERR.LINEERR_SUCCESS
        Else
            DebugOutput(1, "Structure too small: lineGetTranslateCaps - Given: {0}, Needed: {1}", lSize, ltc.dwUsedSize)
            'Needed memory
            Marshal.WriteInt32(lpTranslateCaps + 4, ltc.dwUsedSize + 1000)
            Return TapiError.LINEERR_STRUCTURETOOSMALL
        End If

errlabel:
        HandleError("Tapi32.lineGetTranslateCaps", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Reports one provider entry with fixed header values and a single file name string.
    ''' </summary>
    Public Function lineGetProviderList(ByVal bWide As Boolean, ByVal dwAPIVersion As Int32, ByVal lpProviderList As Int64) As Int32
        On Error GoTo errlabel
        DebugOutput(1, "lineGetProviderList: {0}", dwAPIVersion & "," & lpProviderList.ToString)
        Dim pl As New LINEPROVIDERLIST
        Dim nMemoryPos, nNeededMemory, lSize As Integer
        pl.mem = New Char(400) {}
        If lpProviderList <> 0 Then
            lSize = Marshal.ReadInt32(lpProviderList)
        End If
        pl.dwNumProviders = 1
        pl.dwProviderListSize = 12
        pl.dwProviderListOffset = &H18
        pl.dwPermanentProviderId1 = 1
        pl.dwPermanentFilenameSize1 = 13
        pl.dwPermanentFilenameOffset1 = &H24

        ' The offset and size from this call are not stored, because the header fields above
        ' already hold fixed values for the string.
        AddNextData(bWide, pl.mem, nMemoryPos, nNeededMemory, "UCFull.tsp", 999)
        ' The used size comes from constants rather than nMemoryPos: &H18 + &H32 gives 74 bytes
        ' when wide, and &H18 + &H26 gives 62 for ANSI.
        pl.dwUsedSize = &H18S + IIf(bWide, &H32I, &H26I)
        If (pl.dwUsedSize <= lSize) Then
            pl.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(pl))
            Marshal.StructureToPtr(pl, ToLineParams, False)
            CopyMemory(lpProviderList, ToLineParams, pl.dwUsedSize)
            Marshal.FreeHGlobal(ToLineParams)
            Return LINEERR.LINEERR_SUCCESS
        Else
            ' As in lineGetDevCaps, a short buffer gets a partial copy and a needed-size hint, and
            ' the call still returns success.
            pl.dwTotalSize = lSize
            Dim ToLineParams As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(pl))
            Marshal.StructureToPtr(pl, ToLineParams, False)
            CopyMemory(New IntPtr(lpProviderList), ToLineParams, Math.Min(pl.dwUsedSize, lSize))
            Marshal.FreeHGlobal(ToLineParams)
            DebugOutput(1, "Structure too small: lineGetProviderList - Given: {0}, Needed: {1}", lSize, pl.dwUsedSize)
            'Needed memory
            Marshal.WriteInt32(lpProviderList + 4, pl.dwUsedSize + 1000)
            Return LINEERR.LINEERR_SUCCESS
        End If
        Return LINEERR.LINEERR_SUCCESS

errlabel:
        HandleError("Tapi32.lineGetProviderList", Err)
        Resume Next
    End Function
    ''' <summary>
    ''' Asynchronous: returns a request ID at once and reports completion through SendDelayedReply
    ''' instead of waiting for the switch.
    ''' </summary>
    Public Function lineHold(ByVal dwRequestId As Int32, ByVal hCall As Int32) As Int32
        On Error GoTo errlabel
        DebugOutput(1, "lineHold: {0}", hCall)
        Dim oTapiObjectCall As TapiObject
        oTapiObjectCall = FetchObject(hCall)
        If oTapiObjectCall Is Nothing Then
            Return TapiError.LINEERR_INVALCALLHANDLE
        End If
        Dim oPacket As New UCClient.dbPacket
        ' -1 means the caller supplied no ID, so the next one from GetNextRequestId is used both
        ' for the reply and as the return value.
        If dwRequestId = -1 Then
            dwRequestId = CInt(GetNextRequestId())
        End If
        ' The packet names the connection by the call object's Id. It is sent before the delayed
        ' reply is queued for the call's line instance.
        oPacket.Value("Entity") = "CONNECTION"
        oPacket.Value("Command") = "Hold"
        oPacket.Value("Id") = oTapiObjectCall.Id
        m_Session.Send(oPacket)

        SendDelayedReply(dwRequestId, oTapiObjectCall.LineInstance, dwRequestId, 0, 0)
        Return dwRequestId

errlabel:
        HandleError("Tapi32.lineHold", Err)
        Resume Next
    End Function

#End Region ' Public Functions

End Class
