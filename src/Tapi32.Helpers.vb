Imports System.Security.Cryptography
Imports System.Threading

Imports Microsoft.Win32
Imports UCClient

Imports UCClient.Interfaces

Partial Public Class Tapi32


    Function TapiCallFeatures(sState As String) As Integer

        ' The error handler sits above the body and GoTo NoError skips it on entry. On any error
        ' HandleError logs it and Resume Next carries on with the statement after the one that
        ' failed, so these methods return whatever the variables hold at that point rather than
        ' throwing. The same layout is used by every method below.
        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.TapiCallFeatures", Err)
        Resume Next
NoError:


        ' Each call state name maps to a fixed feature bit mask, compared case-insensitively, so
        ' "held" and "HELD" both give &H8000000. A name not listed falls out of the Select without
        ' a Return, so the Integer default 0 is returned, the same as "COMPLETED".
        Select Case UCase(sState)
            Case "CREATING"
                Return &H2C0
            Case "BUSY"
                Return &H80
            Case "COMPLETED"
                Return 0
            Case "CONFERENCED"
                Return &HA80
            Case "CONNECTED"
                Return &H3000A88
            Case "DIALBACK"
                Return &H84
            Case "DIALING"
                Return &H280
            Case "DIALTONE"
                Return &H2C0
            Case "DISCONNECTED"
                Return &H80
            Case "HELD"
                Return &H8000000
            Case "HELDXFER"
                Return &H8000020
            Case "NETWORK"
                Return &H200
            Case "PARKED"
                Return &H400
            Case "RINGBACK"
                Return &H280
            Case "RINGING"
                Return &H20084
            Case "UNKNOWN"
                Return &H80
        End Select

    End Function

    Sub SendDelayedReply(dwRequestId As Integer, iInstance As Integer, iParam1 As Integer, iParam2 As Integer, iParam3 As Integer)

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.SendDelayedReply", Err)
        Resume Next
NoError:

        ' The five values are boxed into an object array in the order SendDelayedReply_Async
        ' unpacks them. Queuing on the thread pool means the caller gets its request id back
        ' before the reply is delivered.
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf SendDelayedReply_Async), New Object() {dwRequestId, iInstance, iParam1, iParam2, iParam3})

    End Sub

    Sub SendDelayedReply_Async(state As Object)

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.SendDelayedReply_Async", Err)
        Resume Next
NoError:

        Dim dwRequestId As Integer = state(0)
        Dim iInstance As Integer = state(1)
        Dim iParam1 As Integer = state(2)
        Dim iParam2 As Integer = state(3)
        Dim iParam3 As Integer = state(4)

        ' On the TSP path only the request id and iParam2 reach m_AsyncProc, and the other params
        ' are dropped. Otherwise message 12 is queued with the instance and all three params. The
        ' callers in this file pass the request id as iParam1 and 0 as iParam2.
        If m_Special = specialTSP Then

            If m_AsyncProc IsNot Nothing Then
                DebugOutput(2, "AsyncReply: " & CStr(dwRequestId) & "=" & CStr(iParam2))
                m_AsyncProc(dwRequestId, iParam2)
            End If

        Else
            QueueMessage(0, 12, iInstance, iParam1, iParam2, iParam3)

        End If

    End Sub


    Private Sub m_Entities_Added(sEntityId As String, _Entity As dbPacket) Handles m_Entities.Added
        Dim i As Integer

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.m_Entities_Added", Err)
        Resume Next
NoError:

        ' A list holding one entry with an empty Id is reused at slot 0 instead of grown. Example:
        ' a list with that single empty entry gives i = 0, while a list of 3 real devices gives i
        ' = 3 and grows to 4.
        i = m_DeviceList.Length

        If i = 1 AndAlso Len(m_DeviceList(0).Id) = 0 Then
            i = 0
        End If

        ReDim Preserve m_DeviceList(i)
        m_DeviceList(i).Index = i
        ' DeviceIndex is the position offset by &H40000000, so slot 2 gets &H40000002.
        ' GetDeviceFromDeviceIndex looks devices up by this value, and message 19 carries it.
        m_DeviceList(i).DeviceIndex = &H40000000 + i
        m_DeviceList(i).Id = _Entity.Id
        m_DeviceList(i).ShortName = _Entity.Value("ShortName")
        m_DeviceList(i).Name = _Entity.Value("Name")

        If m_Special = specialTSP Then
            SendTspSystemMessage(19, m_hProvider, CType(CULng(&H40000000 + i), UIntPtr), UIntPtr.Zero)
        Else
            QueueMessage(0, 19, 0, &H40000000 + i, 0, 0)
        End If

    End Sub

    Private Sub m_Entities_Removed(sEntityId As String) Handles m_Entities.Removed
        Dim obj As TapiObject
        Dim dwLine As Integer

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.m_Entities_Removed", Err)
        Resume Next
