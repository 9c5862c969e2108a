''' <summary>Configure, with the built-in dialog or with the server's own tool.</summary>
Public Class ConfigTests

    ''' <summary>Opens lineConfigDialog; once the form shows, fill is called on it from its own loop.</summary>
    Private Shared Sub WithDialog(fill As Action(Of frmConfig))
        ' A Windows Forms timer ticks on the thread running the dialog's message loop, so fill can
        ' touch the form while lineConfigDialog has not yet returned.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' The timer keeps polling the open forms until a frmConfig
                                   ' shows up.
                                   Dim form As frmConfig = Windows.Forms.Application.OpenForms.OfType(Of frmConfig).FirstOrDefault
                                   If form Is Nothing Then Return
                                   ' The timer is stopped before fill runs, so a later tick cannot
                                   ' fill the form a second time.
                                   timer.Stop()
                                   fill(form)
                               End Sub
        timer.Start()
        ' lineConfigDialog returns 0 after the dialog closes, whether it was closed by Cancel or
        ' by OK.
        Assert.Equal(0, New Tapi32().lineConfigDialog(False, 0, 0, "tapi/line"))
    End Sub

    <Fact>
    Public Sub Dialog_StoresTheSettingsTheNextStartUses()
        ' Host is built with the password "wrong", which the dialog shows next to the user "tapi".
        Using host As New Host("wrong")
            Dim shown As String = Nothing
            WithDialog(Sub(form)
                           shown = form.txtServer.Text & " " & form.txtUser.Text & " " & form.txtPassword.Text
                           form.txtServer.Text = "nowhere"
                           ' Cancel discards the "nowhere" server, and the second dialog then
                           ' saves only the new password.
                           form.btnCancel.PerformClick()
                       End Sub)
            Assert.Equal("localhost:" & host.Server.Port & " tapi wrong", shown)
            WithDialog(Sub(form)
                           form.txtPassword.Text = "secret"
                           form.btnOK.PerformClick()
                       End Sub)
            ' The stored Password value differs from the text typed in.
            Assert.NotEqual("secret", Microsoft.Win32.Registry.GetValue(Host.Key, "Password", ""))
            ' Starting again with the saved settings reaches the server and finds its 4 devices.
            host.Start()
            Assert.Equal(4, host.NumDevs)
        End Using
    End Sub

    <Fact>
    Public Sub UcPath_StartsTheServersTool()
        Using host As New Host
            ' UcPath names the test's base directory, where lineConfigProvider is to find
            ' UcConfig.exe.
            Microsoft.Win32.Registry.SetValue(Host.Key, "UcPath", AppDomain.CurrentDomain.BaseDirectory)
            Assert.Equal(0, New Tapi32().lineConfigProvider(0, 1))
            Dim tool As Process = Nothing
            ' The search reads each process's /proc command line, passing 10 as the limit to
            ' Until.
            Host.Until(Function()
                           tool = Process.GetProcesses.FirstOrDefault(Function(p) IO.File.Exists("/proc/" & p.Id & "/cmdline") AndAlso
                                                                          IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("UcConfig.exe"))
                           Return tool IsNot Nothing
                       End Function, 10)
            Assert.NotNull(tool)
            ' The tool is killed so it does not outlive the test.
            tool.Kill()
        End Using
    End Sub
End Class
