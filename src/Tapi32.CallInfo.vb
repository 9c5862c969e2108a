' Handles three TAPI line queries by filling caller-supplied memory with LINECALLINFO,
' LINECALLSTATUS or LINECOUNTRYLIST structures. lineGetCallInfo and lineGetCallStatus look up the
' call by handle with FetchObject and read fields from its dbPacket. Each function reads the
' caller's dwTotalSize from the first DWORD, builds the structure in managed memory, marshals it
' to a temporary unmanaged block and copies dwUsedSize bytes into the caller's buffer. When the
' buffer is too small, only the DWORD at offset 4 is written, and it reports the required size
' plus 1000.
Imports System.Runtime.InteropServices
Imports UCClient

Partial Public Class Tapi32

	' *********************************************************************
	' Line Functions
	' *********************************************************************


	Function lineGetCallInfo(ByVal bWide As Boolean, ByVal hCall As Integer, ByVal lpCallInfo As Long) As Integer

		' Any runtime error is logged by the handler, and Resume Next then continues with the
		' following statement, so a failed step does not stop the function.
		On Error GoTo handler

		Dim i As Integer
		Dim lpStructSize As Integer

		Call DebugOutput(DebugLevel.Elements, "lineGetCallInfo: {0}", hCall & "," & lpCallInfo.ToString & IIf(bWide, ",Wide", ",Ansi"))

		Dim myCall As TapiObject
		Dim myPacket, myDevice As dbPacket
		Dim CalledName, CalledTel, CallerName, CallerTel As String
		' An unknown handle returns LineBadLineHandle, and a handle with no packet returns
		' OperationUnavailable, before anything is written.
		myCall = FetchObject(hCall)
		If myCall Is Nothing Then Return ReturnCode.LineBadLineHandle
		myPacket = myCall.oObject
		If myPacket Is Nothing Then
			Return ReturnCode.OperationUnavailable
		End If
		DebugOutput(DebugLevel.Elements, "##lineGetCallInfo0=" & myPacket.DebugOutput(""))
		CallerTel = myPacket.Value("Call\CallerContact\Tel", Nothing)
		CallerName = myPacket.Value("Call\CallerContact\DisplayName", Nothing)
		CalledTel = myPacket.Value("Call\CalledContact\Tel", Nothing)
		CalledName = myPacket.Value("Call\CalledContact\DisplayName", Nothing)
		' For ADP and Rander both display names are blanked. For every other mode the literal
		' called number is used when present, with the plain Tel as the fallback.
		If m_Special = specialADP Or m_Special = specialRander Then
			CallerName = ""
			CalledName = ""
		Else
			CalledTel = myPacket.Value("Call\CalledContact\LiteralTel", CalledTel)
		End If
		Dim targetTel As String = myPacket.Value("Contact\Tel", Nothing)
		Dim targetDisplayName As String = myPacket.Value("Contact\DisplayName", Nothing)
		Dim sInternationalAccess, sStdAccess, sCountryCode As String
		' For Divalto, each number is rewritten to international form using the location of the
		' call's device. The international prefix is tested before the national one because it may
		' begin with it. Example: with access "00", std "0" and code "33", "0044123" becomes
		' "+44123" and "0123" becomes "+33123". A missing setting defaults to "x", which no
		' dialled number matches.
		If m_Special = specialDivalto Then
			myDevice = m_Entities.Item(myPacket.Value("DeviceId", Nothing))
			Dim ident As Integer = myDevice.Value("Equipment\LocationAreaId", 0)
			Dim myLocation As dbPacket = gLocations.SubPacket("Loc" & ident, False)
			If myLocation IsNot Nothing Then
				sInternationalAccess = myLocation.Value("Country\InternationalAccess", "x")
				sStdAccess = myLocation.Value("Country\StdAccess", "x")
				sCountryCode = myLocation.Value("Country\Code", "x")
				If Left(CallerTel, Len(sInternationalAccess)) = sInternationalAccess Then
					CallerTel = "+" & Mid(CallerTel, Len(sInternationalAccess) + 1)
				ElseIf Left(CallerTel, Len(sStdAccess)) = sStdAccess Then
					CallerTel = "+" & sCountryCode & Mid(CallerTel, Len(sStdAccess) + 1)
				End If
				If Left(CalledTel, Len(sInternationalAccess)) = sInternationalAccess Then
					CalledTel = "+" & Mid(CalledTel, Len(sInternationalAccess) + 1)
				ElseIf Left(CalledTel, Len(sStdAccess)) = sStdAccess Then
					CalledTel = "+" & sCountryCode & Mid(CalledTel, Len(sStdAccess) + 1)
				End If
				If Left(targetTel, Len(sInternationalAccess)) = sInternationalAccess Then
					targetTel = "+" & Mid(targetTel, Len(sInternationalAccess) + 1)
				ElseIf Left(targetTel, Len(sStdAccess)) = sStdAccess Then
					targetTel = "+" & sCountryCode & Mid(targetTel, Len(sStdAccess) + 1)
				End If
			End If
		End If

		Dim ConnectedTel As String = ""
		Dim ConnectedName As String = ""
		Dim lOffset As Integer = 0
		' A zero pointer leaves the given size at 0, so the size check later always fails.
		If lpCallInfo <> 0 Then
			lpStructSize = Marshal.ReadInt32(lpCallInfo)
		End If


		Dim myCallInfo As LINECALLINFO
		' All variable-length strings are packed into this buffer. Each offset adds 344, the size
		' the code gives the fixed part of the structure that comes before the buffer.
		ReDim myCallInfo.mem(600)

		DebugOutput(1, "##lineGetCallInfo1=" & CallerTel)
		DebugOutput(1, "##lineGetCallInfo2=" & CalledTel)

        ' For ADP, the recording session id is appended to the caller number after a "#", but only
        ' when one exists.
        If m_Special = specialADP Then
            Dim sessionId As String = myPacket.Value("Call\HostRecordingId", Nothing)
            If Len(sessionId) > 0 Then
                CallerTel &= "#" & sessionId
            End If
        End If

		myCallInfo.dwCalledIDFlags = LINECALLPARTYID.ADDRESS Or LINECALLPARTYID.NAME
		' AddNextData returns the buffer position of the string it appends and sets i to that
		' string's size. lOffset moves forward after each call, so the order of these calls sets
		' the layout.
		myCallInfo.dwCalledIDOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, CalledTel, 999) + 344
		myCallInfo.dwCalledIDSize = i
		myCallInfo.dwCalledIDNameOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, CalledName, 999) + 344
		myCallInfo.dwCalledIDNameSize = i

		myCallInfo.dwCallerIDFlags = LINECALLPARTYID.ADDRESS Or LINECALLPARTYID.NAME
		myCallInfo.dwCallerIDOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, CallerTel, 999) + 344
		myCallInfo.dwCallerIDSize = i
		myCallInfo.dwCallerIDNameOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, CallerName, 999) + 344
		myCallInfo.dwCallerIDNameSize = i

		Dim RedirectingTel As String = myPacket.Value("RedirectingTel", Nothing)
		Dim RedirectingDisplayName As String = myPacket.Value("RedirectingName", Nothing)
		' Each flag is set only when its part is present. For example, a redirecting number
		' without a name gives ADDRESS only.
		myCallInfo.dwRedirectingIDFlags = IIf(Len(RedirectingTel) > 0, LINECALLPARTYID.ADDRESS, 0) + IIf(Len(RedirectingDisplayName) > 0, LINECALLPARTYID.NAME, 0)
		myCallInfo.dwRedirectingIDOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, RedirectingTel, 999) + 344
		myCallInfo.dwRedirectingIDSize = i
		myCallInfo.dwRedirectingIDNameOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, RedirectingDisplayName, 999) + 344
		myCallInfo.dwRedirectingIDNameSize = i


		' A top-level Reason overrides Call\Reason. The comparison ignores case, and any unknown
		' or missing reason is reported as DIRECT.
		Select Case UCase(myPacket.Value("Reason", myPacket.Value("Call\Reason", Nothing)))
			Case "TRANSFER"
				myCallInfo.dwReason = LINECALLREASON.TRANSFER    '=256
				DebugOutput(DebugLevel.Elements, "Transferred: {0}", hCall)
			Case "PARK", "PARKED"    '*** "parked" was added.
				myCallInfo.dwReason = LINECALLREASON.PARKED
			Case "UNPARK"
				myCallInfo.dwReason = LINECALLREASON.UNPARK
			Case "PICKUP"
				myCallInfo.dwReason = LINECALLREASON.PICKUP    'transfer accepted
			Case "REDIRECT"
				myCallInfo.dwReason = LINECALLREASON.REDIRECT    'transfer activated
			Case Else
				myCallInfo.dwReason = LINECALLREASON.DIRECT
		End Select

        ' The connected party is taken from the far end of the call. For an outbound call it is
        ' the called party, and for an inbound call it is the caller.
        Select Case UCase(myPacket.Value("Direction", Nothing))
			Case "O" 'outbound call
				myCallInfo.dwOrigin = LINECALLORIGIN.OUTBOUND    '=1
				ConnectedTel = CalledTel
				ConnectedName = CalledName
			Case "I" 'incoming call 
				myCallInfo.dwOrigin = LINECALLORIGIN.INBOUND     '=128
				' Call\External decides the origin of an inbound call: 0 or missing gives
				' INTERNAL, and any other number gives EXTERNAL.
				If Val(myPacket.Value("Call\External", "0")) = 0 Then
					myCallInfo.dwOrigin = LINECALLORIGIN.INTERNAL    '=2
				Else
					myCallInfo.dwOrigin = LINECALLORIGIN.EXTERNAL    '=4
				End If
				ConnectedTel = CallerTel
				ConnectedName = CallerName
			Case "N" 'internal call (shouldnt be used ?!)
				myCallInfo.dwOrigin = LINECALLORIGIN.INTERNAL    '=2
				If CallerTel = targetTel Then 'circular call
					ConnectedTel = CalledTel
					ConnectedName = CalledName
				Else
					ConnectedTel = CallerTel
					ConnectedName = CallerName
				End If
			Case Else
				' With no direction given, a called number equal to the monitored contact's number
				' means the contact is being called. The call is then reported as EXTERNAL with
				' the caller as the connected party, and otherwise as OUTBOUND.
				If Len(targetTel) > 0 AndAlso CalledTel = targetTel Then    'circular call
					myCallInfo.dwOrigin = LINECALLORIGIN.EXTERNAL
					ConnectedTel = CallerTel
					ConnectedName = CallerName
				Else
					myCallInfo.dwOrigin = LINECALLORIGIN.OUTBOUND
					ConnectedTel = CalledTel
					ConnectedName = CalledName
				End If
		End Select
		' Connected-ID fields are filled only for the states listed below, and never in AM mode.
		' In all other cases they stay zero.
		If m_Special <> specialAM Then
			Select Case myPacket.Value("State", Nothing)
				Case "CONNECTED", "CONFERENCED", "HELD", "HELDXFER", "BUSY", "DISCONNECTED", "PARKED"
					'connected diplay name
					myCallInfo.dwConnectedIDFlags = LINECALLPARTYID.ADDRESS Or LINECALLPARTYID.NAME
					myCallInfo.dwConnectedIDOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, ConnectedTel, 999) + 344
					myCallInfo.dwConnectedIDSize = i
					myCallInfo.dwConnectedIDNameOffset = AddNextData(bWide, myCallInfo.mem, lOffset, i, ConnectedName, 999) + 344
					myCallInfo.dwConnectedIDNameSize = i
				Case Else
			End Select
		End If

		' Only the digits of the trunk string are kept. An empty or missing trunk gives 0.
		myCallInfo.dwTrunk = Val(DigitsOnly(myPacket.Value("Call\Trunk", Nothing), False))
		myCallInfo.dwCallID = GetCallId(myPacket.Value("CallId", Nothing))
		DebugOutput(1, "##GetCallId=" & myCallInfo.dwCallID)
		' A call id of 0 ends the function with InvalidCallHandle before the caller's buffer is
		' touched.
		If myCallInfo.dwCallID = 0 Then
			HandleError("Tapi32", "Null CallId")
			Return ReturnCode.InvalidCallHandle
		End If

		myCallInfo.dwMediaMode = LINEMEDIAMODE.interactivevoice
		myCallInfo.HLine = myCall.LineHandle
		myCallInfo.dwLineDeviceID = myCall.LineIndex
		myCallInfo.dwBearerMode = LINEBEARERMODE.VOICE

		' The needed size equals the used size: the fixed part plus every packed string.
		myCallInfo.dwUsedSize = lOffset + 344
		myCallInfo.dwNeededSize = myCallInfo.dwUsedSize

		' In Blank or TSP mode, a caller that passes exactly 324 bytes gets only the first 324
		' bytes of the structure copied, so the size check passes.
		If (m_Special = specialBlank Or m_Special = specialTSP) AndAlso lpStructSize = 324 Then
			myCallInfo.dwUsedSize = lpStructSize
		End If

		If myCallInfo.dwUsedSize <= lpStructSize Then
			myCallInfo.dwTotalSize = lpStructSize
			Dim StructInfoPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(myCallInfo))
			Marshal.StructureToPtr(myCallInfo, StructInfoPtr, False)
			' Only dwUsedSize bytes are copied, so the caller's memory past that point is left
			' untouched.
			CopyMemory(lpCallInfo, StructInfoPtr, myCallInfo.dwUsedSize)
			Marshal.FreeHGlobal(StructInfoPtr)
			lineGetCallInfo = ReturnCode.Success
		Else
			DebugOutput(1, "Structure too small: lineGetCallInfo - Given: {0}, Needed: {1}", lpStructSize, myCallInfo.dwUsedSize)
			' In TSP mode a buffer that is too small still returns Success after the needed size
			' is written.
			Marshal.WriteInt32(lpCallInfo + 4, myCallInfo.dwUsedSize + 1000) ' TSP neeed more space... why?
			If m_Special = specialTSP Then
				Return ReturnCode.Success
			Else
				lineGetCallInfo = ReturnCode.StructureTooSmall
			End If
		End If

		Exit Function
