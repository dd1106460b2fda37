''' <summary>
''' Provides two mobile-style controls. clsPicMobile can paint its Image with one key color dropped
''' out over the parent's background. clsTxtMobile turns a TextBox into a phone-keypad editor. KeyUp
''' stamps lastTime and KeyPress checks the next press against it, so repeating a digit within
''' DELTA_MAX milliseconds cycles through that digit's myKeys entry. KeyDown tracks lastTimeLeft so
''' that two quick Left presses delete a character.
''' </summary>
Public Class clsPicMobile
    Inherits PictureBox

    Private m_ColorTransparent As Color
    Private m_Transparent As Boolean = False

    Public Sub New()
        ' Defaults nach dem Aufruf des Designers festlegen
        m_Transparent = False
    End Sub

    Public Property Transparent() As Boolean
        Get
            Return m_Transparent
        End Get
        Set(ByVal Value As Boolean)
            m_Transparent = Value
            Me.Invalidate()
        End Set
    End Property

    Public Property ColorTransparent() As Color
        Get
            Return m_ColorTransparent
        End Get
        Set(ByVal Value As Color)
            m_ColorTransparent = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' In transparent mode the client area is first filled with the parent's BackColor. The image's
    ''' top-left Width by Height pixels are then drawn unscaled, skipping every pixel equal to
    ''' ColorTransparent so the parent's color shows there.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim brush As SolidBrush
        Dim rect As Rectangle
        Dim ia As System.Drawing.Imaging.ImageAttributes
        Dim emptyColor As Color

        If m_Transparent = False Then

            MyBase.OnPaint(e)

        Else

            brush = New SolidBrush(emptyColor)
            ia = New System.Drawing.Imaging.ImageAttributes()
            rect = New Rectangle(0, 0, Width, Height)

            ' Einfärben
            brush.Color = Me.Parent.BackColor
            e.Graphics.FillRectangle(brush, rect)

            ' Transparente Farbe
            ia.SetColorKey(m_ColorTransparent, m_ColorTransparent)

            If Image IsNot Nothing Then
                e.Graphics.DrawImage(Image, rect, 0, 0, Width, Height, GraphicsUnit.Pixel, ia)
            End If
            brush.Dispose()
            ia.Dispose()

        End If
    End Sub

End Class

Partial Public Class clsTxtMobile
    Inherits TextBox

    Dim count As Integer = 0
    ''' <summary>
    ''' Entry n begins with digit n, followed by the characters that repeated presses of n cycle
    ''' through.
    ''' </summary>
    Public myKeys As Collections.ArrayList
    Private lastTime As Integer
    Private lastKey As Char
    ''' <summary>
    ''' TickCount of a first Left press that is waiting for a possible second one; zero means none
    ''' is pending.
    ''' </summary>
    Private lastTimeLeft As Integer
    ''' <summary>
    ''' Position inside the current myKeys entry; zero is the digit itself.
    ''' </summary>
    Private index As Integer
    Const DELTA_MAX As Long = 550
    Private blnNumeric As Boolean = False
    Private blnAutotab As Boolean = False

    Public Property IsNumeric() As Boolean
        Get
            Return blnNumeric
        End Get
        Set(ByVal Value As Boolean)
            blnNumeric = Value
        End Set
    End Property

    Public Property AutoTab() As Boolean
        Get
            Return blnAutotab
        End Get
        Set(ByVal Value As Boolean)
            blnAutotab = Value
        End Set
    End Property

    Private Sub MobileEditBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim currentPos As Integer
        Dim part1, part2 As String

        If Me.ReadOnly Then Exit Sub

        ' Up acts only at the start of the text and Down only at its end; elsewhere the arrows
        ' move the cursor normally.
        If e.KeyCode = Keys.Up Then
            currentPos = SelectionStart
            If currentPos = 0 Then
                SendKey(KEY_SHIFTBACKTAB)
            End If
        End If

        If e.KeyCode = Keys.Down Then
            currentPos = SelectionStart
            If currentPos = Me.TextLength Then
                SendKey(KEY_TAB)
            End If
        End If

        'rechte pfeiltaste bei autotab
        If (e.KeyCode = Keys.Right) Then
            ' Right clears a pending first Left, so Left, Right, Left does not delete.
            lastTimeLeft = 0
            Exit Sub
        End If

        If (e.KeyCode = Keys.Left) Then
            ' rechte pfeiltaste ( löschen )
            If lastTimeLeft Then
                ' The unhandled first Left has already moved the cursor, so it is moved back one
                ' and the character before it is removed. For example, with text abc and the
                ' cursor at 3, the first Left leaves the cursor at 2. A quick second Left restores
                ' 3, deletes c and leaves ab with the cursor at 2.
                If (System.Environment.TickCount - lastTimeLeft) <= DELTA_MAX Then
                    lastTimeLeft = 0
                    Me.SelectionStart = Me.SelectionStart + 1
                    currentPos = Me.SelectionStart
                    If currentPos > 0 Then
                        part1 = Me.Text.Substring(0, currentPos - 1)
                        part2 = Me.Text.Substring(currentPos, Me.Text.Length - currentPos)
                        Me.Text = part1 + part2
                        Me.SelectionStart = currentPos - 1
                        e.Handled = True
                        Exit Sub
                    End If
                Else
                    If SelectionStart > 0 Then lastTimeLeft = System.Environment.TickCount Else lastTimeLeft = 0
                End If
            Else
                If SelectionStart > 0 Then lastTimeLeft = System.Environment.TickCount Else lastTimeLeft = 0
            End If
            Exit Sub
        End If
        lastTimeLeft = 0
    End Sub


    Private Sub MobileEditBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim currentPos As Integer
        Dim part1, part2 As String
        Dim newKey As Integer
        If Me.ReadOnly Then Exit Sub


        'aktuelle cursorposition festhalten
        currentPos = SelectionStart

        ' Multi-tap needs the same digit again within DELTA_MAX of the last release, numeric mode
        ' off, and a character before the cursor to replace.
        If (System.Environment.TickCount - lastTime) <= DELTA_MAX And Not blnNumeric And currentPos > 0 And lastKey = e.KeyChar And e.KeyChar >= "0" And e.KeyChar <= "9" Then
            If e.KeyChar >= "0" And e.KeyChar <= "9" Then

                If lastKey = e.KeyChar Then

                    newKey = Val(e.KeyChar)
                    If newKey > myKeys.Count Then
                        Exit Sub
                    End If
                    ' Cycles and wraps: after typing 2, further quick presses give A, B, C, a, b,
                    ' c, Ä, ä, then 2 again once index reaches 9.
                    index = index + 1
                    If index >= myKeys(newKey).ToString.Length Then
                        index = 0
                    End If


                    currentPos = SelectionStart
                    ' Replaces the character just left of the cursor, which the previous press
                    ' typed, with the next one in the cycle; text after the cursor is kept.
                    If Me.Text.Length > currentPos Then
                        part1 = Me.Text.Substring(0, currentPos - 1)
                        part2 = Me.Text.Substring(currentPos, Me.Text.Length - currentPos)

                        Me.Text = part1 + myKeys(newKey).ToString.Substring(index, 1) + part2
                    Else
                        part1 = Me.Text.Substring(0, currentPos - 1)
                        Me.Text = part1 + myKeys(newKey).ToString.Substring(index, 1)
                    End If
                    Me.SelectionStart = currentPos
                    e.Handled = True
                End If
            End If
        Else
            currentPos = SelectionStart
            ' Outside multi-tap, letters, digits and punctuation typed before the end overwrite
            ' the character at the cursor. For example, text abc with the cursor at 1 and typing x
            ' gives axc with the cursor at 2. At the end of the text the TextBox inserts normally.
            If currentPos <> Me.Text.Length Then
                If Char.IsLetterOrDigit(e.KeyChar) Or Char.IsPunctuation(e.KeyChar) Then
                    part1 = Me.Text.Substring(0, currentPos)
                    part2 = Me.Text.Substring((currentPos + 1), Me.Text.Length - currentPos - 1)

                    Me.Text = part1 & e.KeyChar & part2
                    Me.SelectionStart = currentPos + 1
                    e.Handled = True
                End If
            End If

            If blnAutotab Then
                ' With MaxLength 5 this fires when the key lands at position 4.
                If currentPos = Me.MaxLength - 1 Then
                    SendKey(KEY_TAB)
                End If
            End If
            ' A non-repeat key restarts the next cycle at the digit.
            index = 0
        End If

        lastKey = e.KeyChar
    End Sub

    Private Sub MobileEditBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' The multi-tap window runs from this release to the next key press.
        lastTime = System.Environment.TickCount
    End Sub

    Public Sub New()

        myKeys = New System.Collections.ArrayList
        myKeys.Add("0 ;:_!?*#")
        myKeys.Add("1.,@-+()")
        myKeys.Add("2ABCabcÄä")
        myKeys.Add("3DEFdef")
        myKeys.Add("4GHIghi")
        myKeys.Add("5JKLjkl")
        myKeys.Add("6MNOmnoÖö")
        myKeys.Add("7PQRSpqrsß")
        myKeys.Add("8TUVtuvÜü")
        myKeys.Add("9WXYZwxyz")

        Me.ReadOnly = False
    End Sub

    Private Sub MobileEditBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        MyBase.OnPaint(e)
    End Sub
End Class
