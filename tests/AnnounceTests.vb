''' <summary>Calls and their state and info changes are announced, per special mode where the
''' code branches.</summary>
Public Class AnnounceTests
    ''' <summary>
    ''' The state values are shared with CallTests, so every test class compares call states against
    ''' the same numbers.
    ''' </summary>
    Const IDLE = CallTests.IDLE, OFFERING = CallTests.OFFERING, CONNECTED = CallTests.CONNECTED, DISCONNECTED = CallTests.DISCONNECTED
    ''' <summary>
    ''' TRUNK is tested as one bit of a reported change mask, while ALL is the whole mask that is
    ''' expected when every field is reported.
    ''' </summary>
    Const TRUNK = &H4000, ALL = &H9C300

    ''' <summary>
    ''' Returns the message with dwMsg 1 for the given call, so that its p1 holds the mask of what
    ''' changed; callers convert p1 with CInt before comparing.
    ''' </summary>
    Private Shared Function CallInfo(line As Host.Line, hCall As Integer) As Host.Msg
        Return line.WaitFor(Function(m) m.hDevice = hCall AndAlso m.dwMsg = 1)
    End Function

    <Fact>
    Public Sub OnlyChangedFieldsAreReported_UnlessAllCallInfoState()
        ' Runs the same scenario twice, with no special option and then with AllCallInfoState. The
        ' registry value is written after Host is constructed but before Lines opens the lines.
        For Each sOptions As String In {"", "AllCallInfoState"}
            Using host As New Host
                Microsoft.Win32.Registry.SetValue(Host.Key, "SpecialOptions", sOptions)
                Dim l = host.Lines(2)
                l(0).MakeCall("202")
                Dim hOffered As Integer = l(1).NewCall()
                l(1).State(hOffered, OFFERING)
                ' In both modes, the first info for the offered call reports the full mask.
                Assert.Equal(ALL, CInt(CallInfo(l(1), hOffered).p1))
                ' Clearing the messages here means the Has check below only sees what arrives from
                ' the answer onward.
                host.Messages.Clear()
                l(1).Tapi.lineAnswer(-1, hOffered, 0, 0)
                l(1).State(hOffered, CONNECTED)
                ' A fixed wait is used because in the default mode the assertion is about a
                ' message that must not arrive.
                Threading.Thread.Sleep(300)
                ' The expected value is true only under AllCallInfoState, where the answer reports
                ' ALL again. By default only the changed fields are reported, so no message
                ' carries ALL.
                Assert.Equal(sOptions <> "", host.Has(Function(m) m.dwInstance = 101 AndAlso m.dwMsg = 1 AndAlso m.p1 = ALL))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Adp_DisconnectedBeforeIdle_NoTrunkNoNames()
        Using host As New Host
            ' The second argument to Lines selects the special mode. Under "CAS" the external call
            ' carries no trunk bit and no name, and it passes through DISCONNECTED before IDLE.
            Dim l = host.Lines(1, "CAS")
            host.Server.ExternalCall("0123456", "201")
            Dim hCall As Integer = l(0).NewCall()
            l(0).State(hCall, OFFERING)
            ' Only the TRUNK bit is kept from the first change mask, and it is expected to be
            ' clear.
            Assert.Equal(0, CInt(CallInfo(l(0), hCall).p1) And TRUNK)
            Dim p As IntPtr = host.Alloc(1000)
            l(0).Tapi.lineGetCallInfo(False, hCall, p.ToInt64)
            ' The text at offset 140, which holds a party name in CallTests, is empty in this
            ' mode.
            Assert.Equal("", Host.Text(p, 140))
            host.Server.ExternalHangup("0123456")
            l(0).State(hCall, IDLE)
            ' Collects every call-state value for this call in order of arrival, so the assertion
            ' checks both which states came and their order.
            Dim sequence = host.Messages.Where(Function(m) m.hDevice = hCall AndAlso m.dwMsg = 2).Select(Function(m) CInt(m.p1)).ToList
            Assert.Equal({OFFERING, DISCONNECTED, IDLE}, sequence)
        End Using
    End Sub

    <Fact>
    Public Sub Oak_IdleComesLater()
        Using host As New Host
            ' In this mode IDLE is held back. Nothing arrives within a second of the hangup, and
            ' State then waits for the later IDLE.
            Dim l = host.Lines(1, "Mondago CTI Connector")
            host.Server.ExternalCall("0123456", "201")
            Dim hCall As Integer = l(0).NewCall()
            l(0).State(hCall, OFFERING)
            host.Server.ExternalHangup("0123456")
            Threading.Thread.Sleep(1000)
            Assert.False(host.Has(Function(m) m.hDevice = hCall AndAlso m.dwMsg = 2 AndAlso m.p1 = IDLE))
            l(0).State(hCall, IDLE)
        End Using
    End Sub
End Class
