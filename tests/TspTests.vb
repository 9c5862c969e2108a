''' <summary>TAPI's service loads the library as a TSP; the host's part is played by
''' delegates turned into function pointers.</summary>
Public Class TspTests
    ''' <summary>
    ''' These are the host-side handles the test hands to the library, so incoming events can be
    ''' matched on them.
    ''' </summary>
    Const HPROVIDER = &H1234, TSP_LINE = 555, TSP_CALL = 777

    ''' <summary>
    ''' Each event is stored as htLine, htCall, dwMsg, p1, p2, p3, the order LineEvent indexes.
    ''' </summary>
    Private ReadOnly m_Events As New List(Of ULong())
    Private ReadOnly m_Completions As New List(Of Integer())
    ''' <summary>
    ''' The delegates are held in ReadOnly fields so they stay alive while the library calls their
    ''' function pointers.
    ''' </summary>
    Private ReadOnly m_LineEvent As Interfaces.LineEvent_Delegate64 =
        Sub(htLine, htCall, dwMsg, p1, p2, p3)
            ' A new call (500): the TSP answers its own handle through the pointer in param 2.
            If dwMsg = 500 Then Marshal.WriteInt32(New IntPtr(CLng(p2.ToUInt64)), TSP_CALL)
            ' The lock matters because the callback adds entries while WaitFor reads the list from
            ' the test thread.
            SyncLock m_Events
                m_Events.Add({htLine, htCall, dwMsg, p1.ToUInt64, p2.ToUInt64, p3.ToUInt64})
            End SyncLock
        End Sub
    Private ReadOnly m_Completion As Interfaces.AsyncCompletion_Delegate =
        Sub(dwRequestId, lResult)
            SyncLock m_Completions
                m_Completions.Add({dwRequestId, lResult})
            End SyncLock
        End Sub

    Private Sub WaitFor(list As IList, fits As Func(Of Object, Boolean))
        If Host.Until(Function()
                          SyncLock list
                              Return list.Cast(Of Object).Any(fits)
                          End SyncLock
                      End Function) Then Return
        ' On timeout, every recorded entry is printed, so the failure shows what did arrive.
        Assert.Fail("The event did not come: " & String.Join(" | ", list.Cast(Of Object).Select(Function(e) String.Join(",", CType(e, IEnumerable).Cast(Of Object)))))
    End Sub

    Private Sub LineEvent(htCall As Integer, dwMsg As Integer, p1 As Integer)
        WaitFor(m_Events, Function(e) e(0) = TSP_LINE AndAlso e(1) = htCall AndAlso e(2) = dwMsg AndAlso e(3) = p1)
    End Sub

    Private Sub Completion(iRequest As Integer)
        WaitFor(m_Completions, Function(c) c(0) = iRequest AndAlso c(1) = 0)
    End Sub

    <Fact>
    Public Sub Tsp_DevicesLinesCallsAndCompletions()
        Using host As New Host
            Dim tapi As New Tapi32
            Dim lines As IntPtr = host.Alloc(8), phones As IntPtr = host.Alloc(8), lph As IntPtr = host.Alloc(8)
            ' The host's callback is passed as the create proc, so later LINE_CREATE and
            ' LINE_REMOVE messages land in Host.Messages.
            Assert.Equal(0, tapi.providerEnumDevices(7, lines.ToInt64, phones.ToInt64, HPROVIDER, host.Callback, 0))
            Assert.Equal(4, Host.Int(lines, 0))
            Assert.Equal(0, Host.Int(phones, 0))
            ' The device ID base is 10, so index 0 becomes ID 10: ID 0 is refused, and ID 10 is
            ' Alice Smith.
            Assert.Equal(0, tapi.providerInit(&H20001, 7, 10, 0, 4, 0, Marshal.GetFunctionPointerForDelegate(m_Completion).ToInt64, 0))
            Dim caps As IntPtr = host.Alloc(400)
            Assert.Equal(&H80000002, tapi.lineGetDevCaps(False, 0, 0, &H20001, 0, caps.ToInt64))
            Assert.Equal(0, tapi.lineGetDevCaps(False, 0, 10, &H20001, 0, caps.ToInt64))
            Assert.Equal("Alice Smith", Host.Text(caps, 32))

            Assert.Equal(0, tapi.lineOpen(False, 0, 10, lph.ToInt64, &H20001, 0, TSP_LINE, 0, 4, 0, Marshal.GetFunctionPointerForDelegate(m_LineEvent).ToInt64))
            Dim hdLine As Integer = Host.Int(lph, 0)
            LineEvent(0, 8, &H40)
            host.Server.ExternalCall("0123456", "201")
            WaitFor(m_Events, Function(e) e(0) = TSP_LINE AndAlso e(2) = 500)
            LineEvent(TSP_CALL, 2, 2)
            ' The new-call event's p1 carries the library's own call handle, which lineAnswer
            ' needs.
            Dim hdCall As Integer = CInt(m_Events.First(Function(e) e(2) = 500)(3))
            ' lineAnswer returns the request ID 33 at once, and the result arrives later through
            ' the completion proc.
            Assert.Equal(33, tapi.lineAnswer(33, hdCall, 0, 0))
            Completion(33)
            LineEvent(TSP_CALL, 2, &H100)
            Dim lpCall As IntPtr = host.Alloc(8)
            ' Pickup is also asynchronous and completes under request 34.
            tapi.linePickup(34, False, hdLine, 0, lpCall.ToInt64, "202", 0)
            Completion(34)

            ' A device created on the server: LINE_CREATE to the create proc, then the TSP names it.
            Assert.Equal(4, tapi.deviceAdd("204", "", "Dan Brown"))
            ' Through the create proc the arguments shift: message 19 lands in dwInstance, the
            ' provider in p1 and the temporary ID &H40000004 in p2.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwInstance = 19 AndAlso m.p1 = HPROVIDER AndAlso m.p2 = &H40000004)
            ' The temporary ID is bound to device ID 20, which lineGetDevCaps accepts next.
            Assert.Equal(0, tapi.providerCreateLineDevice(&H40000004, 20))
            Assert.Equal(0, tapi.lineGetDevCaps(False, 0, 20, &H20001, 0, caps.ToInt64))
            Assert.Equal("Dan Brown", Host.Text(caps, 32))
            Assert.Equal(1, tapi.deviceRemove("204"))
            ' LINE_REMOVE names 20, the ID given above, not the temporary one.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwInstance = 25 AndAlso m.p1 = 20)

            ' The link lost: LINE_CALLSTATE with 1 for the line and for the call.
            host.Restart()
            LineEvent(0, 2, 1)
            LineEvent(TSP_CALL, 2, 1)
            Assert.Equal(0, tapi.providerShutdown(&H20001, 7))
        End Using
    End Sub

    <Fact>
    Public Sub Install_OnceUntilRemoved()
        Using host As New Host
            Dim tapi As New Tapi32
            Assert.Equal(0, tapi.TUISPI_providerInstall(0, 0, 7))
            ' A second install while installed is refused; after a remove, install succeeds again.
            Assert.Equal(&H80000056, tapi.TUISPI_providerInstall(0, 0, 7))
            Assert.Equal(0, tapi.TUISPI_providerRemove(0, 0, 7))
            Assert.Equal(0, tapi.TUISPI_providerInstall(0, 0, 7))
        End Using
    End Sub
End Class
