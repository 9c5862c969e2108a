Imports System.Drawing

''' <summary>
''' The provider's configuration dialog: the server, user and password that Init reads to connect,
''' kept in HKLM\SOFTWARE\UcTapi, the password stored encoded.
''' </summary>
Public Class frmConfig
    Inherits Form

    ''' <summary>
    ''' Full key name including the hive, the form that My.Computer.Registry.GetValue and SetValue
    ''' take.
    ''' </summary>
    Private Const RegKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi"

    Friend WithEvents txtServer As New TextBox
    Friend WithEvents txtUser As New TextBox
    Friend WithEvents txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK"}
    ''' <summary>
    ''' Only Cancel carries a DialogResult, so it closes the dialog without code; OK has none, so
    ''' its Click handler can save before closing.
    ''' </summary>
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    ''' <summary>Set when TAPI's service opens the dialog for the provider.</summary>
    Public Property TspMode As Boolean

    Public Sub New()
        Text = "UC Tapi configuration"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(330, 150)
        ' Label text and its box alternate: row i takes rows(2*i) and rows(2*i+1), 30 pixels below
        ' the row before, with the label 3 pixels lower than its box. For example, the password
        ' row puts its label at y 75 and its box at y 72.
        Dim rows() As Object = {"Server:", txtServer, "User:", txtUser, "Password:", txtPassword}
        For i As Integer = 0 To 2
            Controls.Add(New Label With {.Text = CStr(rows(2 * i)), .Location = New Point(12, 15 + 30 * i), .AutoSize = True})
            Dim box As TextBox = CType(rows(2 * i + 1), TextBox)
            box.SetBounds(100, 12 + 30 * i, 218, 23)
            Controls.Add(box)
        Next
        btnOK.SetBounds(162, 110, 75, 27)
        btnCancel.SetBounds(243, 110, 75, 27)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        AcceptButton = btnOK
        CancelButton = btnCancel

        ' GetValue gives Nothing while the key does not exist yet, and CStr turns that into an
        ' empty string, so a first run shows empty boxes.
        txtServer.Text = CStr(My.Computer.Registry.GetValue(RegKey, "Server", ""))
        txtUser.Text = CStr(My.Computer.Registry.GetValue(RegKey, "User", ""))
        ' The second argument is the same as EncodeTextAes gets in btnOK_Click; the two must stay
        ' equal for the stored password to read back.
        txtPassword.Text = Tapi32.DecodeTextAes(CStr(My.Computer.Registry.GetValue(RegKey, "Password", "")), "UC")
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        My.Computer.Registry.SetValue(RegKey, "Server", txtServer.Text)
        My.Computer.Registry.SetValue(RegKey, "User", txtUser.Text)
        My.Computer.Registry.SetValue(RegKey, "Password", Tapi32.EncodeTextAes(txtPassword.Text, "UC"))
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
