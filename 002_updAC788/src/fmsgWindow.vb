' The updater's message window (frmMain makes one when it loads). The updater handles no window
' message: each one goes to the base window procedure. It sets no Text, so it is never taken for the
' server's window ("SubClass Server AC788"), which the app finds by its title.
Public Class fmsgWindow
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    Public Sub New(ByVal f As frmMain)
    End Sub
End Class
