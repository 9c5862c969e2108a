''' <summary>Start as a TAPI application, and shut down.</summary>
Public Class StartTests

    <Fact>
    Public Sub Start_LoadsTheDevicesInShortNameOrder()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Assert.Equal(4, host.NumDevs)
            Dim caps As IntPtr = host.Alloc(400)
            Dim names As New List(Of String)
            ' Each pass rewrites dwTotalSize, so every call starts from the full 400-byte buffer.
            For i As Integer = 0 To 3
                Marshal.WriteInt32(caps, 400)
                Assert.Equal(0, tapi.lineGetDevCaps(False, 1, i, &H20001, 0, caps.ToInt64))
                names.Add(Host.Text(caps, 32))
            Next
            ' The order follows the short names 201, 202, 203, 300, not the display names.
            Assert.Equal({"Alice Smith", "Bob Jones", "Carol White", "Reception"}, names)
            ' After the loop the buffer holds device 3, and its value at offset 28 equals its
            ' short number, 300.
            Assert.Equal(300, Host.Int(caps, 28))
            Assert.Equal("Unified Communications", Host.Text(caps, 12))
            ' Offsets 12 and 20 hold the provider and switch strings.
            Assert.Equal("Stand-in PBX 1.0", Host.Text(caps, 20))
        End Using
    End Sub

    <Fact>
    Public Sub Start_RefusedLoginReportsNoDevices()
        Using host As New Host("wrong")
            host.Start()
            ' A wrong password refuses the login, yet Start still succeeds and reports zero
            ' devices.
            Assert.Equal(0, host.NumDevs)
        End Using
    End Sub

    <Fact>
    Public Sub SpecialMode_FromTheAppNameOrTheSpecialSetting()
        ' The mode is entered two ways: the application name CAS with no setting, and the name
        ' Tests with Special set to ADP.
        For Each pair In {({"CAS", ""}), ({"Tests", "ADP"})}
            Using host As New Host
                If pair(1) <> "" Then Microsoft.Win32.Registry.SetValue(Host.Key, "Special", pair(1))
                Dim tapi As Tapi32 = host.Start(pair(0))
                ' ADP takes no lines (DA) and names a device by its number.
                Assert.Equal(3, host.NumDevs)
                Dim caps As IntPtr = host.Alloc(400)
                ' The display name is the short number 201, not the person's name.
                tapi.lineGetDevCaps(False, 1, 0, &H20001, 0, caps.ToInt64)
                Assert.Equal("201", Host.Text(caps, 32))
                Assert.Equal(&HF0010C, Host.Int(caps, 236))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Versions_AreFixed()
        Dim tapi As New Tapi32
        Dim ver As IntPtr = Marshal.AllocHGlobal(24)
        ' The offered range &H10004 to &H30000 still settles on &H20001, and the extension ID is
        ' written from ver+8, so its last value is at offset 20.
        Assert.Equal(0, tapi.lineNegotiateAPIVersion(1, 0, &H10004, &H30000, ver.ToInt64, ver.ToInt64 + 8))
        Assert.Equal(&H20001, Marshal.ReadInt32(ver))
        Assert.Equal(4, Marshal.ReadInt32(ver, 20))
        Assert.Equal(0, tapi.lineNegotiateTSPIVersion(0, &H10004, &H30000, ver.ToInt64))
        Assert.Equal(&H20001, Marshal.ReadInt32(ver))
        Marshal.FreeHGlobal(ver)
    End Sub
End Class
