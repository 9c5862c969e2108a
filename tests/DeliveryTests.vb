''' <summary>Delivery by callback, event queue or hidden window, shutdown, and the
''' link to the server lost and found again.</summary>
Public Class DeliveryTests
    Const LINEDEVSTATE = 8, INSERVICE = &H40, OUTOFSERVICE = &H80, REINIT = &H40000
    Const IDLE = CallTests.IDLE, OFFERING = CallTests.OFFERING, DISCONNECTED = CallTests.DISCONNECTED

    <Fact>
    Public Sub Callback_GetsTheMessagesOfLineInitialize()
        Using host As New Host
            Dim tapi As New Tapi32
            Dim lph As IntPtr = host.Alloc(8), num As IntPtr = host.Alloc(8)
            ' lineInitialize writes 1 through lph and the device count 4 through num.
            Assert.Equal(0, tapi.lineInitialize(lph.ToInt64, 0, host.Callback, "Tests", num.ToInt64, False))
            Assert.Equal(1, Host.Int(lph, 0))
            Assert.Equal(4, Host.Int(num, 0))
            ' A callback instance with the high bit set comes back whole.
            Dim hLine As Integer = host.Open(tapi, 3, &H80000003)
            ' The instance is compared as unsigned, so &H80000003 must arrive without sign
            ' extension.
            host.WaitFor(Function(m) m.hDevice = hLine AndAlso m.dwMsg = LINEDEVSTATE AndAlso m.dwInstance = &H80000003UI AndAlso m.p1 = INSERVICE)
            ' FireEventProc hands QueueMessage's six values to the callback.
            tapi.FireEventProc(New Object() {hLine, LINEDEVSTATE, 7, INSERVICE, -1, 0})
            ' The -1 passed as p2 arrives as &HFFFFFFFF, a 32-bit value widened without its sign.
            host.WaitFor(Function(m) m.hDevice = hLine AndAlso m.dwInstance = 7 AndAlso m.p2 = &HFFFFFFFFUL)
            tapi.lineShutdown(1)
        End Using
    End Sub

    <Fact>
    Public Sub EventQueue_HandsOutTheMessagesInOrder()
        Using host As New Host
            Dim tapi As New Tapi32
            Dim params As IntPtr = host.Alloc(32), num As IntPtr = host.Alloc(8), msg As IntPtr = host.Alloc(40)
            ' The value 2 written at offset 12 of params makes lineGetMessage the way messages are
            ' delivered here.
            Marshal.WriteInt32(params, 12, 2)
            Assert.Equal(0, tapi.lineInitializeEx(False, host.Alloc(8).ToInt64, 0, 0, "Tests", num.ToInt64, host.Alloc(8).ToInt64, params.ToInt64))
            Dim hLine As Integer = host.Open(tapi, 0, &H80000000)
            ' The first queued message is the opened line's INSERVICE state, carrying the instance
            ' &H80000000 at offset 8.
            Assert.Equal(0, tapi.lineGetMessage(1, msg.ToInt64, 5000))
            Assert.Equal({hLine, LINEDEVSTATE, &H80000000, INSERVICE}, {Host.Int(msg, 0), Host.Int(msg, 4), Host.Int(msg, 8), Host.Int(msg, 16)})
            ' Going offline and then online queues OUTOFSERVICE and then INSERVICE, which are read
            ' back in that order.
            host.Server.SetDeviceState("201", "OFFLINE")
            host.Server.SetDeviceState("201", "ONLINE")
            Assert.Equal(0, tapi.lineGetMessage(1, msg.ToInt64, 5000))
            Assert.Equal(OUTOFSERVICE, Host.Int(msg, 16))
            Assert.Equal(0, tapi.lineGetMessage(1, msg.ToInt64, 5000))
            Assert.Equal(INSERVICE, Host.Int(msg, 16))
            ' With the queue empty, a 200 ms wait ends in an error code.
            Assert.Equal(&H80000048, tapi.lineGetMessage(1, msg.ToInt64, 200))
            tapi.lineShutdown(1)
        End Using
    End Sub

    <Fact>
    Public Sub HiddenWindow_PassesEveryMessageOn()
        ' Each pair is an application name and a value for Start. In both cases the private field
        ' m_UseWindow is nonzero and messages still arrive.
        For Each pair In {({"Tests", 1}), ({"SMART", 0})}
            Using host As New Host
                Dim tapi As Tapi32 = host.Start(CStr(pair(0)), CInt(pair(1)))
                Dim window = GetType(Tapi32).GetField("m_UseWindow", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Assert.NotEqual(0, CInt(window.GetValue(tapi)))
                Dim hLine As Integer = host.Open(tapi, 0, &H80000000)
                host.WaitFor(Function(m) m.hDevice = hLine AndAlso m.dwMsg = LINEDEVSTATE AndAlso m.dwInstance = &H80000000UI AndAlso m.p1 = INSERVICE)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub SupressCallInfo_DropsLineCallInfo()
        Using host As New Host
            ' With SupressCallInfo set, no dwMsg 1 message arrives within 300 ms of the offer.
            Microsoft.Win32.Registry.SetValue(Host.Key, "SupressCallInfo", "1")
            Dim l = host.Lines(1)
            host.Server.ExternalCall("0123456", "201")
            l(0).State(l(0).NewCall(), OFFERING)
            Threading.Thread.Sleep(300)
            Assert.False(host.Has(Function(m) m.dwMsg = 1))
        End Using
    End Sub

    <Fact>
    Public Sub Shutdown_IsCounted_RadixKeepsEverything()
        Using host As New Host
            Dim caps As IntPtr = host.Alloc(400)
            ' After Start twice and one more lineInitialize, a single lineShutdown still leaves
            ' lineGetDevCaps working. providerShutdown then makes it fail.
            Dim tapi As Tapi32 = host.Start()
            host.Start()
            Assert.Equal(0, tapi.lineInitialize(0, 0, host.Callback, "Tests", host.Alloc(8).ToInt64, False))
            Assert.Equal(0, tapi.lineShutdown(1))
            Assert.Equal(0, tapi.lineGetDevCaps(False, 1, 0, &H20001, 0, caps.ToInt64))
            Assert.Equal(0, tapi.providerShutdown(&H20001, 1))
            Assert.Equal(&H80000002, tapi.lineGetDevCaps(False, 1, 0, &H20001, 0, caps.ToInt64))

            ' Started as "RADIX", lineShutdown leaves lineGetDevCaps working.
            Dim radix As Tapi32 = host.Start("RADIX")
            Assert.Equal(0, radix.lineShutdown(1))
            Assert.Equal(0, radix.lineGetDevCaps(False, 1, 0, &H20001, 0, caps.ToInt64))
        End Using
    End Sub

    <Fact>
    Public Sub LinkLost_LinesOutOfServiceCallsIdle_ThenReconnected()
        Using host As New Host
            Dim l = host.Lines(2)
            ' This line is opened in "CAS" mode with instance 200, so its call messages can be
            ' filtered out below.
            Dim adp = host.Lines(1, "CAS", 200)(0)
            host.Server.ExternalCall("0123456", "201")
            Dim hCall As Integer = l(0).NewCall()
            Dim hAdpCall As Integer = adp.NewCall()
            l(0).State(hCall, OFFERING)

            ' A server with 203 gone and a new device 204.
            Dim sData As String = IO.Path.GetTempFileName()
            IO.File.WriteAllLines(sData, IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UCServer.dat")).
                Select(Function(s) s.Replace("ShortName=203;Name=Carol White", "ShortName=204;Name=Dan Brown").Replace("000000000203", "000000000204")))
            ' Restarting drops the link: the line reports OUTOFSERVICE and then REINIT, and both
            ' calls go idle.
            host.Restart()
            l(0).WaitFor(Function(m) m.hDevice = l(0).Handle AndAlso m.dwMsg = LINEDEVSTATE AndAlso m.p1 = OUTOFSERVICE)
            l(0).WaitFor(Function(m) m.hDevice = l(0).Handle AndAlso m.dwMsg = LINEDEVSTATE AndAlso m.p1 = REINIT)
            l(0).State(hCall, IDLE)
            adp.State(hAdpCall, IDLE)
            ' In CAS mode the lost call again goes through DISCONNECTED before IDLE.
            Assert.Equal({OFFERING, DISCONNECTED, IDLE}, host.Messages.Where(Function(m) m.dwInstance = 200 AndAlso m.hDevice = hAdpCall AndAlso m.dwMsg = 2).Select(Function(m) CInt(m.p1)))

            host.Messages.Clear()
            ' The server comes back with the changed data file.
            host.Restart(sData)
            ' Within MainLoop's 30 s: 203 (index 2) removed, 204 created, the line back in service.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwMsg = 25 AndAlso m.p1 = 2, 40)
            ' A dwMsg 19 message with p1 &H40000004 follows within 5 of WaitFor's units.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwMsg = 19 AndAlso m.p1 = &H40000004, 5)
            l(0).WaitFor(Function(m) m.hDevice = l(0).Handle AndAlso m.dwMsg = LINEDEVSTATE AndAlso m.p1 = INSERVICE, 5)
            ' After reconnecting, a new external call is offered on 201 again.
            host.Server.ExternalCall("0123456", "201")
            l(0).State(l(0).NewCall(), OFFERING)
            IO.File.Delete(sData)
        End Using
    End Sub
End Class
