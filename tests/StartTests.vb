''' <summary>Jobs 1 and 2: start as a TAPI application, and shut down.</summary>
Public Class StartTests

    <Fact>
    Public Sub Start_LoadsTheDevicesInShortNameOrder()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Assert.Equal(4, host.NumDevs)
            Dim caps As IntPtr = host.Alloc(400)
            Dim names As New List(Of String)
            For i As Integer = 0 To 3
                Marshal.WriteInt32(caps, 400)
                Assert.Equal(0, tapi.lineGetDevCaps(False, 1, i, &H20001, 0, caps.ToInt64))
                names.Add(Host.Text(caps, 32))
            Next
            Assert.Equal({"Alice Smith", "Bob Jones", "Carol White", "Reception"}, names)
            Assert.Equal(300, Host.Int(caps, 28))
            Assert.Equal("Unified Communications", Host.Text(caps, 12))
            Assert.Equal("Stand-in PBX 1.0", Host.Text(caps, 20))
        End Using
    End Sub

    <Fact>
    Public Sub Start_RefusedLoginReportsNoDevices()
        Using host As New Host("wrong")
            host.Start()
            Assert.Equal(0, host.NumDevs)
        End Using
    End Sub
End Class
