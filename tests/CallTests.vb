''' <summary>Make, announce, describe, answer and drop calls.</summary>
Public Class CallTests
    ''' <summary>
    ''' These states are single bits and are shared by every test class through CallTests.
    ''' </summary>
    Public Const IDLE = 1, OFFERING = 2, DIALTONE = 8, DIALING = &H10, RINGBACK = &H20, BUSY = &H40, CONNECTED = &H100
    Public Const ONHOLD = &H400, CONFERENCED = &H800, ONHOLDPENDTRANSFER = &H2000, DISCONNECTED = &H4000

    <Fact>
    Public Sub MakeCall_ReportsItsStatesAndTheCalledLineIsOffered()
        Using host As New Host
            Dim l = host.Lines(2)
            Dim lph As IntPtr = host.Alloc(8)
            ' An empty destination fails at once with an error code, before any call is made.
            Assert.Equal(&H80000032, l(0).Tapi.lineMakeCall(-1, False, l(0).Handle, 0, lph.ToInt64, "", 0, 0))
            Dim hCall As Integer = l(0).MakeCall("202")
            ' The completion for the new call has p3 equal to its handle.
            l(0).WaitFor(Function(m) m.dwMsg = 12 AndAlso m.p3 = hCall)
            l(0).State(hCall, DIALING)
            l(0).State(hCall, RINGBACK)
            Dim hOffered As Integer = l(1).NewCall()
            l(1).State(hOffered, OFFERING)
            ' The offered line receives call info with bit &H8000 set.
            l(1).WaitFor(Function(m) m.hDevice = hOffered AndAlso m.dwMsg = 1 AndAlso (m.p1 And &H8000) <> 0)
        End Using
    End Sub

    <Fact>
    Public Sub MakeCall_NotTakenUpEndsAfterEightSeconds()
        Using host As New Host
            Dim l = host.Lines(1)
            ' Putting 201 in NOCALLS keeps the call from being taken up.
            host.Server.SetDeviceState("201", "NOCALLS")
            Dim hCall As Integer = l(0).MakeCall("202")
            ' Nothing arrives in the first 6 seconds. A DISCONNECTED state with p2 1 follows
            ' within WaitFor's limit, which places the timeout after 6 seconds.
            Threading.Thread.Sleep(6000)
            Assert.False(host.Has(Function(m) m.hDevice = hCall AndAlso m.dwMsg = 2))
            l(0).WaitFor(Function(m) m.hDevice = hCall AndAlso m.dwMsg = 2 AndAlso m.p1 = DISCONNECTED AndAlso m.p2 = 1)
            l(0).State(hCall, IDLE)
        End Using
    End Sub

    <Fact>
    Public Sub CallInfoAndStatus_DescribeBothParties()
        Using host As New Host
            Dim l = host.Lines(2)
            l(0).MakeCall("202")
            Dim hOffered As Integer = l(1).NewCall()
            l(1).State(hOffered, OFFERING)
            Dim b = l(1).Tapi
            Dim p As IntPtr = host.Alloc(1000)
            Assert.Equal(0, b.lineGetCallInfo(False, hOffered, p.ToInt64))
            ' Offset 12 holds the handle of the line that owns the call.
            Assert.Equal(l(1).Handle, Host.Int(p, 12))
            Dim iCallId As Integer = Host.Int(p, 40)
            ' The call id is above &H10000000, and the assertion after answering shows it stays
            ' the same.
            Assert.True(iCallId > &H10000000)
            ' A call between two lines reads 2 at offset 80, while the external call in
            ' ExternalCall_IsExternalOnATrunk reads 4.
            Assert.Equal(2, Host.Int(p, 80))
            Assert.Equal(1, Host.Int(p, 84))
            ' Texts at 112 and 120 are the caller's number and name, and at 132 and 140 the called
            ' party's.
            Assert.Equal("201", Host.Text(p, 112))
            Assert.Equal("Alice Smith", Host.Text(p, 120))
            Assert.Equal("202", Host.Text(p, 132))
            Assert.Equal("Bob Jones", Host.Text(p, 140))
            ' Before the call is answered there is no connected party at offset 152.
            Assert.Equal(0, Host.Int(p, 152))
            ' Writing 300 at offset 0 as the total size makes the same request fail with an error
            ' code.
            Marshal.WriteInt32(p, 300)
            Assert.Equal(&H8000004D, b.lineGetCallInfo(False, hOffered, p.ToInt64))
            Assert.Equal(&H8000002B, b.lineGetCallInfo(False, 5, p.ToInt64))

            ' The buffer is reused, so its declared size is rewritten before each call: 36 here,
            ' 28 below and 1000 after answering.
            Marshal.WriteInt32(p, 36)
            Assert.Equal(0, b.lineGetCallStatus(hOffered, p.ToInt64))
            Assert.Equal(OFFERING, Host.Int(p, 12))
            ' The value at offset 24 is only compared as a whole.
            Assert.Equal(&H20084, Host.Int(p, 24))
            Marshal.WriteInt32(p, 28)
            Assert.Equal(0, b.lineGetNewCalls(l(1).Handle, 0, 1, p.ToInt64))
            ' lineGetNewCalls succeeds and reports 0 at offset 12.
            Assert.Equal(0, Host.Int(p, 12))

            ' Once answered, the connected party is the caller; the call id stays.
            b.lineAnswer(-1, hOffered, 0, 0)
            l(1).State(hOffered, CONNECTED)
            Marshal.WriteInt32(p, 1000)
            b.lineGetCallInfo(False, hOffered, p.ToInt64)
            Assert.Equal("201", Host.Text(p, 152))
            Assert.Equal(iCallId, Host.Int(p, 40))
        End Using
    End Sub

    <Fact>
    Public Sub ExternalCall_IsExternalOnATrunk()
        Using host As New Host
            Dim l = host.Lines(1)
            host.Server.ExternalCall("0123456", "201")
            Dim hCall As Integer = l(0).NewCall()
            l(0).State(hCall, OFFERING)
            Dim p As IntPtr = host.Alloc(1000)
            Assert.Equal(0, l(0).Tapi.lineGetCallInfo(False, hCall, p.ToInt64))
            ' An external call reads 4 at offset 80 and 1 at offset 104, and its caller text is
            ' the external number.
            Assert.Equal(4, Host.Int(p, 80))
            Assert.Equal(1, Host.Int(p, 104))
            Assert.Equal("0123456", Host.Text(p, 112))
            host.Server.ExternalHangup("0123456")
            l(0).State(hCall, IDLE)
        End Using
    End Sub

    <Fact>
    Public Sub AnswerAcceptDropDeallocate()
        Using host As New Host
            Dim l = host.Lines(2)
            Dim hCall As Integer = l(0).MakeCall("202")
            Dim hOffered As Integer = l(1).NewCall()
            Dim b = l(1).Tapi
            ' lineAccept returns a request id, and its completion is matched on that id.
            Dim iAccept As Integer = b.lineAccept(-1, hOffered)
            l(1).WaitFor(Function(m) m.dwMsg = 12 AndAlso m.p1 = iAccept)
            Assert.Equal(&H80000018, b.lineAnswer(-1, 7, 0, 0))
            b.lineAnswer(-1, hOffered, 0, 0)
            l(0).State(hCall, CONNECTED)
            l(1).State(hOffered, CONNECTED)
            ' Dropping the unknown handle 7 fails. Dropping the real call then sends both sides to
            ' IDLE.
            Assert.Equal(&H80000018, l(0).Tapi.lineDrop(-1, 7, "", 0))
            l(0).Tapi.lineDrop(-1, hCall, "", 0)
            l(0).State(hCall, IDLE)
            l(1).State(hOffered, IDLE)
            ' Deallocating an idle call succeeds once; the same handle is rejected afterwards.
            Assert.Equal(0, b.lineDeallocateCall(hOffered))
            Assert.Equal(&H80000018, b.lineDeallocateCall(hOffered))
        End Using
    End Sub
End Class
