' The updater's password prompt (key 0 in the menu), for the unit's keypad: digits go into the box,
' shown as '*'; Enter puts the code typed into modApp.CurrentPassword and closes, Esc closes leaving
' it as it was. frmMain then tells whether it is the service code.
Public Class frmPsw
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtPsw As clsEditMobile

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        ClientSize = New Size(320, 240)
        KeyPreview = True
        Dim lbl As New Label With {.Text = "Password", .Font = New Font("Courier New", 12.0!, FontStyle.Bold),
            .Location = New Point(10, 80), .Size = New Size(300, 24), .TextAlign = ContentAlignment.MiddleCenter}
        txtPsw = New clsEditMobile With {.Numeric = True, .Crypted = True, .MaxLen = 10, .Font = lbl.Font, .BackColor = Color.White,
            .Location = New Point(85, 110), .Size = New Size(150, 27)}
        Controls.Add(lbl)
        Controls.Add(txtPsw)
    End Sub

    Private Sub frmPsw_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        txtPsw.Focus()
    End Sub

    Private Sub frmPsw_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Enter Then
            CurrentPassword = txtPsw.Text
            DialogResult = DialogResult.OK
        ElseIf e.KeyCode = Keys.Escape Then
            DialogResult = DialogResult.Cancel
        End If
    End Sub
End Class
