Imports System.Runtime.InteropServices
Imports System.Windows.Forms

' NOTE
' Modificando la versione 1.1 di clsEditBoxMobile.vb
' sostituire Integer.Parse(Keys) con Val(Keys)
Public Class clsTxtMobile : Inherits System.Windows.Forms.TextBox

    ''' <summary>
    ''' All ten entries are needed, one per digit 0 to 9, because the typed digit is used directly
    ''' as the index. Each entry starts with the digit itself, so cycling through a key comes back
    ''' round to the digit.
    ''' </summary>
    Private count As Integer = 0

    Public myKeys As ArrayList


    'Last time key was pressed
    Private lastTime As Integer
    'Last key pressed
    Private lastKey As Char
    'Time left key was pressed
    Private lastTimeLeft As Integer
    'Used for handling multiple chars per key 
    Private index As Integer

    ''' <summary>
    ''' Time window in milliseconds, compared against Environment.TickCount. It applies both to
    ''' multi-tap cycling and to the double Left press.
    ''' </summary>
    Private Const DELTA_MAX As Long = 550

    'Propertie's
    Dim blnNumeric As Boolean = False
    ''' <summary>
    ''' When True, multi-tap is off and each digit is inserted as typed.
    ''' </summary>
    Public Property IsNumeric() As Boolean
        Get
            Return blnNumeric
        End Get
        Set(ByVal Value As Boolean)
            blnNumeric = Value
        End Set
    End Property

    Dim blnAutotab As Boolean = False
    Public Property AutoTab() As Boolean
        Get
            Return blnAutotab
        End Get
        Set(ByVal Value As Boolean)
            blnAutotab = Value
        End Set
    End Property

    Private Sub MobileEditBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim lngSelStart As Integer
        ' A read-only box keeps the default arrow handling and does no tag jumps or deletes.
        If Me.ReadOnly Then Return

        'Hit with UP Arrow? Select previos tag
        If e.KeyCode = System.Windows.Forms.Keys.Up Then
            lngSelStart = Me.SelectionStart
            If (lngSelStart = 0) Then
                ' The first key is held down around a press and release of the second key (flag
                ' &H2 releases), so it acts as a modifier.
                Call modCe.keybd_event(&HA0, 0, 0, 0)
                Call modCe.keybd_event(&H9, 0, 0, 0)
                Call modCe.keybd_event(&H9, 0, &H2, 0)
                Call modCe.keybd_event(&HA0, 0, &H2, 0)
            End If
        End If
        'Hit with DOWN Arrow? Select next tag
        If e.KeyCode = System.Windows.Forms.Keys.Down Then
            lngSelStart = Me.SelectionStart
            If (lngSelStart = Me.TextLength) Then
                ' Fires only when the caret is already at the end, so Down first walks through the
                ' text.
                Call modCe.keybd_event(&H9, 0, 0, 0)
                Call modCe.keybd_event(&H9, 0, &H2, 0)
                Call modCe.keybd_event(&H24, 0, 0, 0)
                Call modCe.keybd_event(&H24, 0, &H2, 0)
            End If
        End If

        'Store the system's tick count for later use
        If e.KeyCode <> System.Windows.Forms.Keys.Right Then
            'Hit with LEFT Arrow? Used as backspace
            If e.KeyCode = System.Windows.Forms.Keys.Left Then
                'Look for last time we hit left arrow
                If (Me.lastTimeLeft) Then
                    'Test if the time is DELTA_MAX or less
                    If (Environment.TickCount - Me.lastTimeLeft <= DELTA_MAX) Then
                        'Left arrow hit twice within DELTA_MAX. Last Time is used to control DblClick on left arrow
                        'This is not intended to give an error on user!
                        Me.lastTimeLeft = 0
                        'Store selection
                        Me.SelectionStart = Me.SelectionStart + 1
                        ' Two Left presses within DELTA_MAX act as a backspace. Adding 1 undoes
                        ' the caret move from the first press, so the character deleted is the one
                        ' left of the caret before that press.
                        lngSelStart = Me.SelectionStart
                        ' At the start of the text there is nothing to delete.
                        If (lngSelStart > 0) Then
                            'Remove last char
                            Dim strBefore As String = Me.Text.Substring(0, lngSelStart - 1)
                            Dim strAfter As String = Me.Text.Substring(lngSelStart, Me.Text.Length - lngSelStart)
                            Me.Text = strBefore + strAfter
                            Me.SelectionStart = lngSelStart - 1
                            ' Handled stops the second Left press from moving the caret again.
                            e.Handled = True
                        End If
                    Else
                        ' At position 0 the first Left does not move the caret, so no double press starts.
                        If (Me.SelectionStart > 0) Then Me.lastTimeLeft = Environment.TickCount Else Me.lastTimeLeft = 0
                    End If
                Else
                    If (Me.SelectionStart > 0) Then Me.lastTimeLeft = Environment.TickCount Else Me.lastTimeLeft = 0
                End If
            Else
                ' Any key other than Left breaks a pending double press.
                Me.lastTimeLeft = 0
            End If
        Else
            Me.lastTimeLeft = 0
        End If
    End Sub



    Private Sub MobileEditBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        'Readonly? get away
        If Me.ReadOnly Then Return

        'Look for last time we hit a key
        Dim lngSelStart As Integer
        lngSelStart = Me.SelectionStart
        ' lastTime is set on KeyUp, so the window runs from the last release. The caret must be
        ' past position 0 because the character before it is replaced.
        If ((Environment.TickCount - Me.lastTime <= DELTA_MAX) And (blnNumeric = False) And (lngSelStart > 0) And (Me.lastKey = e.KeyChar) And (e.KeyChar >= "0") And (e.KeyChar <= "9")) Then
            If (e.KeyChar >= "0") And (e.KeyChar <= "9") Then
                'Test if the tame key as been pressed
                If (Me.lastKey = e.KeyChar) Then
                    ' Example: pressing 2 three times quickly gives "2", then "A", then "B". After
                    ' "ä" it wraps back to "2".
                    Dim intIndex As Integer = Val(e.KeyChar)
                    If (intIndex > Me.myKeys.Count) Then Exit Sub
                    Me.index = Me.index + 1
                    ' Wrapping to 0 keeps Substring(index, 1) inside the entry.
                    If (index >= Me.myKeys(intIndex).ToString().Length) Then Me.index = 0
                    lngSelStart = Me.SelectionStart
                    If (Me.Text.Length > lngSelStart) Then
                        Dim strBefore As String = Me.Text.Substring(0, lngSelStart - 1)
                        Dim strAfter As String = Me.Text.Substring(lngSelStart, Me.Text.Length - lngSelStart)
                        Me.Text = strBefore + Me.myKeys(intIndex).ToString.Substring(index, 1) + strAfter
                    Else
                        Me.Text = Me.Text.Substring(0, lngSelStart - 1) + Me.myKeys(intIndex).ToString().Substring(index, 1)
                    End If
                    Me.SelectionStart = lngSelStart
                    e.Handled = True
                End If
            End If
        Else
            'Insert de char
            lngSelStart = Me.SelectionStart
            ' When the caret is not at the end, a letter, digit or punctuation mark overwrites the
            ' character at the caret instead of inserting.
            If (lngSelStart <> Me.Text.Length) Then
                If Char.IsLetterOrDigit(e.KeyChar) Or Char.IsPunctuation(e.KeyChar) Then
                    Dim strBefore As String = Me.Text.Substring(0, lngSelStart)
                    Dim strAfter As String = Me.Text.Substring(lngSelStart + 1, Me.Text.Length - lngSelStart - 1)
                    Me.Text = strBefore + e.KeyChar + strAfter
                    Me.SelectionStart = lngSelStart + 1
                    e.Handled = True
                End If
            End If
            'Check autotab behavior
            If (blnAutotab) Then
                ' Moves on once the character in the last allowed position is typed.
                If (lngSelStart = Me.MaxLength - 1) Then
                    Call modCe.keybd_event(&H9, 0, 0, 0)
                    Call modCe.keybd_event(&H9, 0, &H2, 0)
                    Call modCe.keybd_event(&H24, 0, 0, 0)
                    Call modCe.keybd_event(&H24, 0, &H2, 0)
                End If
            End If
            ' Any non-cycling key restarts the next multi-tap at the first character.
            Me.index = 0
        End If
        'Set last key pressed
        Me.lastKey = e.KeyChar
    End Sub

    Private Sub MobileEditBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Timing the release, not the press, lets a long hold still count toward the window.
        Me.lastTime = Environment.TickCount
    End Sub

    Public Sub New()
        MyBase.New()

        myKeys = New ArrayList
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

    Private Sub MobileEditBox_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        MyBase.OnPaint(e)

    End Sub

End Class
