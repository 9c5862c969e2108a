' Packs strings into a character buffer and delivers telephony messages to registered callbacks.
' The SendTsp methods call an event delegate directly with a line handle, a call handle, or zeros
' for system messages. QueueMessage queues a message and signals an event when m_UseEvent is set.
' It also either sends a WM_COPYDATA to a window or calls gEventProc directly. QueueMessageDelay
' defers QueueMessage to a thread-pool thread. The session's disconnect handler walks TapiObjects
' and chooses, by the m_Special mode, which reset messages each line and connection receives. Each
' method routes errors to HandleError and then resumes at the next statement, so a failing step is
' skipped rather than ending the method.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports UCClient

Partial Public Class Tapi32

    Private Const specialADP As String = "ADP"
    Private Const specialTSP As String = "TSP"
    Private Const specialOak As String = "OAK"


    ''' <summary>
    ''' Copies sText into mem at iOffset, one char per slot, adding a zero after each char when
    ''' bWide and then a zero terminator (two when wide). On return iOffset has advanced and iSize
    ''' counts the slots written. For example, with bWide False, iOffset 0, iStructBase 10, iMax 100
    ''' and "AB", mem(0..2) becomes A, B, 0, iOffset and iSize become 3, and the result is 10.
    ''' </summary>
    Public Function AddNextData(ByVal bWide As Boolean, ByRef mem() As Char, ByRef iOffset As Integer, ByRef iSize As Integer, ByVal sText As String, ByVal iMax As Integer, ByVal iStructBase As Integer) As Integer
        Dim i As Integer
        Dim lret As Integer

        On Error GoTo ErrHandler

        ' Converts iMax into a limit on buffer indexes and keeps two slots spare for the
        ' terminator written after the loop.
        iMax = iMax - iStructBase - 2
        ' The return value is where the string starts relative to the structure base, captured
        ' before iOffset moves.
        lret = iOffset + iStructBase

        iSize = 0
        ' With no room left, nothing is written and 0 is returned with iSize 0.
        If iOffset >= iMax Then Return 0

        ' Text that reaches the limit is cut short, but the terminator below is still written.
        For i = 1 To Len(sText)
            If iOffset >= iMax Then
                Exit For
            End If
            mem(iOffset) = Mid(sText, i, 1)
            iOffset += 1
            iSize += 1
            If bWide Then
                mem(iOffset) = Chr(0)
                iOffset += 1
                iSize += 1
            End If
        Next i

        mem(iOffset) = Chr(0)
        iOffset += 1
        iSize += 1

        If bWide Then
            mem(iOffset) = Chr(0)
            iOffset += 1
            iSize += 1
        End If
        Return lret

ErrHandler:
        HandleError("Tapi32.AddNextData", Err)
        Resume Next
    End Function

    ''' <summary>
    ''' Raises a system-level message through gEventProc with zero line and call handles, logging
    ''' before and after the call.
    ''' </summary>
    Public Sub SendTspSystemMessage(ByVal dwMsg As UInt32, ByVal iParam1 As UIntPtr, ByVal iParam2 As UIntPtr, ByVal iParam3 As UIntPtr)
        On Error GoTo ErrHandler

        If gEventProc Is Nothing Then
            Exit Sub
        End If

        DebugOutput(1, "Queue   - System: Msg: " & dwMsg & ", P1: " & iParam1.ToUInt64 & ", P2: " & iParam2.ToUInt64 & ", P3: " & iParam3.ToUInt64)
        gEventProc.DynamicInvoke(0UI, 0UI, dwMsg, iParam1, iParam2, iParam3)
        DebugOutput(2, "QReturn   - System: Msg: " & dwMsg & ", P1: " & iParam1.ToUInt64 & ", P2: " & iParam2.ToUInt64 & ", P3: " & iParam3.ToUInt64)

        Exit Sub

ErrHandler:
        HandleError("Tapi32.SendTspSystemMessage", Err)
        Resume Next
    End Sub

    ''' <summary>
    ''' Raises a line-level message on the device's own EventProc, passing its TspHandle as the line
    ''' handle and 0 as the call handle.
    ''' </summary>
    Public Sub SendTspLineMessage(ByVal dev As TapiObject, _
                           ByVal dwMsg As Integer, _
                           ByVal iParam1 As Integer, _
                           ByVal iParam2 As Integer, _
                           ByVal iParam3 As Integer)
        On Error GoTo ErrHandler

        If dev Is Nothing Then Exit Sub
        If dev.EventProc Is Nothing Then Exit Sub
        DebugOutput(1, "Queue   - htLine: " & dev.TspHandle & ", htCall: " & 0 & ", Msg: " & dwMsg & ", P1: " & iParam1 & ", P2: " & iParam2 & ", P3: " & iParam3)
        ' The Integer parameters are widened to UIntPtr to match the pointer-sized parameters of
        ' the delegate.
        dev.EventProc.Invoke(CUInt(dev.TspHandle), 0, CUInt(dwMsg), CType(CULng(iParam1), UIntPtr), CType(CULng(iParam2), UIntPtr), CType(CULng(iParam3), UIntPtr))
        DebugOutput(2, "QReturn - htLine: " & dev.TspHandle & ", htCall: " & 0 & ", Msg: " & dwMsg & ", P1: " & iParam1 & ", P2: " & iParam2 & ", P3: " & iParam3)

        Exit Sub

