''' <summary>The phone side, the calls that only log, and the fixed unsupported answer.</summary>
Public Class MiscTests

    <Fact>
    Public Sub PhoneSide_HasNoDevices()
        Using host As New Host
            Dim tapi As New Tapi32
            Dim app As IntPtr = host.Alloc(8), num As IntPtr = host.Alloc(8), ver As IntPtr = host.Alloc(8), params As IntPtr = host.Alloc(32)
            ' The 7 is put there first so the read below shows the call overwrote it with 0.
            Marshal.WriteInt32(num, 7)
            Assert.Equal(0, tapi.phoneInitializeEx(app.ToInt64, 0, 0, "Tests", num.ToInt64, ver.ToInt64, params.ToInt64))
            ' The phone application handle reads 2, the same value phoneShutdown is given.
            Assert.Equal(2, Host.Int(app, 0))
            Assert.Equal(0, Host.Int(num, 0))
            Assert.Equal(&H20001, Host.Int(ver, 0))
            Assert.Equal(0, tapi.phoneShutdown(2))
        End Using
    End Sub

    <Fact>
    Public Sub LogOnlyCallsSucceed_UnsupportedIsRefused()
        Dim tapi As New Tapi32
        ' These three calls only log, yet each answers success.
        Assert.Equal(0, tapi.lineSetAppPriority(-1, False, "app.exe", 4, 1, 1))
        Assert.Equal(0, tapi.lineSetCallPrivilege(&H6001, 4))
        Assert.Equal(0, tapi.lineSetStatusMessages(&H1001, 0, 0))
        ' An unsupported function gets the same fixed refusal, whatever its name.
        Assert.Equal(&H80000049, tapi.Unsupported("lineDevSpecific"))
    End Sub
End Class