NoError:

        ' At most 5 objects belonging to the removed entity are handled, and the loop stops at the
        ' first lookup that returns Nothing. On the non-TSP path message 3 is queued before the
        ' object is marked "#Deleted".
        For i As Integer = 1 To 5

            obj = FetchObject(sEntityId)
            If obj Is Nothing Then Exit For

            dwLine = obj.LineInstance

            If m_Special = specialTSP Then
                obj.Id = "#Deleted"
            Else
                QueueMessage(obj.Handle, 3, dwLine, 0, 0, 0)
                obj.Id = "#Deleted"
            End If

        Next

        ' The matching device entry is not removed from the array, so later positions and their
        ' DeviceIndex values stay where they are. Only its names become "#Deleted" and message 25
        ' reports it, and the search stops at the first match.
        For i As Integer = 0 To UBound(m_DeviceList)

            If Len(m_DeviceList(i).Id) = 0 Then Continue For

            If m_DeviceList(i).Id = sEntityId Then

                m_DeviceList(i).ShortName = "#Deleted"
                m_DeviceList(i).Name = "#Deleted"

                If m_Special = specialTSP Then
                    SendTspSystemMessage(25, CType(CULng(m_DeviceList(i).DeviceIndex), UIntPtr), UIntPtr.Zero, UIntPtr.Zero)
                Else
                    QueueMessage(0, 25, 0, m_DeviceList(i).DeviceIndex, 0, 0)
                End If

                Exit For
            End If

        Next

    End Sub

    Friend Function DigitsOnly(ByVal txt As String, Optional AllowSpace As Boolean = False) As String
        Dim sout As String = ""

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.DigitsOnly", Err)
        Resume Next
NoError:

        ' The text is consumed one character at a time, and a carriage return (code 13) ends the
        ' scan, so anything after it is ignored. Digits, "*" and "#" are always kept.
        While Len(txt) > 0
            If AscW(Left(txt, 1)) = 13 Then Exit While

            If InStr("0123456789*#", Left(txt, 1)) Then
                sout = sout & Left(txt, 1)
            End If

            ' With AllowSpace, ".", "(", ")" and "+" are kept only when the next non-space
            ' character is a digit. Appending "x" makes an empty remainder fail the digit test.
            ' Example: "+44 (0) 12" followed by CR and "9" gives "+44 (0) 12".
            If AllowSpace And InStr(".()+", Left(txt, 1)) And InStr("0123456789", Left(Trim(Mid(txt, 2, 10)) & "x", 1)) > 0 Then
                sout = sout & Left(txt, 1)
            End If

            ' A space is added only when the output does not already end in one. The " " prefix
            ' also blocks a leading space while the output is still empty, so runs of spaces
            ' collapse to one.
            If AllowSpace And Left(txt, 1) = " " And Right(" " & sout, 1) <> " " Then
                sout = sout & " "
            End If
            txt = Mid(txt, 2)
        End While

        Return sout
    End Function

    Function GetHeldId(sDeviceId As String) As String

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.GetHeldId", Err)
        Resume Next
NoError:

        ' The scan holds m_ObjectsSync so the object table cannot change during it. It returns the
        ' Id of the first HELDXFER object on the device, or "" when there is none.
        SyncLock m_ObjectsSync

            For i As Integer = 0 To UBound(TapiObjects) - 1
                If TapiObjects(i) Is Nothing Then Continue For

                If TapiObjects(i).oObject.Value("DeviceId") = sDeviceId Then

                    If UCase(TapiObjects(i).oObject.Value("State")) = "HELDXFER" Then
                        Return TapiObjects(i).Id
                    End If
                End If


            Next

            Return ""

        End SyncLock

    End Function

    Function GetNumCalls(sDeviceId As String, bHeld As Boolean) As Int32
        Dim n As Int32 = 0
        Dim sState As String

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.GetNumCalls", Err)
        Resume Next