ErrHandler:
        HandleError("Tapi32.SendTspLineMessage", Err)
        Resume Next

    End Sub

    ''' <summary>
    ''' Like SendTspLineMessage but also passes the connection's TspHandle as the call handle, so
    ''' both objects must be present.
    ''' </summary>
    Public Sub SendTspConnMessage(ByVal dev As TapiObject, _
                                  ByVal conn As TapiObject, _
                                  ByVal dwMsg As Integer, _
                                  ByVal iParam1 As Integer, _
                                  ByVal iParam2 As Integer, _
                                  ByVal iParam3 As Integer)
        On Error GoTo ErrHandler

        If dev Is Nothing Then Exit Sub
        If conn Is Nothing Then Exit Sub
        If dev.EventProc Is Nothing Then Exit Sub
        DebugOutput(1, "Queue   - htLine: " & dev.TspHandle & ", htCall: " & conn.TspHandle & ", Msg: " & dwMsg & ", P1: " & iParam1 & ", P2: " & iParam2 & ", P3: " & iParam3)
        dev.EventProc.Invoke(CUInt(dev.TspHandle), CUInt(conn.TspHandle), CUInt(dwMsg), CType(CULng(iParam1), UIntPtr), CType(CULng(iParam2), UIntPtr), CType(CULng(iParam3), UIntPtr))
        DebugOutput(2, "QReturn - htLine: " & dev.TspHandle & ", htCall: " & conn.TspHandle & ", Msg: " & dwMsg & ", P1: " & iParam1 & ", P2: " & iParam2 & ", P3: " & iParam3)

        Exit Sub

ErrHandler:
        HandleError("Tapi32.SendTspConnMessage", Err)
        Resume Next

    End Sub

    '---------------------------------------------------------------------------
    '---------------------------------------------------------------------------
    '  Messaging
    '---------------------------------------------------------------------------
    '---------------------------------------------------------------------------
    Public Sub QueueMessageDelay(ByVal hDevice As Integer, ByVal iMessage As Integer, ByVal hInstance As Integer, _
                           ByVal iParam1 As Integer, ByVal iParam2 As Integer, ByVal iParam3 As Integer, ByVal iDelayMs As Integer)
        ' Packs the arguments into an object array and returns at once, so the delay runs on a
        ' pool thread instead of blocking the caller.
        On Error GoTo ErrHandler

        ' The array order must match the indexes read in QueueMessageDelay_Async. The call returns at
        ' once, so later messages sent directly can arrive before this one.
        ThreadPool.QueueUserWorkItem(AddressOf Me.QueueMessageDelay_Async, New Object() {hDevice, iMessage, hInstance, iParam1, iParam2, iParam3, iDelayMs})

        Exit Sub

ErrHandler:
        HandleError("Tapi32.QueueMessageDelay", Err)
        Resume Next
    End Sub
    ''' <summary>
    ''' Unpacks the array built by QueueMessageDelay, waits on this pool thread, and then delivers
    ''' through the normal QueueMessage path.
    ''' </summary>
    Public Sub QueueMessageDelay_Async(ByVal state As Object)
        On Error GoTo ErrHandler

        Dim hDevice As Integer = state(0)
        Dim iMessage As Integer = state(1)
        Dim hInstance As Integer = state(2)
        Dim iParam1 As Integer = state(3)
        Dim iParam2 As Integer = state(4)
        Dim iParam3 As Integer = state(5)
        Dim iDelayMs As Integer = state(6)

        ' A delay of 0 delivers at once, though still on the pool thread.
        If iDelayMs <> 0 Then
            Thread.Sleep(iDelayMs)
        End If
        QueueMessage(hDevice, iMessage, hInstance, iParam1, iParam2, iParam3)

        Exit Sub

