''' <summary>Devices administered on the server, reported to the application.</summary>
Public Class DeviceTests

    <Fact>
    Public Sub AddUpdateRemove_ReportedAsLineCreateAndRemove()
        Using host As New Host
            Dim l = host.Lines(1)
            Dim tapi = l(0).Tapi
            Dim caps As IntPtr = host.Alloc(400)
            ' The add answers encode the outcome: -1 for an empty short name, -4 for a number
            ' already in use (201), else the new device's index.
            Assert.Equal(-1, tapi.deviceAdd("", "", "Nobody"))
            Assert.Equal(-4, tapi.deviceAdd("201", "", "Again"))
            Assert.Equal(4, tapi.deviceAdd("204", "", "Dan Brown"))
            ' With four devices loaded, the new one takes index 4, and LINE_CREATE carries it as
            ' &H40000000 plus the index, so &H40000004; lineGetDevCaps accepts that same ID.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwMsg = 19 AndAlso m.p1 = &H40000004)
            Assert.Equal(0, tapi.lineGetDevCaps(False, 1, &H40000004, &H20001, 0, caps.ToInt64))
            Assert.Equal("Dan Brown", Host.Text(caps, 32))
            Assert.Equal("DE", host.Server.Devices.First(Function(d) CStr(d.Value("ShortName")) = "204").Value("ClassType"))

            ' Update answers 1 when it changes a device, 0 for an unknown number and -1 for an
            ' empty one.
            Assert.Equal(1, tapi.deviceUpdate("204", "Daniel Brown"))
            Assert.Equal(0, tapi.deviceUpdate("299", "Nobody"))
            Assert.Equal(-1, tapi.deviceUpdate("", "Nobody"))
            Assert.Equal("Daniel Brown", host.Server.Devices.First(Function(d) CStr(d.Value("ShortName")) = "204").Value("Name"))

            ' The open line of a removed device is closed; the other entries stay in place.
            Assert.Equal(1, tapi.deviceRemove("201"))
            Assert.Equal(0, tapi.deviceRemove("201"))
            ' The line on 201 was opened with instance 100, so LINE_CLOSE arrives with that
            ' instance.
            host.WaitFor(Function(m) m.hDevice = l(0).Handle AndAlso m.dwMsg = 3 AndAlso m.dwInstance = 100)
            ' LINE_REMOVE names index 0, the slot 201 held.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwMsg = 25 AndAlso m.p1 = 0)
            ' Index 0 is now a hole that gives the bad-device answer, while Reception still sits
            ' at index 3.
            Assert.Equal(&H80000002, tapi.lineGetDevCaps(False, 1, 0, &H20001, 0, caps.ToInt64))
            Assert.Equal(0, tapi.lineGetDevCaps(False, 1, 3, &H20001, 0, caps.ToInt64))
            Assert.Equal("Reception", Host.Text(caps, 32))
        End Using
    End Sub

    <Fact>
    Public Sub Add_FirstDeviceAfterAStartWithoutServer_IsIndexZero()
        Using host As New Host
            host.Restart()
            Dim tapi As Tapi32 = host.Start()
            Assert.Equal(0, host.NumDevs)
            ' The server back without devices: MainLoop connects within 30 s and lists none.
            Dim sData As String = IO.Path.GetTempFileName()
            ' Only the DEVICE; lines are dropped, so login and the other data still load.
            IO.File.WriteAllLines(sData, IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UCServer.dat")).Where(Function(s) Not s.StartsWith("DEVICE;")))
            host.Restart(sData)
            Dim entities = GetType(Tapi32).GetProperty("m_Entities", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' The 40-second limit leaves room over the 30 s reconnect; the private entity list is
            ' read by reflection.
            Assert.True(Host.Until(Function() CType(entities.GetValue(tapi), UCClient.Entities).Count = 0, 40))
            Assert.Equal(0, tapi.deviceAdd("204", "", "Dan Brown"))
            ' With no devices loaded, the added device has index 0, so LINE_CREATE carries
            ' &H40000000.
            host.WaitFor(Function(m) m.hDevice = 0 AndAlso m.dwMsg = 19 AndAlso m.p1 = &H40000000)
            IO.File.Delete(sData)
        End Using
    End Sub
End Class