NoError:

        SyncLock m_ObjectsSync

            For i As Integer = 0 To UBound(TapiObjects) - 1
                If TapiObjects(i) Is Nothing Then Continue For

                ' With bHeld True, objects in HELD or HELDXFER are counted. Otherwise every other
                ' non-empty state counts. Example: states CONNECTED, HELD and "" give 1 either
                ' way.
                If TapiObjects(i).oObject.Value("DeviceId") = sDeviceId Then

                    sState = UCase(TapiObjects(i).oObject.Value("State"))

                    If sState = "HELDXFER" Or sState = "HELD" Then
                        If bHeld Then
                            n = n + 1
                        End If
                    Else
                        If Len(sState) > 0 AndAlso Not bHeld Then
                            n = n + 1
                        End If
                    End If
                End If
            Next

        End SyncLock

        Return n

    End Function

    Function GetCallId(sCallId As String) As Integer

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.GetCallId", Err)
        Resume Next
NoError:

        DebugOutput(1, "##GetCallId1")

        SyncLock m_CallIdsSync

            Dim iMax As Integer = UBound(gCallIds)
            Dim i As Integer

            ' A string id that was seen before keeps its numeric id, so repeated calls for the
            ' same call return the same number.
            For i = 0 To iMax
                If gCallIds(i).Id = sCallId Then
                    Return gCallIds(i).dwCallId
                End If
            Next

            DebugOutput(1, "##GetCallId2")

            iMax = UBound(gCallIds)
            ' A new id reuses the first slot whose time lies more than 2 hour boundaries back.
            ' When no slot qualifies the loop ends with i one past the last index, and the array
            ' grows by one to make room.
            For i = 0 To iMax
                If DateDiff(DateInterval.Hour, gCallIds(i).Time, Now) > 2 Then Exit For
            Next

            If i > UBound(gCallIds) Then
                DebugOutput(1, "##GetCallId3")
                ReDim Preserve gCallIds(i)
            End If

            gNextCallId += 1

            DebugOutput(1, "##GetCallId4")

            ' Ids run upward and wrap from &H70000000 back to 2^28 + 1 (&H10000001). The counter
            ' is stored in the registry as a DWord after each new assignment.
            If gNextCallId >= &H70000000 Then
                gNextCallId = (2 ^ 28) + 1
            End If

            gCallIds(i).Id = sCallId
            gCallIds(i).Time = Now
            gCallIds(i).dwCallId = gNextCallId

            DebugOutput(1, "##GetCallId5")

            m_WriteKey.SetValue("NextCallId", gNextCallId, RegistryValueKind.DWord)

            DebugOutput(1, "##GetCallId6")

            Return gNextCallId

        End SyncLock

    End Function

    Function GetNextRequestId() As Int64

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.GetNextRequestId", Err)
        Resume Next
NoError:

        ' Request ids cycle through 1 to 4094. Reaching 4095 resets to 1, so a request id is never
        ' 0.
        m_NextRequestId += 1
        If m_NextRequestId >= 4095 Then m_NextRequestId = 1

        Return m_NextRequestId

    End Function


    Private Function Deleted_GetDeviceFromIndex(dwDeviceId As Int32) As dbPacket

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.GetDeviceFromIndex", Err)
        Resume Next
NoError:

        ' Here the argument is an array position, not the &H40000000-based DeviceIndex. A position
        ' outside the list, or a slot with an empty Id, gives Nothing.
        If dwDeviceId < 0 Or dwDeviceId > UBound(m_DeviceList) Then Return Nothing

        Dim id As String

        id = m_DeviceList(dwDeviceId).Id
        If Len(id) = 0 Then Return Nothing

        Return m_Entities(id)

    End Function

    Private Function GetDeviceFromDeviceIndex(dwDeviceId As Int32) As dbPacket

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.GetDeviceFromDeviceIndex", Err)
        Resume Next