ErrHandler:
        HandleError("Tapi32.QueueMessageDelay_Async", Err)
        Resume Next
    End Sub

    ''' <summary>
    ''' Sends one message through up to two paths. When m_UseEvent is set it is first added to the
    ''' queue for a waiting reader. Then it goes either to the m_UseWindow window or, when there is
    ''' none, to gEventProc.
    ''' </summary>
    Public Sub QueueMessage(ByVal hDevice As Integer, ByVal iMessage As Integer, ByVal hInstance As Integer, _
                       ByVal iParam1 As Integer, ByVal iParam2 As Integer, ByVal iParam3 As Integer)
        On Error GoTo ErrHandler

        Dim lm As LINEMESSAGE
        Dim buf As IntPtr
        Dim ia(5) As Integer

        DebugOutput(1, "Queue - Dev: " & hDevice & ", Msg: " & iMessage & ", Inst: " & hInstance & ", P1: " & iParam1 & ", P2: " & iParam2 & ", P3: " & iParam3)

        ' When gSuppressCallInfo is set, LINE_CALLINFO messages are dropped before reaching any
        ' path.
        If (iMessage = LINE_CALLINFO) And (gSuppressCallInfo = True) Then Exit Sub

        If (m_UseEvent) Then
            SyncLock m_Messages.SyncRoot

                lm = New LINEMESSAGE
                ' The counter is bumped under the same lock as the enqueue, so counter values rise
                ' in queue order.
                glmCounter += 1
                lm.iCounter = CUInt(glmCounter)
                ' Masking with a Long turns the signed value into its unsigned 32-bit form, so -1
                ' becomes 4294967295 and CUInt does not overflow.
                lm.hDevice = CUInt(hDevice And &HFFFFFFFFL)
                lm.dwCallbackInstance = CUInt(hInstance And &HFFFFFFFFL)
                lm.dwMessageID = CUInt(iMessage And &HFFFFFFFFL)
                lm.dwParam1 = CUInt(iParam1 And &HFFFFFFFFL)
                lm.dwParam2 = CUInt(iParam2 And &HFFFFFFFFL)
                lm.dwParam3 = CUInt(iParam3 And &HFFFFFFFFL)
                DebugOutput(1, "Queue - Dev (" & lm.iCounter & "): " & hDevice & ", Msg: " & iMessage & ", Inst: " & hInstance & ", P1: " & iParam1 & ", P2: " & iParam2 & ", P3: " & iParam3)
                m_Messages.Enqueue(lm)
                ' Signalling after the enqueue means a woken reader always finds the new entry.
                m_Event.Set()

            End SyncLock
        End If

        ' The window path and the direct callback are exclusive: a nonzero m_UseWindow means
        ' gEventProc is not called here.
        If (m_UseWindow <> 0) Then
            Dim _CopyData As New CopyData

            ia(0) = hDevice
            ia(1) = iMessage
            ia(2) = hInstance
            ia(3) = iParam1
            ia(4) = iParam2
            ia(5) = iParam3
            ' Six Integers of four bytes each make the 24-byte payload.
            buf = Runtime.InteropServices.Marshal.AllocHGlobal(6 * 4)
            Runtime.InteropServices.Marshal.Copy(ia, 0, buf, 6)
            ' dwData is set to 909, which the receiving window can check to recognise this
            ' payload.
            _CopyData.dwData = CType(909, IntPtr)
            _CopyData.lpData = buf
            _CopyData.cbData = 6 * 4
            ' SendMessage blocks until the window has handled WM_COPYDATA, so the buffer can be
            ' freed right after.
            SendMessage(m_UseWindow, WM_COPYDATA, 0, _CopyData)
            Runtime.InteropServices.Marshal.FreeHGlobal(_CopyData.lpData)

        Else
            If (gEventProc IsNot Nothing) Then
                ' Uses the same unsigned masking as the queue path before the late-bound call.
                gEventProc.DynamicInvoke(CUInt(hDevice And &HFFFFFFFFL), CUInt(iMessage And &HFFFFFFFFL), CUInt(hInstance And &HFFFFFFFFL), CType(CULng(iParam1 And &HFFFFFFFFL), UIntPtr), CType(CULng(iParam2 And &HFFFFFFFFL), UIntPtr), CType(CULng(iParam3 And &HFFFFFFFFL), UIntPtr))
                Exit Sub
            End If
        End If
        Exit Sub

ErrHandler:
        HandleError("Tapi32.QueueMessage", Err)
        Resume Next
    End Sub
    ''' <summary>
    ''' Delivers a six-element message array, in the same order as QueueMessageDelay's first six
    ''' entries, to gEventProc. It locks on the delegate object so that calls made through this
    ''' method run one at a time.
    ''' </summary>
    Public Sub FireEventProc(ByVal state As Object)
        On Error GoTo ErrHandler

        Dim hDevice As Integer = state(0)
        Dim iMessage As Integer = state(1)
        Dim hInstance As Integer = state(2)
        Dim iParam1 As Integer = state(3)
        Dim iParam2 As Integer = state(4)
        Dim iParam3 As Integer = state(5)

        If (gEventProc IsNot Nothing) Then
            SyncLock gEventProc
                gEventProc.DynamicInvoke(CUInt(hDevice And &HFFFFFFFFL), CUInt(iMessage And &HFFFFFFFFL), CUInt(hInstance And &HFFFFFFFFL), CType(CULng(iParam1 And &HFFFFFFFFL), UIntPtr), CType(CULng(iParam2 And &HFFFFFFFFL), UIntPtr), CType(CULng(iParam3 And &HFFFFFFFFL), UIntPtr))
            End SyncLock
        End If

        Exit Sub