' Because of Resume Next, the function can fall through with its default return value after an
' error.
handler:
		HandleError("Tapi32.lineGetCallInfo", Err)
		Resume Next

	End Function

	''' <summary>
	''' Returns the call state and its features, both derived from the packet's State string. There
	''' is no variable-length data, so 36 bytes are always enough.
	''' </summary>
	Function lineGetCallStatus(ByVal hCall As Integer, ByVal lpCallStatus As Long) As Integer

		On Error GoTo handler

		Dim lCbSize As Integer

		Call DebugOutput(DebugLevel.Elements, "lineGetCallStatus: {0}", hCall & "," & lpCallStatus.ToString)
		Call DebugOutput(DebugLevel.Elements, "lineGetCallStatusFetchB: {0}", hCall & "," & lpCallStatus.ToString)
		Dim myCall As TapiObject = FetchObject(hCall)
		Call DebugOutput(DebugLevel.Elements, "lineGetCallStatusFetchE: {0}", hCall & "," & lpCallStatus.ToString)
		If myCall Is Nothing Then Return ReturnCode.LineBadLineHandle
		If myCall.oObject Is Nothing Then Return ReturnCode.OperationUnavailable

		If lpCallStatus <> 0 Then
			lCbSize = Marshal.ReadInt32(lpCallStatus)
		End If

		Dim myCallStatus As LINECALLSTATUS
		' The privilege is always owner and monitor together, whatever the state of the call.
		myCallStatus.dwCallPrivilege = LINECALLPRIVILEGE.OWNER Or LINECALLPRIVILEGE.MONITOR
		myCallStatus.dwCallState = TapiCallState(CStr(myCall.oObject.Value("State", Nothing)))
		myCallStatus.dwCallFeatures = TapiCallFeatures(CStr(myCall.oObject.Value("State", Nothing))) 'lineAddressFeature: haven't found another way...
		myCallStatus.dwCallStateMode = LINECALLSTATEMODE.SPECIFIC 'voxy doesn't work with idle state
		myCallStatus.dwUsedSize = 36
		myCallStatus.dwNeededSize = myCallStatus.dwUsedSize
		' A zero or missing pointer leaves lCbSize at 0, so this branch is only taken when the
		' caller's buffer declares at least 36 bytes.
		If myCallStatus.dwUsedSize <= lCbSize Then
			myCallStatus.dwTotalSize = lCbSize
			Dim StructStatusPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(myCallStatus))
			Marshal.StructureToPtr(myCallStatus, StructStatusPtr, False)
			CopyMemory(lpCallStatus, StructStatusPtr, myCallStatus.dwUsedSize)
			Marshal.FreeHGlobal(StructStatusPtr)
			DebugOutput(DebugLevel.Inputs, "CallStatus: {0}", myCallStatus.dwCallState & "," & myCallStatus.dwCallStateMode & "," & myCallStatus.dwCallFeatures)
			lineGetCallStatus = ReturnCode.Success
		Else
			DebugOutput(DebugLevel.Elements, "Structure too small: lineGetCallStatus - Given: {0}, Needed: {1}", lCbSize, myCallStatus.dwUsedSize)
			Marshal.WriteInt32(lpCallStatus + 4, myCallStatus.dwUsedSize + 1000) ' TSP neeed more space... why?
			lineGetCallStatus = ReturnCode.StructureTooSmall
		End If

		Exit Function
