' Stand-in for the UC server's own configuration tool (UcConfig.exe), which is the server's and is
' not rebuilt here: lineConfigProvider starts it from the UcPath setting. It only opens a window
' that says what it is.

Module Program
    Sub Main()
        Dim form As New Form With {.Text = "UcConfig (stand-in)", .Width = 420, .Height = 140}
        form.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter,
            .Text = "Stand-in for the UC server's configuration tool." & vbCrLf & "The real tool is the server's and is not part of this project."})
        Application.Run(form)
    End Sub
End Module