ErrHandler:
        HandleError("Tapi32.FireEventProc", Err)
        Resume Next
    End Sub


    ''' <summary>
    ''' Handles session events but acts only on DISCONNECTED. It then sends each line and connection
    ''' messages that take it out of service or to idle, chosen by the m_Special mode.
    ''' </summary>
    Private Sub m_Session_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles m_Session.AsyncEvent
        Dim i As Integer
        Dim thisConn As TapiObject

        On Error GoTo ErrHandler

        DebugOutput(2, "Event " & sEventCategory & ": " & sEventName & ", " & xPacket.DebugOutput(""))
        If sEventName = "DISCONNECTED" Then
            For i = 0 To UBound(TapiObjects) - 1
                If TapiObjects(i) IsNot Nothing Then
                    ' Outside TSP mode, lines are reported out of service and then REINIT, in that
                    ' order.
                    If TapiObjects(i).Type = "Line" Then
                        If m_Special = specialTSP Then
                            SendTspLineMessage(TapiObjects(i), LINE_CALLSTATE, LINECALLSTATE_IDLE, 0, 0)
                        Else
                            QueueMessage(TapiObjects(i).Handle, LINE_LINEDEVSTATE, TapiObjects(i).LineInstance, LINEDEVSTATE_OUTOFSERVICE, 0, 0)
                            QueueMessage(TapiObjects(i).Handle, LINE_LINEDEVSTATE, TapiObjects(i).LineInstance, LINEDEVSTATE_REINIT, 0, 0)
                        End If
                    ElseIf TapiObjects(i).Type = "Connection" Then
                        thisConn = TapiObjects(i)
                        If m_Special = specialTSP Then
                            Dim sDeviceId As String
                            Dim thisDev As TapiObject
                            ' The connection's DeviceId finds its owning line, whose EventProc and
                            ' handle the TSP call message needs. If no line is found,
                            ' SendTspConnMessage exits without sending.
                            sDeviceId = thisConn.oObject.Value("DeviceId").ToString
                            thisDev = FetchObject(sDeviceId)
                            SendTspConnMessage(thisDev, thisConn, LINE_CALLSTATE, LINECALLSTATE_IDLE, 0, 0)
                        ElseIf m_Special = specialADP Then
                            With thisConn
                                ' ADP mode reports a normal disconnect before idle, so the call
                                ' passes through DISCONNECTED first.
                                QueueMessage(.Handle, LINE_CALLSTATE, .LineInstance, LINECALLSTATE_DISCONNECTED, LINEDISCONNECTMODE_NORMAL, 0)
                                QueueMessage(.Handle, LINE_CALLSTATE, .LineInstance, LINECALLSTATE_IDLE, 0, 0)
                            End With
                        ElseIf m_Special = specialOak Then
                            With thisConn
                                ' OAK mode sends IDLE 1500 ms later on a pool thread, so it can
                                ' arrive after other messages sent directly.
                                QueueMessageDelay(.Handle, LINE_CALLSTATE, .LineInstance, LINECALLSTATE_IDLE, 0, 0, 1500)
                            End With
                        Else
                            With thisConn
                                QueueMessage(.Handle, LINE_CALLSTATE, .LineInstance, LINECALLSTATE_IDLE, 0, 0)
                            End With
                        End If
                        ' The state is set for every mode, even before a delayed OAK message has
                        ' been delivered.
                        thisConn.oObject.Value("State") = "COMPLETED"
                    End If
                End If
            Next i
        End If

        Exit Sub

ErrHandler:
        HandleError("Tapi32.m_Session_AsyncEvent", Err)
        Resume Next

    End Sub

End Class
