''' <summary>
''' Shows a borderless 150 by 70 splash box with a logo and a message label, centred on a 320 by 240
''' screen, with the mouse cursor hidden. Load lays the form out once. Paint draws a black border
''' with a shadow and a white frame round the logo, then sets gblnOkSplash so other code can tell
''' the splash has been drawn.
''' </summary>
Public Class frmSplash

    Private Const FORM_WIDTH As Integer = 150
    Private Const FORM_HEIGHT As Integer = 70

    Private Sub frmSplash_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Static sblnFirstTime As Boolean = True

        If sblnFirstTime Then

            Cursor.Hide()

            sblnFirstTime = False

            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None

            Me.BackColor = modAppLayout.gcolApplication

            Dim intIDForm_W As Integer = FORM_WIDTH
            Dim intIDForm_H As Integer = FORM_HEIGHT

            Me.Height = intIDForm_H
            Me.Width = intIDForm_W
            ' Centres the form on a 320x240 display: (240 - 70) / 2 = 85 and (320 - 150) / 2 = 85.
            Me.Top = (240 - intIDForm_H) / 2
            Me.Left = (320 - intIDForm_W) / 2

            picLogo.Image = modCe.ce_GetBitmapFromFile("\NANDFlash\ac\" & gstrNfBitmapLogo)

            ' Places the label 5 pixels above the bottom edge, centred across the form's width.
            lblMsg.Top = intIDForm_H - lblMsg.Height - 5
            lblMsg.Left = (intIDForm_W - lblMsg.Width) / 2

        End If

        System.Threading.Thread.Sleep(100)

    End Sub

    Private Sub frmSplash_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        Static sblnFirstTime As Boolean = True

        If sblnFirstTime Then
            ' Moves the cursor to 400,400, outside the 320x240 screen, before hiding it.
            Call SetCursorPos(400, 400)
            Cursor.Hide()
            sblnFirstTime = False
        End If

        Dim rectBounds As Rectangle = Me.ClientRectangle

        ' DrawRectangle covers Width+1 by Height+1 pixels, so shrinking by one keeps the right and
        ' bottom edges inside the client area.
        rectBounds.Width -= 1
        rectBounds.Height -= 1

        Dim p As New Pen(Color.Black)
        Dim g As Graphics = e.Graphics

        'Draw the outer rectangle
        g.DrawRectangle(p, rectBounds)

        'Draw the bottom shadow
        p.Color = Color.Black
        ' These lines run one pixel inside the bottom and right edges, thickening them into a
        ' shadow.
        g.DrawLine(p, rectBounds.X + 2, rectBounds.Y + rectBounds.Height - 1, rectBounds.Width - 1, rectBounds.Y + rectBounds.Height - 1)
        g.DrawLine(p, rectBounds.X + rectBounds.Width - 1, rectBounds.Y + 2, rectBounds.X + rectBounds.Width - 1, rectBounds.Y + rectBounds.Height - 1)

        ' Frame one pixel larger than the logo on every side.
        rectBounds = New Rectangle(picLogo.Left - 1, picLogo.Top - 1, picLogo.Width + 2, picLogo.Height + 2)
        p.Color = Color.White
        g.DrawRectangle(p, rectBounds)
        p.Dispose()

        gblnOkSplash = True

        System.Threading.Thread.Sleep(100)

    End Sub

    Private Sub frmSplash_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Cursor.Hide()
        System.Threading.Thread.Sleep(100)
    End Sub

End Class
