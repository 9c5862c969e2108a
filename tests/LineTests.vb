''' <summary>Open and close a line under the licence count, and the device's state.</summary>
Public Class LineTests

    <Fact>
    Public Sub Open_OneLinePerApplicationWithoutAGrant()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Dim lph As IntPtr = host.Alloc(8)
            ' Device 9 is refused as a bad device even before the one-line rule applies.
            Assert.Equal(&H80000002, tapi.lineOpen(False, 1, 9, lph.ToInt64, &H20001, 0, 0, 4, 4, 0, 0))
            Dim hLine As Integer = host.Open(tapi, 0)
            ' With a line already open on device 0, a second open in the same application is
            ' refused.
            Assert.Equal(&H8000004B, tapi.lineOpen(False, 1, 1, lph.ToInt64, &H20001, 0, 0, 4, 4, 0, 0))
            Assert.Equal(0, tapi.lineClose(hLine))
            ' Once closed, the handle is no longer valid, so a second close is refused.
            Assert.Equal(&H8000002B, tapi.lineClose(hLine))
            host.Open(tapi, 1)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceState_ReachesTheApplicationAsLineDevState()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Dim hLine As Integer = host.Open(tapi, 0)
            ' The line was opened on device 0, so Host.Open gave it instance 100.
            Dim fits = Function(p1 As Integer, p2 As Integer) Function(m As Host.Msg) m.hDevice = hLine AndAlso m.dwMsg = 8 AndAlso m.dwInstance = 100 AndAlso m.p1 = p1 AndAlso m.p2 = p2
            host.WaitFor(fits(&H40, 0))
            For Each state In {"NOMONITOR", "NOCALLS", "NOLICENSE"}
                host.Server.SetDeviceState("201", state)
            Next
            ' The three states set in order come back as &H80 with p2 1, 2 and 3 in that same
            ' order.
            host.WaitFor(fits(&H80, 1))
            host.WaitFor(fits(&H80, 2))
            host.WaitFor(fits(&H80, 3))
            ' After OFFLINE, a state the code does not know puts the line back in service.
            host.Server.SetDeviceState("201", "OFFLINE")
            host.WaitFor(fits(&H80, 0))
            ' Clearing drops the &H40 message from the open, so the wait below can only match one
            ' sent after BUSY.
            host.Messages.Clear()
            host.Server.SetDeviceState("201", "BUSY")
            host.WaitFor(fits(&H40, 0))
        End Using
    End Sub
End Class
