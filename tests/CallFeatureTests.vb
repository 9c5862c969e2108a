''' <summary>Hold, park, pick up, redirect, transfer and conference, digits,
''' forwarding, agent state and call data, each through Tapi32 against the stand-in server.</summary>
Public Class CallFeatureTests
    Const IDLE = CallTests.IDLE, OFFERING = CallTests.OFFERING, DIALTONE = CallTests.DIALTONE, RINGBACK = CallTests.RINGBACK
    Const BUSY = CallTests.BUSY, CONNECTED = CallTests.CONNECTED, ONHOLD = CallTests.ONHOLD
    Const CONFERENCED = CallTests.CONFERENCED, ONHOLDPENDTRANSFER = CallTests.ONHOLDPENDTRANSFER

    ''' <summary>The first line calls the second, which answers; returns both call handles.</summary>
    Private Shared Function Answered(l() As Host.Line) As Integer()
        ' Lines are addressed by short name: the first is 201, the second 202 and the third 203,
        ' as the server lookups in other tests show.
        Dim hCall As Integer = l(0).MakeCall("202")
        Dim hOffered As Integer = l(1).NewCall()
        l(1).Tapi.lineAnswer(-1, hOffered, 0, 0)
        ' Both sides are waited into CONNECTED before the handles are returned, so callers start
        ' from a settled call.
        l(0).State(hCall, CONNECTED)
        l(1).State(hOffered, CONNECTED)
        Return {hCall, hOffered}
    End Function

    ''' <summary>
    ''' Fails the test if the info call does not succeed. Callers then read fields directly at fixed
    ''' offsets in the 1000-byte buffer.
    ''' </summary>
    Private Shared Function CallInfo(line As Host.Line, hCall As Integer) As IntPtr
        Dim p As IntPtr = line.Host.Alloc(1000)
        Assert.Equal(0, line.Tapi.lineGetCallInfo(False, hCall, p.ToInt64))
        Return p
    End Function

    <Fact>
    Public Sub HoldUnholdSwap()
        Using host As New Host
            Dim l = host.Lines(3)
            Dim h = Answered(l)
            Dim a = l(0).Tapi
            ' Handle 7 was never handed out in this setup, so hold and unhold both return the same
            ' error code and do nothing.
            Assert.Equal(&H80000018, a.lineHold(-1, 7))
            Assert.Equal(&H80000018, a.lineUnhold(-1, 7))
            a.lineHold(-1, h(0))
            l(0).State(h(0), ONHOLD)
            ' With the first call held, the same line makes a second call to 203.
            Dim hSecond As Integer = l(0).MakeCall("203")
            l(0).State(hSecond, RINGBACK)
            ' The swap holds the ringing call and brings the held one back to CONNECTED, as the
            ' two State checks confirm.
            a.lineSwapHold(hSecond, h(0))
            l(0).State(hSecond, ONHOLD)
            l(0).State(h(0), CONNECTED)
        End Using
    End Sub

    <Fact>
    Public Sub Park_IsABlindTransferOrAHold_UnparkPicksUp()
        Using host As New Host
            Dim l = host.Lines(4)
            Dim h = Answered(l)
            ' Park with mode 1 and destination 203 moves the call away. 202's leg goes idle, the
            ' caller hears ringback, and 203 is offered a new call.
            l(1).Tapi.linePark(-1, False, h(1), 1, "203", 0)
            l(1).State(h(1), IDLE)
            l(0).State(h(0), RINGBACK)
            Dim hParked As Integer = l(2).NewCall()
            ' The field at offset 84 tells how a call arrived. It reads &H100 here, &H10 after
            ' unpark and &H40 after redirect.
            Assert.Equal(&H100, Host.Int(CallInfo(l(2), hParked), 84))
            Dim lph As IntPtr = host.Alloc(8)
            ' The fourth line unparks from 203. It is announced a new call, and the parked call at
            ' 203 then goes idle.
            l(3).Tapi.lineUnpark(-1, False, l(3).Handle, 0, lph.ToInt64, "203")
            Dim hUnparked As Integer = l(3).NewCall()
            l(3).State(hUnparked, OFFERING)
            l(3).State(hUnparked, CONNECTED)
            Assert.Equal(&H10, Host.Int(CallInfo(l(3), hUnparked), 84))
            l(2).State(hParked, IDLE)
            l(0).State(h(0), CONNECTED)
            ' Park mode 2 with an empty destination keeps the call on the same line, on hold.
            l(0).Tapi.linePark(-1, False, h(0), 2, "", 0)
            l(0).State(h(0), ONHOLD)
        End Using
    End Sub

    <Fact>
    Public Sub Redirect_MovesTheRingingCall_PickupTakesIt()
        Using host As New Host
            Dim l = host.Lines(4)
            l(0).MakeCall("202")
            Dim hOffered As Integer = l(1).NewCall()
            ' The offered call is redirected before it is answered: 202 goes idle and 203 is
            ' offered the call.
            l(1).Tapi.lineRedirect(-1, False, hOffered, "203", 0)
            l(1).State(hOffered, IDLE)
            Dim hRedirected As Integer = l(2).NewCall()
            Dim p As IntPtr = CallInfo(l(2), hRedirected)
            Assert.Equal(&H40, Host.Int(p, 84))
            ' Offset 192 carries "202", the line the call was redirected from.
            Assert.Equal("202", Host.Text(p, 192))
            Dim lph As IntPtr = host.Alloc(8)
            ' A pickup naming the unknown line handle 7 fails with a different error code than the
            ' unknown call handle cases.
            Assert.Equal(&H8000002B, l(3).Tapi.linePickup(-1, False, 7, 0, lph.ToInt64, "203", 0))
            ' Picking up at 203 from the fourth line gives it a connected call, and 203's ringing
            ' call goes idle.
            l(3).Tapi.linePickup(-1, False, l(3).Handle, 0, lph.ToInt64, "203", 0)
            Dim hPicked As Integer = l(3).NewCall()
            l(3).State(hPicked, CONNECTED)
            l(2).State(hRedirected, IDLE)
        End Using
    End Sub

    ''' <summary>The first line sets up a consult call to 203 on its call with 202.</summary>
    Private Shared Function Consult(l() As Host.Line, h() As Integer, Optional bConference As Boolean = False) As Integer
        ' The setup call writes the new consult call handle into lph.
        Dim lph As IntPtr = l(0).Host.Alloc(8)
        Dim iRequest As Integer
        If bConference Then
            iRequest = l(0).Tapi.lineSetupConference(-1, False, h(0), l(0).Handle, 0, lph.ToInt64, 3, 0)
        Else
            iRequest = l(0).Tapi.lineSetupTransfer(-1, False, h(0), 0, lph.ToInt64, 0)
        End If
        ' The handle is read as soon as the setup call returns. The completion wait below then
        ' matches both the request id and this handle.
        Dim hConsult As Integer = Marshal.ReadInt32(lph)
        ' The completion carries the request id that the call answered.
        l(0).WaitFor(Function(m) m.dwMsg = 12 AndAlso m.p1 = iRequest AndAlso m.p3 = hConsult)
        ' The consult call starts at DIALTONE. Dialing 203 then moves the original call to
        ' ONHOLDPENDTRANSFER and the consult call to RINGBACK.
        l(0).State(hConsult, DIALTONE)
        l(0).Tapi.lineDial(-1, False, hConsult, "203", 0)
        l(0).State(h(0), ONHOLDPENDTRANSFER)
        l(0).State(hConsult, RINGBACK)
        Return hConsult
    End Function

    <Fact>
    Public Sub ConsultTransfer_JoinsTheFarParties()
        Using host As New Host
            Dim l = host.Lines(3)
            Dim h = Answered(l)
            Dim hConsult As Integer = Consult(l, h)
            ' 203 is offered the consult call and answers it before the transfer completes.
            Dim hFirst As Integer = l(2).NewCall()
            l(2).Tapi.lineAnswer(-1, hFirst, 0, 0)
            l(0).State(hConsult, CONNECTED)
            ' The last argument is 1 here, for a transfer. The conference test passes 2 to join
            ' the calls instead.
            l(0).Tapi.lineCompleteTransfer(-1, h(0), hConsult, 0, 1)
            l(0).State(h(0), IDLE)
            l(0).State(hConsult, IDLE)
            ' 202 keeps its call, now transferred; 203's leg joins that call, a new one to it.
            l(1).WaitFor(Function(m) m.hDevice = h(1) AndAlso m.dwMsg = 1 AndAlso (m.p1 And &H200) <> 0)
            l(2).State(hFirst, IDLE)
            ' The joined call is found as a dwMsg 23 message whose p2 is a handle other than the
            ' consult leg 203 just dropped.
            Dim hJoined As Integer = CInt(l(2).WaitFor(Function(m) m.dwMsg = 23 AndAlso m.p2 <> hFirst).p2)
            l(2).State(hJoined, CONNECTED)
            ' The joined call reads &H100 at offset 84, the same value a parked call shows.
            Assert.Equal(&H100, Host.Int(CallInfo(l(2), hJoined), 84))
        End Using
    End Sub

    <Fact>
    Public Sub Conference_FromSetupConference()
        Using host As New Host
            Dim l = host.Lines(3)
            Dim h = Answered(l)
            ' Setting up a conference on the unknown handle 7 fails before any call is touched.
            Assert.Equal(&H80000018, l(0).Tapi.lineSetupConference(-1, False, 7, l(0).Handle, 0, host.Alloc(8).ToInt64, 3, 0))
            ' Passing True makes Consult use lineSetupConference, with the line handle, instead of
            ' lineSetupTransfer.
            Dim hConsult As Integer = Consult(l, h, True)
            ' Completing with mode 2 turns both the held call and the consult call into
            ' CONFERENCED.
            l(0).Tapi.lineCompleteTransfer(-1, h(0), hConsult, 0, 2)
            l(0).State(h(0), CONFERENCED)
            l(0).State(hConsult, CONFERENCED)
            ' Adding a call that is already conferenced returns an error code.
            Assert.Equal(&H80000049, l(0).Tapi.lineAddToConference(-1, h(0), hConsult))
        End Using
    End Sub

    <Fact>
    Public Sub CancelTransfer_OrDropTheConsultCall_ReturnsToTheHeldCall()
        Using host As New Host
            Dim l = host.Lines(3)
            Dim h = Answered(l)
            Dim a = l(0).Tapi
            Dim hConsult As Integer = Consult(l, h)
            ' Cancel with mode 2 is refused, and so is cancel with an unknown consult handle 7.
            ' Only mode 1 with the real handle is accepted.
            Assert.Equal(&H80000048, a.lineCancelTransfer(-1, h(0), hConsult, 0, 2))
            Assert.Equal(&H80000018, a.lineCancelTransfer(-1, h(0), 7, 0, 1))
            ' Cancelling ends the consult call and returns the held call to CONNECTED.
            a.lineCancelTransfer(-1, h(0), hConsult, 0, 1)
            l(0).State(hConsult, IDLE)
            l(0).State(h(0), CONNECTED)
            ' Clearing the messages keeps the second Consult from matching the completion left
            ' over from the first round.
            host.Messages.Clear()
            hConsult = Consult(l, h)
            ' Dropping the consult call instead of cancelling gives the same result: the consult
            ' call goes idle and the held call is connected again.
            a.lineDrop(-1, hConsult, "", 0)
            l(0).State(hConsult, IDLE)
            l(0).State(h(0), CONNECTED)
            ' Exactly one server connection still has 201 as its contact, so neither consult round
            ' leaves an extra connection behind.
            Assert.Equal(1, host.Server.Connections.Where(Function(c) CStr(c.Value("Contact\Tel")) = "201").Count)
        End Using
    End Sub

    <Fact>
    Public Sub LineConsult_HoldsTheCallAndAnnouncesTheConsultCall()
        Using host As New Host
            Dim l = host.Lines(3)
            Dim h = Answered(l)
            Assert.Equal(&H80000018, l(0).Tapi.lineConsult(-1, False, 7, "203", 0))
            ' A single lineConsult holds the call, announces a new consult call on the same line,
            ' and offers a call to 203.
            l(0).Tapi.lineConsult(-1, False, h(0), "203", 0)
            l(0).State(h(0), ONHOLDPENDTRANSFER)
            Dim hConsult As Integer = l(0).NewCall()
            l(0).State(hConsult, RINGBACK)
            l(2).NewCall()
        End Using
    End Sub

    <Fact>
    Public Sub Digits_ReachTheServer()
        Using host As New Host
            Dim l = host.Lines(2)
            Dim h = Answered(l)
            Assert.Equal(&H80000018, l(0).Tapi.lineGenerateDigits(False, 7, 0, "1", 0))
            ' Generating digits returns 0 directly rather than a request id.
            Assert.Equal(0, l(0).Tapi.lineGenerateDigits(False, h(0), 0, "123#", 0))
            Assert.Equal(0, l(0).Tapi.lineMonitorDigits(h(0), 2))
            ' Until polls until a server connection shows exactly the generated digits.
            Assert.True(Host.Until(Function() host.Server.Connections.Any(Function(c) CStr(c.Value("DTMF")) = "123#")))
            ' lineDial without a held transfer sends the digits too, and answers a request id.
            Dim iRequest As Integer = l(0).Tapi.lineDial(-1, False, h(0), "42", 0)
            ' The completion is matched on its request id, and its p2 of 0 marks success.
            l(0).WaitFor(Function(m) m.dwMsg = 12 AndAlso m.p1 = iRequest AndAlso m.p2 = 0)
            ' Digits build up on the connection, so the server holds the joined string "123#42".
            Assert.True(Host.Until(Function() host.Server.Connections.Any(Function(c) CStr(c.Value("DTMF")) = "123#42")))
        End Using
    End Sub

    <Fact>
    Public Sub Forward_DndAndForwarding_AreReportedAsAddressState()
        Using host As New Host
            Dim l = host.Lines(2)
            Dim b = l(1)
            ' The status buffer is 64 bytes on purpose, smaller than the full address status that
            ' includes a forward entry.
            Dim list As IntPtr = host.Alloc(440)
            Dim status As IntPtr = host.Alloc(64)
            ' One entry without a destination: do not disturb; a call to it is busy.
            Marshal.WriteInt32(list, 4, 1)
            ' Forwarding on the unknown line handle 7 fails.
            Assert.Equal(&H8000002B, b.Tapi.lineForward(-1, False, 7, 1, 0, list.ToInt64, 0, 0, 0))
            b.Tapi.lineForward(-1, False, b.Handle, 1, 0, list.ToInt64, 0, 0, 0)
            ' Each forward change is confirmed by a dwMsg 0 message on b's line with p2 64. Later
            ' steps wait for it before reading the status.
            b.WaitFor(Function(m) m.hDevice = b.Handle AndAlso m.dwMsg = 0 AndAlso m.p2 = 64)
            b.Tapi.lineGetAddressStatus(False, b.Handle, 0, status.ToInt64)
            ' In 64 bytes, offset 36 reads 1 and the size needed at offset 4 is 96, so the forward
            ' entry does not fit.
            Assert.Equal({1, 96}, {Host.Int(status, 36), Host.Int(status, 4)})
            ' With room for it, the unconditional forward entry at offset 64 is within the used size.
            Dim status96 As IntPtr = host.Alloc(96)
            Assert.Equal(0, b.Tapi.lineGetAddressStatus(False, b.Handle, 0, status96.ToInt64))
            ' In 96 bytes the used size at offset 8 is 96, offset 44 points to offset 64, and the
            ' entry there holds 1.
            Assert.Equal({96, 64, 1}, {Host.Int(status96, 8), Host.Int(status96, 44), Host.Int(status96, 64)})
            Dim hCall As Integer = l(0).MakeCall("202")
            ' With do not disturb set, the call to 202 is busy and the server holds only the
            ' caller's connection.
            l(0).State(hCall, BUSY)
            Assert.Equal(1, host.Server.Connections.Count)

            ' No entries: both off. A destination: forwarded there.
            host.Messages.Clear()
            Marshal.WriteInt32(list, 4, 0)
            b.Tapi.lineForward(-1, False, b.Handle, 1, 0, list.ToInt64, 0, 0, 0)
            b.WaitFor(Function(m) m.hDevice = b.Handle AndAlso m.dwMsg = 0 AndAlso m.p2 = 64)
            b.Tapi.lineGetAddressStatus(False, b.Handle, 0, status.ToInt64)
            Assert.Equal(0, Host.Int(status, 36))
            Marshal.WriteInt32(list, 4, 1)
            ' The entry now gets a destination: size 4 at offset 24 and offset 32 at offset 28.
            ' The string "300" plus its null terminator is then copied to offset 32.
            Marshal.WriteInt32(list, 24, 4)
            Marshal.WriteInt32(list, 28, 32)
            Marshal.Copy(Text.Encoding.ASCII.GetBytes("300" & vbNullChar), 0, list + 32, 4)
            host.Messages.Clear()
            b.Tapi.lineForward(-1, False, b.Handle, 1, 0, list.ToInt64, 0, 0, 0)
            b.WaitFor(Function(m) m.hDevice = b.Handle AndAlso m.dwMsg = 0 AndAlso m.p2 = 64)
            ' The server's device 202 records "300" as its ForwardState.
            Assert.Equal("300", host.Server.Devices.First(Function(d) CStr(d.Value("ShortName")) = "202").Value("ForwardState"))
        End Using
    End Sub

    <Fact>
    Public Sub AgentState_SetAndRead()
        Using host As New Host
            Dim l = host.Lines(1)
            Dim a = l(0).Tapi
            Dim p As IntPtr = host.Alloc(56)
            Assert.Equal(&H8000002B, a.lineSetAgentState(7, 0, 4, 0))
            ' State 6 on a valid line is refused with a different error code.
            Assert.Equal(&H80000013, a.lineSetAgentState(l(0).Handle, 0, 6, 0))
            Assert.Equal(&H8000002B, a.lineGetAgentStatus(False, 7, 0, p.ToInt64))
            ' Each pair holds the state to set and the state expected back at offset 24. Most read
            ' back unchanged, but 64 reads back as 8 and &H30004 as 4.
            For Each pair In {({2, 2}), ({64, 8}), ({128, 128}), ({1, 1}), ({&H30004, 4})}
                Assert.Equal(0, a.lineSetAgentState(l(0).Handle, 0, pair(0), 0))
                Dim iState As Integer = pair(1)
                ' Until polls until the status read fails or shows the expected state. The asserts
                ' that follow report which of the two happened.
                Host.Until(Function() a.lineGetAgentStatus(False, l(0).Handle, 0, p.ToInt64) <> 0 OrElse Host.Int(p, 24) = iState)
                Assert.Equal(0, a.lineGetAgentStatus(False, l(0).Handle, 0, p.ToInt64))
                Assert.Equal(iState, Host.Int(p, 24))
            Next
            ' After &H30004 was set, the server's AgentReason is "3", the upper 16 bits of that
            ' value.
            Assert.Equal("3", host.Server.Devices.First(Function(d) CStr(d.Value("ShortName")) = "201").Value("AgentReason"))
            ' A total size of 40 at offset 0 is below what the status needs, so the read returns
            ' an error code.
            Marshal.WriteInt32(p, 40)
            Assert.Equal(&H8000004D, a.lineGetAgentStatus(False, l(0).Handle, 0, p.ToInt64))
        End Using
    End Sub

    <Fact>
    Public Sub CallData_ReachesTheCallOnTheServer()
        Using host As New Host
            Dim l = host.Lines(2)
            Dim h = Answered(l)
            Dim data As IntPtr = host.Alloc(8)
            ' Exactly 8 bytes are copied with no terminator; the length argument 8 bounds the
            ' data.
            Marshal.Copy(Text.Encoding.ASCII.GetBytes("order 42"), 0, data, 8)
            Assert.Equal(&H80000018, l(0).Tapi.lineSetCallData(7, data.ToInt64, 8))
            Assert.Equal(0, l(0).Tapi.lineSetCallData(h(0), data.ToInt64, 8))
            ' Every connection on the server, not only the caller's, carries the call data.
            Assert.True(host.Server.Connections.All(Function(c) CStr(c.Value("Call\Custom1")) = "order 42"))
        End Using
    End Sub
End Class