NoError:

        ' This matches on DeviceIndex, for example &H40000001 for slot 1, and returns the entity
        ' for the first match. A matched slot with an empty Id gives Nothing.
        For i As Integer = 0 To UBound(m_DeviceList)
            If m_DeviceList(i).DeviceIndex = dwDeviceId Then
                Dim id As String
                id = m_DeviceList(i).Id
                If Len(id) = 0 Then Return Nothing
                Return m_Entities(id)
            End If
        Next

        Return Nothing

    End Function


    Function deviceAdd(sShortName As String, sClassType As String, sName As String) As Integer
        ' The equipment id is kept across calls, so the EQUIPMENT query runs only until one with
        ' ClassType "EP" has been found.
        Static sEquipmentId As String = ""
        Dim _Result As dbResult
        Dim dwDeviceId As Integer
        Dim _Entity As dbValues

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.deviceAdd", Err)
        Resume Next
NoError:

        dwDeviceId = m_DeviceList.Length
        ' The one empty entry left when no device was loaded is where m_Entities_Added puts the first.
        If dwDeviceId = 1 AndAlso Len(m_DeviceList(0).Id) = 0 Then dwDeviceId = 0

        ' The return codes are -1 for an empty short name, -2 for no equipment, -4 for an existing
        ' device with that short name, -3 for a failed create, and -5 when the create worked but
        ' the slot does not hold the new short name.
        If Len(sShortName) = 0 Then Return -1

        If Len(sEquipmentId) = 0 Then

            _Result = m_Session.dbGet("EQUIPMENT", New dbFilter("ClassType", "EP"))

            If _Result.Success Then
                sEquipmentId = _Result.FirstEntity.Id
            End If
            If Len(sEquipmentId) = 0 Then Return -2

        End If

        _Entity = New dbValues
        If Len(sClassType) = 0 Then sClassType = "DE"
        _Entity.Value("ShortName") = sShortName
        _Entity.Value("Name") = sName
        _Entity.Value("ClassType") = sClassType
        _Entity.Value("EquipmentId") = sEquipmentId

        _Result = m_Session.dbGet("DEVICE", New dbFilter("ShortName", sShortName))

        If _Result.Success AndAlso Len(_Result.FirstEntity.Id) > 0 Then
            Return -4
        End If

        _Result = m_Session.dbCreate("DEVICE", _Entity)

        If _Result.Success Then
            ' The slot computed before the create must already hold the new device, which means
            ' m_Entities_Added has filled it. Only then is that slot's position returned.
            If m_DeviceList(dwDeviceId).ShortName = sShortName Then
                Return dwDeviceId
            End If
            Return -5
        End If

        Return -3

    End Function

    Function deviceUpdate(sShortName As String, sName As String) As Integer
        Dim _Entity As dbValues
        Dim _Result As dbResult

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.deviceUpdate", Err)
        Resume Next
NoError:

        If Len(sShortName) = 0 Then Return -1

        _Entity = New dbValues
        _Entity.Value("Name") = sName

        ' Only Name is changed, for every DEVICE row matching the short name. The result is the
        ' affected row count (0 when the server gives none), -1 for an empty name, or -3 on
        ' failure.
        _Result = m_Session.dbSet("DEVICE", New dbFilter("ShortName", sShortName), _Entity)

        If _Result.Success Then
            Return _Result.Value("RowsAffected", 0)
        End If

        Return -3

    End Function

    Function deviceRemove(sShortName As String) As Integer
        Dim _Result As dbResult

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.deviceRemove", Err)
        Resume Next
NoError:

        If Len(sShortName) = 0 Then Return -1

        ' This uses the same return scheme as deviceUpdate: the row count on success, -1 for an
        ' empty short name, -3 when the delete fails.
        _Result = m_Session.dbDelete("DEVICE", New dbFilter("ShortName", sShortName))

        If _Result.Success Then
            Return _Result.Value("RowsAffected", 0)
        End If

        Return -3

    End Function

    Public Shared Function EncodeTextAes(sText As String, sPassword As String) As String
        Dim objAes128 As New System.Security.Cryptography.RijndaelManaged
        Dim objMD5 As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim sEncrypted As String = ""
        Dim keysize As Integer = 32
        Dim KeyArray(keysize - 1) As Byte
        Dim objEnc As ICryptoTransform

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("frmConfig.EncodeTextAes", Err)
        Resume Next