handler:
		HandleError("Tapi32.lineGetCallStatus", Err)
		Resume Next

	End Function

	''' <summary>
	''' Returns a fixed one-entry country list: country ID 1, code 1, with no name or dialing rules.
	''' The arguments only appear in the debug log.
	''' </summary>
	Function lineGetCountry(ByVal bWide As Boolean, ByVal dwCountryID As Integer, ByVal dwAPIVersion As Integer, ByVal lpLineCountryList As Long) As Integer
		On Error GoTo handler


		Dim lpStructSize As Integer

		Dim List As LINECOUNTRYLIST
		If lpLineCountryList <> 0 Then
			lpStructSize = Marshal.ReadInt32(lpLineCountryList)
		End If

		List.dwNumCountries = 1
		' The single 44-byte entry starts at offset 24, right after the list header, so the used
		' size is 24 + 44 = 68.
		List.dwCountryListOffset = 24
		List.dwCountryListSize = 44
		List.dwCountryID = 1
		List.dwCountryCode = 1
		List.dwNextCountryID = 101
		List.dwCountryNameOffset = 0
		List.dwCountryNameSize = 0
		List.dwSameAreaRuleOffset = 0
		List.dwSameAreaRuleSize = 0
		List.dwLongDistanceRuleOffset = 0
		List.dwLongDistanceRuleSize = 0
		List.dwInternationalRuleOffset = 0
		List.dwInternationalRuleSize = 0
		List.dwUsedSize = 68

		Call DebugOutput(1, "lineGetCountry: {0}", dwCountryID & "," & dwAPIVersion & "," & lpLineCountryList.ToString & IIf(bWide, ",Wide", ",Ansi"))
		If List.dwUsedSize <= lpStructSize Then
			List.dwTotalSize = lpStructSize
			Dim StructInfoPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(List))
			Marshal.StructureToPtr(List, StructInfoPtr, False)
			CopyMemory(lpLineCountryList, StructInfoPtr, List.dwUsedSize)
			Marshal.FreeHGlobal(StructInfoPtr)
			Return ReturnCode.Success
		Else
			' A buffer under 68 bytes gets only the needed size, written at offset 4.
			DebugOutput(1, "Structure too small: lineGetCountry - Given: {0}, Needed: {1}", lpStructSize, List.dwUsedSize)
			Marshal.WriteInt32(lpLineCountryList + 4, List.dwUsedSize + 1000) ' TSP neeed more space... why?
			Return ReturnCode.StructureTooSmall
		End If

		Exit Function
handler:
		HandleError("Tapi32.lineGetCountry", Err)
		Resume Next

	End Function

End Class