NoError:

        'generate an md5 hash of the password to 
        'use as the key
        objMD5 = New System.Security.Cryptography.MD5CryptoServiceProvider
        ' The 16-byte MD5 hash is copied twice into a 32-byte array, which gives a 256-bit key.
        ' DecodeTextAes builds the key the same way, so both must change together or existing
        ' values will not decode.
        Dim keyhash(15) As Byte

        keyhash = objMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(sPassword))

        Array.Copy(keyhash, 0, KeyArray, 0, 16)
        Array.Copy(keyhash, 0, KeyArray, 15, 16)

        objAes128.Key = KeyArray
        objAes128.Mode = CipherMode.ECB

        objEnc = objAes128.CreateEncryptor
        Dim objByteText() As Byte = System.Text.Encoding.ASCII.GetBytes(sText)
        sEncrypted = Convert.ToBase64String(objEnc.TransformFinalBlock(objByteText, 0, objByteText.Length))

        ' The "::" prefix marks encoded text, and DecodeTextAes drops the first two characters
        ' before decoding the Base64. Text and password are read as ASCII, so only ASCII text
        ' round-trips exactly.
        Return "::" & sEncrypted

    End Function

    Public Shared Function DecodeTextAes(sText As String, sPassword As String) As String
        Dim objAes128 As New System.Security.Cryptography.RijndaelManaged
        Dim objMD5 As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim sDecrypted As String = ""

        Dim objDnc As ICryptoTransform
        Dim keysize As Integer = 32
        Dim KeyArray(keysize - 1) As Byte

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("frmConfig.DecodeTextAes", Err)
        Resume Next
NoError:

        ' Anything shorter than 3 characters cannot hold the prefix plus data, so "" is returned.
        If Len(sText) < 3 Then Return ""

        sText = Mid(sText, 3)

        'generate an md5 hash of the password to 
        'use as the key
        objMD5 = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim keyhash(15) As Byte

        keyhash = objMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(sPassword))

        Array.Copy(keyhash, 0, KeyArray, 0, 16)
        Array.Copy(keyhash, 0, KeyArray, 15, 16)

        objAes128.Key = KeyArray
        objAes128.Mode = CipherMode.ECB
        objDnc = objAes128.CreateDecryptor

        Dim objByteText() As Byte = Convert.FromBase64String(sText)
        sDecrypted = System.Text.Encoding.ASCII.GetString(objDnc.TransformFinalBlock(objByteText, 0, objByteText.Length))

        Return sDecrypted

    End Function


    Function lineAccept(dwRequestId As Integer, hCall As Integer) As Integer

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.lineAccept", Err)
        Resume Next
NoError:

        DebugOutput(1, "lineAccept: {0}", hCall)

        ' Accepting sends nothing to the server. It only checks the handle and reports the request
        ' as complete through the delayed reply.
        Dim obj As TapiObject = FetchObject(hCall)
        If obj Is Nothing Then Return LINEERR_INVALCALLHANDLE

        If dwRequestId = -1 Then dwRequestId = GetNextRequestId()

        SendDelayedReply(dwRequestId, obj.LineInstance, dwRequestId, 0, 0)

        Return dwRequestId

    End Function

    Function lineAddToConference(dwRequestId As Integer, hConfCall As Integer, hConsultCall As Integer) As Integer

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.lineAddToConference", Err)
        Resume Next
NoError:

        DebugOutput(1, "lineAddToConference: {0}", hConfCall & "," & hConsultCall)

        ' Conferencing is always refused, so dwRequestId is never used and no reply is queued.
        Return ReturnCode.OperationUnavailable

    End Function

    Function lineAnswer(dwRequestId As Integer, hCall As Integer, lpsUserUserInfo As ULong, dwSize As Integer) As Integer
        Dim _Entity As dbPacket

        On Error GoTo Failed
        GoTo NoError
Failed:
        HandleError("Tapi32.lineAnswer", Err)
        Resume Next
NoError:

        DebugOutput(1, "lineAnswer: {0}", hCall)

        Dim obj As TapiObject = FetchObject(hCall)
        If obj Is Nothing Then Return LINEERR_INVALCALLHANDLE

        _Entity = New dbPacket

        If dwRequestId = -1 Then dwRequestId = GetNextRequestId()

        _Entity.Value("Entity") = "CONNECTION"
        _Entity.Value("Command") = "Answer"
        _Entity.Value("Id") = obj.Id

        ' The Answer command is sent and the request is reported as complete straight away,
        ' without waiting for the server to confirm that the connection changed state.
        m_Session.Send(_Entity)
        SendDelayedReply(dwRequestId, obj.LineInstance, dwRequestId, 0, 0)

        Return dwRequestId

    End Function

End Class
