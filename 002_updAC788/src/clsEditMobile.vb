' A custom-drawn single-line edit control that stores its text as an array of measured character
' cells. It supports overwrite and insert, numeric-only input, masks with fixed separator
' characters, dot-masked (crypted) display, and phone-keypad entry in which repeated presses of a
' digit key cycle through that key's characters. Property setters and input handlers store a
' reason in paintMode and append it to aPaintMode, then either call DrawControl on a
' CreateGraphics surface or Invalidate so that OnPaint calls it. DrawControl edits uText for that
' reason, recomputes the scroll window, renders into bmpControl, blits the result and then places
' the caret. A timer blinks the caret by swapping two small bitmaps and commits a pending keypad
' selection after a pause; none of the layout is valid until a RESIZE pass has set ctlReady.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class clsEditMobile
    Inherits Control


    ''' <summary>
    ''' Raised by DrawControl after a character is stored or removed with Backspace or Delete,
    ''' including the first keypad press. Assigning Text does not raise it, and rejected input
    ''' leaves before the raise.
    ''' </summary>
    Public Event ValueChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Drives both the caret blink and the keypad commit timeout. DrawControl sets its interval to
    ''' 1 to force a tick at once, and the Tick handler puts the blink interval back.
    ''' </summary>
    Friend WithEvents tmr As Timer


#Region "INTERVALLI TIMER"
    ''' <summary>
    ''' Half-period of the caret blink in milliseconds; each tick toggles the caret between shown
    ''' and hidden.
    ''' </summary>
    Private Const INTERVAL_BLINK As Integer = 500
    ''' <summary>
    ''' How long a keypad selection stays pending after its key is released before the timer commits
    ''' it, and the cycling period while a digit key is held down.
    ''' </summary>
    Private Const INTERVAL_MOBILESEL As Integer = 550
    ''' <summary>
    ''' With keypad mode on, two Left releases closer together than this many milliseconds are
    ''' handled as Delete.
    ''' </summary>
    Private Const INTERVAL_MOBILE2ARROWS As Integer = 300
#End Region

#Region "PROPRIETA:PUBLIC"

    Private m_FrameColor As Color = SystemColors.WindowFrame
    Private m_blnFrame As Boolean = False
    Private m_intFrameWidth As Integer = 1 '1 pixel
    Private m_saTextAlignHor As StringAlignment = StringAlignment.Near '0
    Private m_saTextAlignVer As StringAlignment = StringAlignment.Center '1
    Private m_blnFrame3D As Boolean = False

    ''' <summary>
    ''' When set, OnKeyDown handles only Up and Down (focus moves), key press and release do
    ''' nothing, and the caret never starts blinking.
    ''' </summary>
    Private m_NoEditabled As Boolean = False
    Private m_Mobile As Boolean = False
    Private m_Overwrite As Boolean = False
    Private m_Numeric As Boolean = False
    Private m_Crypted As Boolean = False
    Private m_CharMask As String = ""
    ''' <summary>
    ''' Zero means no limit, since every check tests MaxLen &gt; 0. At resize, a non-empty CharMask
    ''' overrides it with the mask length.
    ''' </summary>
    Private m_MaxLen As Integer = 0

    ''' <summary>
    ''' Assigned to ch for CRIPTED cells, but those cells take the ellipse branch in DrawControl, so
    ''' a filled dot is drawn instead; crypted cell widths come from measuring "*".
    ''' </summary>
    Private Const CHARCRYPTED As Char = "*"
#End Region

#Region "PROPERTY"

    ''' <summary>
    ''' Keypad mode also switches on blnMobile2Arrows (two quick Left releases act as Delete);
    ''' turning it off switches that rule off.
    ''' </summary>
    Public Property Mobile() As Boolean
        Get
            Return m_Mobile
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Mobile")
            m_Mobile = value
            If m_Mobile Then
                blnMobile2Arrows = True
            Else
                blnMobile2Arrows = False
            End If
        End Set
    End Property

    Public Property NoEditabled() As Boolean
        Get
            Return m_NoEditabled
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P NoEditabled")
            m_NoEditabled = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric and keypad entry exclude each other. If Mobile is already on, it is turned off,
    ''' overwrite is forced and the caret image is rebuilt in place. LAYOUT matches no edit case in
    ''' DrawControl, so the redraw below only repaints.
    ''' </summary>
    Public Property Numeric() As Boolean
        Get
            Return m_Numeric
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Numeric")
            m_Numeric = value

            If m_Numeric AndAlso m_Mobile Then
                m_Mobile = False
                m_Overwrite = True
                If ctlReady Then
                    Call CaretSetup(True)
                End If
            End If

            If m_Mobile Then
                blnMobile2Arrows = True
            End If

            If ctlReady Then
                paintMode = MODEPAINT.LAYOUT
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cell types are stored per character, so this repaint shows existing characters with the
    ''' types they already had. The new setting applies to characters set afterwards, or to all of
    ''' them when Text is assigned again.
    ''' </summary>
    Public Property Crypted() As Boolean
        Get
            Return m_Crypted
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Crypted")
            m_Crypted = value
            If ctlReady Then
                paintMode = MODEPAINT.LAYOUT
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The caret shape differs between overwrite and insert, so both caret bitmaps are recreated,
    ''' but only once a resize pass has laid the control out.
    ''' </summary>
    Public Property Overwrite() As Boolean
        Get
            Return m_Overwrite
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Overwrite")
            m_Overwrite = value
            If ctlReady Then
                Call CaretSetup(False)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Clears sText but not uText. The mask is applied on the next Text assignment, and at the next
    ''' resize it forces overwrite and sets MaxLen to the mask length.
    ''' </summary>
    Public Property CharMask() As String
        Get
            Return m_CharMask
        End Get
        Set(ByVal value As String)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P CharMask")
            m_CharMask = value
            sText = ""
        End Set
    End Property

    Public Property MaxLen() As Integer
        Get
            Return m_MaxLen
        End Get
        Set(ByVal value As Integer)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P MaxLen")
            ' Negative values are ignored and the previous limit is kept.
            If value > -1 Then
                m_MaxLen = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default indexer over the keypad table. Entry n is the character cycle for digit key n,
    ''' because OnKeyDown indexes the table with KeyCode - Keys.D0; only indexes 0 to 9 are reached
    ''' that way.
    ''' </summary>
    Default Public Property KeysMobile(ByVal Index As Integer) As String
        Get
            Return myKeys.Item(Index)
        End Get
        Set(ByVal Value As String)
            myKeys(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' The 3D frame and the plain frame below always queue their paint reason, but they redraw
    ''' immediately only after layout; before that the next OnPaint uses the new flag.
    ''' </summary>
    Public Property Frame3D() As Boolean
        Get
            Return m_blnFrame3D
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Frame3D")
            m_blnFrame3D = value
            paintMode = MODEPAINT.LAYOUT_3D
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            If ctlReady Then
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property

    Public Property Frame() As Boolean
        Get
            Return m_blnFrame
        End Get
        Set(ByVal value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Frame")
            m_blnFrame = value
            paintMode = MODEPAINT.LAYOUT_FRAME
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            If ctlReady Then
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The frame width is also subtracted twice from the edit area in the resize pass, so the edit
    ''' width and height change only at the next RESIZE.
    ''' </summary>
    Public Property FrameWidth() As Integer
        Get
            Return m_intFrameWidth
        End Get
        Set(ByVal value As Integer)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P FrameWidth")
            m_intFrameWidth = value
            paintMode = MODEPAINT.LAYOUT_FRAMEWIDTH
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            If ctlReady Then
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property

    Public Property FrameColor() As Color
        Get
            Return m_FrameColor
        End Get
        Set(ByVal value As Color)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P FrameColor")
            m_FrameColor = value
            paintMode = MODEPAINT.LAYOUT_FRAMECOL
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            If ctlReady Then
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Concatenates every cell except the last one, which is the terminator slot that holds only an
    ''' x position.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Dim i As Integer
            Dim strString As String = ""
            For i = 0 To uText.Length - 2
                strString += uText(i).ch
            Next
            Return strString
        End Get
        Set(ByVal value As String)
            sText = value
            Dim i As Integer
            Dim n As Integer
            ' Applies the mask position by position: separator characters overwrite whatever is at
            ' that index, and positions past the end are padded from the mask. Example: mask
            ' "__/__" with "1234" gives "12/4" at index 2 (the '3' is lost) and then "12/4_".
            If m_CharMask <> "" Then
                For i = 0 To m_CharMask.Length - 1
                    If i <= sText.Length - 1 Then
                        If IsCharMask(m_CharMask(i)) Then
                            If sText(i) <> m_CharMask(i) Then
                                sText = sText.Remove(i, 1)
                                sText = sText.Insert(i, m_CharMask(i))
                            End If
                        End If
                    Else
                        sText += m_CharMask(i)
                    End If

                Next
            End If
            ' Null or empty text leaves n at 0, so uText holds only the terminator cell.
            n = 0
            If sText <> Nothing Then
                n = sText.Length
            End If
            ' ReDim clears every cell, so only ch is filled here; widths, types and positions come
            ' from SetChar in the VALUECHANGED pass.
            ReDim uText(n)
            If n > 0 Then
                For i = 0 To uText.Length - 2
                    uText(i).ch = sText(i)
                Next
            End If
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnValueChanged")
            ' If this is set before the first layout, OnPaint finds VALUECHANGED in the pending
            ' list and uses it in place of the later RESIZE, so the text is measured once the
            ' control is sized.
            paintMode = MODEPAINT.VALUECHANGED
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            If ctlReady Then
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End Set
    End Property
#End Region


#Region "ENUMX:PRIVATE"
    ''' <summary>
    ''' The edit action chosen by DrawControl's first switch. The second switch uses it to adjust
    ''' the scroll start bText, and the final step uses its direction to skip LOCKED cells.
    ''' </summary>
    Private Enum eMODEEDIT As Integer
        none
        SETTEXT
        SETTEXTMOBILE
        OVERWRITE
        INSERT
        BACKSPACE
        DELETE
        RIGHT
        LEFT
        HOME
        END_
        POS
    End Enum

    ''' <summary>
    ''' The reason for a repaint, kept in paintMode and appended to aPaintMode. DrawControl's first
    ''' switch reads paintMode, and altPaintMode is checked only for RESIZE.
    ''' </summary>
    Private Enum MODEPAINT As Integer  'Some common values
        none
        RESIZE
        LAYOUT
        LAYOUT_FRAME
        LAYOUT_3D
        LAYOUT_FRAMEWIDTH
        LAYOUT_FRAMECOL
        FOCUS
        LOSTFOCUS
        VALUECHANGED 'TESTO
        KEYDOWN
        KEYPRESS
        KEYUP
        CLICKCARET
        CARET
        MOBILESELECT
        MOBILESELECTCHANGE
        MOBILESET
        MOBILESET_NOSPOSTAMENTO
    End Enum

    ''' <summary>
    ''' Decides how a cell is measured and drawn: EDITABLE in ForeColor; LOCKED in dim gray and
    ''' skipped by the caret; CRIPTED as a dot; SELECTED in white on black while a keypad choice is
    ''' pending.
    ''' </summary>
    Private Enum eCHARTYPE As Integer
        none
        EDITABLE 'carattere editabile normale
        LOCKED 'carattere non editabile i.p. numerico (punto, virgola etc)
        CRIPTED 's/n normale
        SELECTED ' selezionato su tastiera telefonica
    End Enum

    ''' <summary>
    ''' sKey stays DOWN from a KeyDown until the next KeyUp, so a second KeyDown in that state is
    ''' recognised as auto-repeat.
    ''' </summary>
    Private Enum eSTATUSKEY As Integer
        none
        DOWN
        UP
    End Enum


#End Region


#Region "TYPEDEF:PRIVATE"
    ''' <summary>
    ''' One character cell, with x relative to m_TextLeft, y as the top, and w and h as the measured
    ''' size. The array always ends with one extra terminator cell whose x gives the caret position
    ''' after the last laid-out character.
    ''' </summary>
    Private Structure UDT_TEXT 'fine con ch=chr(0)
        Public ch As Char
        Public type As eCHARTYPE
        Public chsel As Char
        Public x As Integer
        Public y As Integer
        Public w As Integer
        Public h As Integer
    End Structure
#End Region

#Region "ENUM:PUBLIC"
    Public Enum eMODEDBG As Integer
        EVENTIPROPRIETA
        SCROLLING
    End Enum
#End Region


#Region "VAR:PRIVATE"
    '                    STATEMACHINEKEYS
    Private sKey As eSTATUSKEY = eSTATUSKEY.none
    ''' <summary>
    ''' The last key handled at release. eKeyPrec, tUp and tiUp keep the previous key, the tick of
    ''' the last release and the milliseconds between the last two releases.
    ''' </summary>
    Private eKey As Keys
    Private eChar As Char
    Private eMouseX As Integer
    Private eMouseY As Integer
    Private eKeyPrec As Keys
    Private eCharPrec As Char
    Private tUp As Integer
    Private tiUp As Integer = -1

    ''' <summary>
    ''' The caret index iText runs from 0 to uText.Length - 1, where the top value means after the
    ''' last character. bText is the first visible cell, and nText is the visible cell count from
    ''' the last layout.
    ''' </summary>
    Private uText() As UDT_TEXT
    Private iText As Integer
    Private bText As Integer
    Private nText As Integer
    ''' <summary>
    ''' The raw text from the Text setter after mask merging; the VALUECHANGED pass rebuilds the
    ''' cells from it.
    ''' </summary>
    Private sText As String

    '                    CONTROL INFO PER PAINT
    Private xEdit As Integer
    ''' <summary>
    ''' The edit area and the status strip to its right, computed in the resize pass. Example: Width
    ''' 100, Height 24, frame 1 gives xEdit 7, wEdit 86, yEdit 2, hEdit 20 and xStatus 94.
    ''' </summary>
    Private yEdit As Integer
    Private wEdit As Integer
    Private hEdit As Integer
    ''' <summary>
    ''' The size of "*" in the control font; it is used as the cell width when a keypad character is
    ''' committed while Crypted is on.
    ''' </summary>
    Private wCharCrypted As Size
    Private xStatus As Integer
    Private yStatus As Integer
    Private wStatus As Integer
    Private hStatus As Integer
    ''' <summary>
    ''' blnEditOutDx means the last layout stopped because a cell reached the right edge;
    ''' blnEditOutSx means bText &gt; 0. Each one draws an arrow triangle at its edge.
    ''' </summary>
    Private blnEditOutDx As Boolean = False
    Private blnEditOutSx As Boolean = False

    '                   SCROLLING KEYS
    Private mText As eMODEEDIT

    '                   PAINT & PROPRIETY
    Private paintMode As MODEPAINT = MODEPAINT.none  'Track the current mode
    ''' <summary>
    ''' Paint reasons recorded since the last OnPaint, with idxPM as the last used index. OnPaint
    ''' sets idxPM back to -1, so the next append shrinks the array to that one element.
    ''' </summary>
    Private aPaintMode() As MODEPAINT
    Private idxPM As Integer = -1
    ''' <summary>
    ''' m_TextBase is the gap under the text, and m_TextLeft is the x offset of cell 0; ResetCtrl
    ''' restores both, and a mask pulls m_TextLeft in to the frame.
    ''' </summary>
    Private m_TextBase As Integer = 2
    Private m_TextLeft As Integer = 7
    ''' <summary>
    ''' blnCaret is true while the control is focused and editable. blnCaretOnOff true means the
    ''' next DrawCaret shows bmpC; false means the caret is on screen and the next call paints bmpM
    ''' back.
    ''' </summary>
    Private blnCaret As Boolean = False
    Private blnCaretOnOff As Boolean = False
    ''' <summary>
    ''' intCaretLeftSaved is the caret x where bmpM was captured. blnCaretNewBackground forces a new
    ''' capture after a full redraw, since the pixels under the caret may have changed.
    ''' </summary>
    Private intCaretLeftSaved As Integer = 0
    Private blnCaretNewBackground As Boolean = True
    Private m_CaretTop As Integer                'Caret top-left corner y
    Private m_CaretLeft As Integer               'Caret top-left corner x
    Private m_CaretWidth As Integer = 0          'Caret width
    Private m_CaretHeight As Integer             'Caret height
    ''' <summary>
    ''' Set only at the end of the resize pass in DrawControl. Setters skip direct drawing until
    ''' then because the edit geometry and the caret bitmaps do not exist yet.
    ''' </summary>
    Private ctlReady As Boolean = False
    ''' <summary>
    ''' bmpC is the caret image and bmpM is the screen area saved from under it; both are
    ''' m_CaretWidth by m_CaretHeight.
    ''' </summary>
    Private bmpC As Bitmap
    Private bmpM As Bitmap

    '                   MOBILEKEYS
    Private tDown As Integer = -1
    ''' <summary>
    ''' The character currently offered by the keypad cycle; tDown is the tick of the last press or
    ''' commit, and it times the pending window.
    ''' </summary>
    Private chMobileSel As Char = Chr(0)
    ''' <summary>
    ''' Start is set when a digit press begins or changes a selection, and the matching KeyUp clears
    ''' it and sets On. On means a selection is pending, so the timer or an arrow key may commit it.
    ''' </summary>
    Private blnMobileSelectedStart As Boolean = False
    Private blnMobileSelectedOn As Boolean = False
    ''' <summary>
    ''' Enables the rule in DrawControl that turns two quick Left releases into Delete.
    ''' </summary>
    Private blnMobile2Arrows As Boolean = False
    ''' <summary>
    ''' One string per digit key, in key order; the default table begins each string with the digit
    ''' itself.
    ''' </summary>
    Private myKeys As System.Collections.ArrayList
    ''' <summary>
    ''' iKeys is the digit being cycled, iKeysPrec is the digit of the pending selection (-1 when
    ''' none), and iiKeys is the position inside that key's string.
    ''' </summary>
    Private iKeys As Integer
    Private iKeysPrec As Integer = -1
    Private iKeysLength As Integer
    Private iiKeys As Integer
    Private iiKeysLength As Integer

    '                   DBG
    Private brColorBlue As New SolidBrush(Color.Blue)
    Private brColorBlack As New SolidBrush(Color.Black)
    Private brColorRed As New SolidBrush(Color.Red)
    Private brColorLightGray As New SolidBrush(Color.LightGray)
    Private brColorDimGray As New SolidBrush(Color.DimGray)
    Private brColorWhite As New SolidBrush(Color.White)
    Private peColorBlue As New Pen(Color.Blue)
    Private peColorWhite As New Pen(Color.White)
    Private peColorBlack As New Pen(Color.Black)
    Private modedbg As eMODEDBG = eMODEDBG.EVENTIPROPRIETA
    Private col As Color
    Private aDbg() As DBGPAINTS
    Private idxDbg As Integer = -1
#End Region


#Region "VAR:PRIVATE:BITMAPCONTROL"
    ''' <summary>
    ''' An off-screen image sized to the client area in OnResize. Each full redraw renders into it
    ''' and copies it to the screen with one DrawImage; grControl is a short-lived window surface
    ''' for direct draws.
    ''' </summary>
    Private bmpControl As Bitmap
    Private grBmpControl As Graphics
    Private grControl As Graphics
#End Region

#Region "INIT"

    ''' <summary>
    ''' Returns input, scroll and keypad state to defaults on every RESIZE pass; the characters in
    ''' uText are kept. It clears ctlReady, which the same pass sets again once layout is rebuilt.
    ''' </summary>
    Private Sub ResetCtrl()
        sKey = eSTATUSKEY.none
        m_TextBase = 2 'l'altezza dell'edit va reinizializzata dopo il resize ecc
        m_TextLeft = 7
        m_CaretWidth = 0
        ctlReady = False
        tiUp = -1
        blnEditOutDx = False
        blnEditOutSx = False
        tDown = -1
        chMobileSel = Chr(0)
        blnMobileSelectedStart = False
        blnMobileSelectedOn = False

        idxDbg = -1
        eKeyPrec = -1
        iKeys = 0
        iKeysPrec = -1
        iiKeys = 0
    End Sub
    ''' <summary>
    ''' With the default setKeys of -1 the keypad table gets the ten standard digit entries.
    ''' </summary>
    Public Sub New(Optional setKeys As Integer = -1)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "New")
        tmr = New Timer()
        tmr.Interval = INTERVAL_BLINK
        tmr.Enabled = False

        Select Case setKeys
            Case -1
                myKeys = New System.Collections.ArrayList()
                myKeys.Add("0 ;:_!?*#")
                myKeys.Add("1.,@-+()")
                myKeys.Add("2abcABCäÄ")
                myKeys.Add("3defDEF")
                myKeys.Add("4ghiGHI")
                myKeys.Add("5jklJKL")
                myKeys.Add("6mnoMNOöÖ")
                myKeys.Add("7pqrsPQRSß")
                myKeys.Add("8tuvTUVüÜ")
                myKeys.Add("9wxyzWXYZ")
        End Select

        iKeys = 0
        iiKeys = 0
        iKeysLength = myKeys.ToArray.Length
        iiKeysLength = myKeys.Item(iKeys).ToString.Length

        ' The control starts with only the terminator cell, so Text reads empty and the caret sits
        ' at index 0.
        ReDim uText(0)
        iText = 0
        bText = 0
        mText = eMODEEDIT.SETTEXT
    End Sub
#End Region

#Region "Ctrl_EVENTI"

    ''' <summary>
    ''' The backing bitmap must match the new client size. RESIZE is queued so that the next OnPaint
    ''' finds it and passes it to DrawControl, which rebuilds the layout.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnResize")
        If bmpControl IsNot Nothing Then bmpControl.Dispose()
        bmpControl = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
        paintMode = MODEPAINT.RESIZE
        idxPM += 1
        ReDim Preserve aPaintMode(idxPM)
        aPaintMode(idxPM) = paintMode
        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        Application.DoEvents()
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnGotFocus")

        ' OnPaint replaces a pending CARET with FOCUS, so gaining focus causes a full redraw with
        ' BackColor (unfocused controls get a light gray background).
        paintMode = MODEPAINT.FOCUS
        idxPM += 1
        ReDim Preserve aPaintMode(idxPM)
        aPaintMode(idxPM) = paintMode
        MyBase.OnGotFocus(e)
        Invalidate()
        If m_NoEditabled Then
            Exit Sub
        End If
        ' The caret starts in its visible phase and blinking begins; a non-editable control stops
        ' before this and shows no caret.
        blnCaret = True
        blnCaretOnOff = True
        tmr.Enabled = True
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnLostFocus")
        ' The timer stops first so that no blink tick paints after focus has left; the full redraw
        ' that follows uses the gray background.
        tmr.Enabled = False
        MyBase.OnLostFocus(e)
        blnCaret = False
        blnCaretOnOff = False
        paintMode = MODEPAINT.LOSTFOCUS
        idxPM += 1
        ReDim Preserve aPaintMode(idxPM)
        aPaintMode(idxPM) = paintMode
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnMouseDown")
        ' The first click only takes focus. A click while focused places the caret at once through
        ' CLICKCARET, which moves the caret without a full redraw.
        If e.Button = MouseButtons.Left Then
            If Not Focused Then
                Capture = True
                Focus()
            Else
                eMouseX = e.X
                eMouseY = e.Y
                paintMode = MODEPAINT.CLICKCARET
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Capture = False
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnTextChanged")
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        ' The timer stays off while a key is held and is restarted at KeyUp, so no blink or keypad
        ' commit happens during a press.
        tmr.Enabled = False
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyDown")
        If m_NoEditabled AndAlso Not e.KeyCode = Keys.Up AndAlso Not e.KeyCode = Keys.Down Then
            Exit Sub
        End If
        Dim blnDownRepeated As Boolean = False
        ' A KeyDown with no KeyUp since the last one is auto-repeat. Repeated arrows queue KEYUP
        ' and Invalidate, so OnPaint moves the caret as a release would, without any other
        ' handling.
        If sKey = eSTATUSKEY.DOWN Then
            blnDownRepeated = True
            If e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left Then
                eKey = e.KeyCode
                paintMode = MODEPAINT.KEYUP
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                Invalidate()
                Exit Sub
            End If

        End If

        ' A released keypad selection is committed when an arrow is pressed. Right uses the
        ' non-advancing variant because the arrow's own KeyUp then moves one cell right; Left
        ' commits and advances.
        If m_Mobile AndAlso Not blnDownRepeated AndAlso blnMobileSelectedOn AndAlso (e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left) Then
            blnMobileSelectedOn = False
            blnMobileSelectedStart = False
            tDown = Environment.TickCount
            iKeysPrec = -1
            uText(iText).type = IIf(m_Crypted, eCHARTYPE.CRIPTED, eCHARTYPE.EDITABLE)
            uText(iText).w = IIf(m_Crypted, wCharCrypted.Width, uText(iText).w)
            paintMode = IIf(e.KeyCode = Keys.Right, MODEPAINT.MOBILESET_NOSPOSTAMENTO, MODEPAINT.MOBILESET)
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode)
            grControl.Dispose()
        End If

        ' Up and Down move focus to the previous or next control in tab order; Insert flips
        ' overwrite and redraws the caret image into the existing bitmaps.
        Select Case e.KeyCode
            Case Keys.Up
                Me.Parent.SelectNextControl(Me, False, False, True, True)
            Case Keys.Down
                Me.Parent.SelectNextControl(Me, True, False, True, True)
            Case Keys.Insert
                m_Overwrite = Not m_Overwrite
                Call CaretSetup(True)
            Case Else
                If m_Mobile Then
                    ' Once the caret index equals MaxLen, no keypad character can be added, so any
                    ' selection state is dropped and the key is ignored.
                    If m_MaxLen > 0 AndAlso m_MaxLen = iText Then
                        blnMobileSelectedStart = False
                        blnMobileSelectedOn = False
                        iKeysPrec = -1
                        Exit Sub
                    End If
                    If e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9 Then 'Numerici
                        iKeys = e.KeyCode - Keys.D0
                        If Not blnDownRepeated Then
                            tDown = Environment.TickCount
                            ' First press with nothing pending: the key string's first character
                            ' is inserted as a SELECTED cell (MOBILESELECT), and the caret stays
                            ' on that cell.
                            If iKeysPrec = -1 Then ' 1 keypress
                                blnMobileSelectedStart = True
                                iiKeys = 0
                                chMobileSel = myKeys.Item(iKeys).ToString.Substring(iiKeys, 1)
                                paintMode = MODEPAINT.MOBILESELECT
                                iKeysPrec = iKeys
                            Else
                                ' A different digit while a selection is pending commits the old
                                ' cell with MOBILESET (caret advances) and then starts a new
                                ' selection. Example: 2, 2, 3 shows '2', then 'a', then commits
                                ' 'a' and offers '3'.
                                If iKeys <> iKeysPrec Then ' 1 keypress x tasto
                                    blnMobileSelectedOn = False
                                    blnMobileSelectedStart = False

                                    uText(iText).type = IIf(m_Crypted, eCHARTYPE.CRIPTED, eCHARTYPE.EDITABLE)
                                    uText(iText).w = IIf(m_Crypted, wCharCrypted.Width, uText(iText).w)
                                    paintMode = MODEPAINT.MOBILESET
                                    idxPM += 1
                                    ReDim Preserve aPaintMode(idxPM)
                                    aPaintMode(idxPM) = paintMode
                                    grControl = CreateGraphics()
                                    DrawControl(grControl, paintMode)
                                    grControl.Dispose()
                                    blnMobileSelectedStart = True
                                    iiKeys = 0
                                    chMobileSel = myKeys.Item(iKeys).ToString.Substring(iiKeys, 1)
                                    paintMode = MODEPAINT.MOBILESELECT
                                    iKeysPrec = iKeys
                                Else 'iKeys = iKeysPrec
                                    blnMobileSelectedStart = True ' solo 1 key x +tasti
                                    iiKeys += 1
                                    If iiKeys >= myKeys.Item(iKeys).ToString.Length Then
                                        iiKeys = 0
                                    End If
                                    chMobileSel = myKeys.Item(iKeys).ToString.Substring(iiKeys, 1)
                                    paintMode = MODEPAINT.MOBILESELECTCHANGE
                                    iKeysPrec = iKeys
                                End If
                            End If
                            idxPM += 1
                            ReDim Preserve aPaintMode(idxPM)
                            aPaintMode(idxPM) = paintMode
                            grControl = CreateGraphics()
                            DrawControl(grControl, paintMode)
                            grControl.Dispose()
                        Else
                            ' The key is being held: the choice advances once every
                            ' INTERVAL_MOBILESEL milliseconds of the hold, and tDown restarts with
                            ' each step.
                            If Environment.TickCount - tDown > INTERVAL_MOBILESEL Then
                                tDown = Environment.TickCount
                                iiKeys += 1
                                If iiKeys >= myKeys.Item(iKeys).ToString.Length Then
                                    iiKeys = 0
                                End If
                                chMobileSel = myKeys.Item(iKeys).ToString.Substring(iiKeys, 1)
                                blnMobileSelectedStart = True
                                paintMode = MODEPAINT.MOBILESELECTCHANGE
                                idxPM += 1
                                ReDim Preserve aPaintMode(idxPM)
                                aPaintMode(idxPM) = paintMode
                                grControl = CreateGraphics()
                                DrawControl(grControl, paintMode)
                                grControl.Dispose()
                            End If
                        End If
                    End If
                End If
        End Select

        sKey = eSTATUSKEY.DOWN
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        If m_NoEditabled Then
            Exit Sub
        End If
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyPress " & e.KeyChar)
        eChar = e.KeyChar

        ' Backspace, Escape, Enter and Tab arrive here as characters whose codes equal those Keys
        ' values. They are ignored here; Backspace is handled at KeyUp.
        If Asc(eChar) = Keys.Back Then
            Exit Sub
        End If
        If Asc(eChar) = Keys.Escape Then
            Exit Sub
        End If
        If Asc(eChar) = Keys.Enter Then
            Exit Sub
        End If

        If Asc(eChar) = Keys.Tab Then
            Exit Sub
        End If
        Dim blnPaint As Boolean = True
        ' In keypad mode, digits are handled by OnKeyDown's cycle and must not also be typed as
        ' plain characters.
        If m_Mobile AndAlso Asc(eChar) >= Keys.D0 And Asc(eChar) <= Keys.D9 Then 'Numerici
            blnPaint = False
        End If
        If blnPaint Then
            MyBase.OnKeyPress(e)
            ' The character in eChar is inserted or written over by DrawControl's KEYPRESS case,
            ' and the control is redrawn directly.
            paintMode = MODEPAINT.KEYPRESS
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode)
            grControl.Dispose()
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        If m_NoEditabled Then
            Exit Sub
        End If


        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyUp")
        ' Tracks the previous key and the interval between releases for the double-Left rule.
        ' Example: releases at ticks 1000 and 1250 give tiUp 250, under the 300 ms limit.
        eKeyPrec = eKey
        tiUp = Environment.TickCount - tUp
        eKey = e.KeyCode
        tUp = Environment.TickCount
        Select Case e.KeyCode
            Case Keys.Up
            Case Keys.Down
            Case Else
                If m_Mobile Then
                    ' Releasing the key that just started or changed a selection leaves the edit
                    ' alone: the selection becomes pending, and the commit window is timed from
                    ' this release.
                    If blnMobileSelectedStart Then ' ho appena mandato in disp sel 1key
                        blnMobileSelectedStart = False
                        tDown = Environment.TickCount
                        blnMobileSelectedOn = True
                    Else
                        paintMode = MODEPAINT.KEYUP
                        idxPM += 1
                        ReDim Preserve aPaintMode(idxPM)
                        aPaintMode(idxPM) = paintMode
                        grControl = CreateGraphics()
                        DrawControl(grControl, paintMode)
                        grControl.Dispose()
                    End If
                Else
                    paintMode = MODEPAINT.KEYUP
                    idxPM += 1
                    ReDim Preserve aPaintMode(idxPM)
                    aPaintMode(idxPM) = paintMode
                    grControl = CreateGraphics()
                    DrawControl(grControl, paintMode)
                    grControl.Dispose()
                End If
        End Select

        ' Marks the key as released so that the next KeyDown is not taken as repeat, and restarts
        ' blinking and the commit timeout.
        sKey = eSTATUSKEY.UP
        tmr.Enabled = True
    End Sub

    ''' <summary>
    ''' Left empty because every full redraw covers the whole client area from bmpControl. An erase
    ''' here would also blank the control before CARET paints, which draw only the caret.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim i As Integer
        Dim PMaggiore As MODEPAINT = MODEPAINT.none
        ' Only the count is reset; the entries stay in the array, and the searches below still
        ' look at them.
        If idxPM > -1 Then
            For i = 0 To idxPM - 1
                DebugString(eMODEDBG.EVENTIPROPRIETA, 1, "*" & CType(aPaintMode(i), MODEPAINT).ToString)
            Next
            idxPM = -1
        End If
        ' A RESIZE anywhere in the pending list is passed on as altPaintMode, so layout is rebuilt
        ' even when later events have overwritten paintMode.
        If Array.IndexOf(aPaintMode, MODEPAINT.RESIZE) <> -1 Then
            PMaggiore = MODEPAINT.RESIZE
        End If
        ' A blink tick queued after a focus change becomes a full FOCUS redraw, and after a resize
        ' a pending text change is laid out instead.
        If paintMode = MODEPAINT.CARET Then
            If Array.IndexOf(aPaintMode, MODEPAINT.FOCUS) <> -1 Then
                paintMode = MODEPAINT.FOCUS
            End If
        End If
        If paintMode = MODEPAINT.RESIZE Then
            If Array.IndexOf(aPaintMode, MODEPAINT.VALUECHANGED) <> -1 Then
                paintMode = MODEPAINT.VALUECHANGED
            End If
        End If

        DebugString(eMODEDBG.EVENTIPROPRIETA, 1, CType(paintMode, MODEPAINT).ToString)
        ' CARET paints only toggle the caret; any other reason runs DrawControl on the paint
        ' surface.
        If paintMode = MODEPAINT.CARET Then
            DrawCaret(e.Graphics)
        Else
            DrawControl(e.Graphics, PMaggiore) ' layout modalita
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "Dispose")
        ' Releases the timer and the three bitmaps this control creates; the shared brushes and
        ' pens are left alone.
        tmr.Dispose()
        If bmpControl IsNot Nothing Then bmpControl.Dispose()
        If bmpM IsNot Nothing Then bmpM.Dispose()
        If bmpC IsNot Nothing Then bmpC.Dispose()
        myKeys.Clear()
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "PAINTCARET: PRIVATE"
    ''' <summary>
    ''' Visible phase: after a full redraw, it saves the pixels under the caret into bmpM before
    ''' drawing bmpC. Hidden phase: if the caret has not moved, bmpM is painted back; if it has
    ''' moved, it captures at the new place and draws the caret again, staying visible.
    ''' </summary>
    Private Sub DrawCaret(ByVal gr As Graphics)
        If blnCaret Then
            If blnCaretOnOff Then
                If blnCaretNewBackground Then
                    blnCaretNewBackground = False
                    intCaretLeftSaved = m_CaretLeft
                    CaretSaveBackground()
                End If
                gr.DrawImage(bmpC, m_CaretLeft, m_CaretTop)
                blnCaretOnOff = Not blnCaretOnOff
            Else
                If m_CaretLeft = intCaretLeftSaved Then
                    gr.DrawImage(bmpM, m_CaretLeft, m_CaretTop)
                    blnCaretOnOff = Not blnCaretOnOff
                Else
                    intCaretLeftSaved = m_CaretLeft
                    CaretSaveBackground()
                    gr.DrawImage(bmpC, m_CaretLeft, m_CaretTop)
                End If
            End If
        End If
    End Sub
#End Region


#Region "PAINT PARTI DEL DISEGNO (prima di drawcontrol)"
    Private Sub DrawFrame(ByRef rc As Rectangle)
        ' Shifted by half the pen width because a centred pen would otherwise draw half outside
        ' the bitmap. Example: width 2 gives X and Y of 1 and a rectangle 2 pixels smaller.
        Dim p As New Pen(m_FrameColor)
        p.Width = m_intFrameWidth
        rc.X = m_intFrameWidth / 2
        rc.Y = m_intFrameWidth / 2
        rc.Width -= m_intFrameWidth
        rc.Height -= m_intFrameWidth

        grBmpControl.DrawRectangle(p, rc)
        p.Dispose()
    End Sub

    Private Sub DrawStatus(ByRef rc As Rectangle)
        Dim i As Integer
        Dim j As Integer
        Dim p As Pen = New Pen(m_FrameColor)
        Dim pp() As Point
        Dim l As Integer
        Dim w As Integer
        Dim r As Single
        Dim b As Single

        ' Numeric mode mark: a three-point blue polyline near the middle of the status strip,
        ' going up 4 pixels and then back down-left.
        If m_Numeric Then
            ReDim pp(2)
            j = 0
            l = 2
            w = 2
            r = xStatus + wStatus / 2 + 1
            b = yStatus + hStatus / 2 - 3 * w
            r = xStatus + wStatus / 2
            b = yStatus + hStatus / 2 - 3 * w + 1
            pp(j).X = r
            pp(j).Y = b
            j = j + 1
            pp(j).X = pp(j - 1).X
            pp(j).Y = pp(j - 1).Y - 2 * w
            j = j + 1
            pp(j).X = pp(j - 1).X - l
            pp(j).Y = pp(j - 1).Y + w
            j = j + 1
            p.Width = 1
            p.Color = Color.Blue
            grBmpControl.DrawLines(p, pp)
            p.Width = 1
        End If
        ' Keypad mode mark: a five-point blue zigzag along the bottom-left of the status strip.
        If m_Mobile Then
            ReDim pp(4)
            j = 0
            l = 2
            w = 2

            r = xStatus
            r = xStatus - 1
            b = yStatus + hStatus - 1
            pp(j).X = r
            pp(j).Y = b
            j = j + 1
            pp(j).X = pp(j - 1).X
            pp(j).Y = pp(j - 1).Y - 2 * w
            j = j + 1
            pp(j).X = pp(j - 1).X + 2
            pp(j).Y = pp(j - 1).Y + 3
            j = j + 1
            pp(j).X = pp(j - 1).X + 2
            pp(j).Y = pp(j - 1).Y - 3
            j = j + 1
            pp(j).X = pp(j - 1).X
            pp(j).Y = pp(j - 1).Y + 2 * w + 1
            j = j + 1
            p.Width = 1
            p.Color = Color.Blue
            grBmpControl.DrawLines(p, pp)
            p.Width = 1
        End If

        ' Filled triangles pointing out of the edit area at 5/12 of its height show hidden text on
        ' that side. Example: xEdit 7, yEdit 2, hEdit 20 gives the points (7,10), (2,15), (7,20).
        If blnEditOutSx Then
            l = 5
            ReDim pp(2)
            j = 0
            pp(j).X = xEdit
            pp(j).Y = yEdit + 5 * hEdit / 12
            j = j + 1
            pp(j).X = pp(j - 1).X - l
            pp(j).Y = pp(j - 1).Y + l
            j = j + 1
            pp(j).X = pp(0).X
            pp(j).Y = pp(j - 1).Y + l
            p.Color = Color.Blue
            grBmpControl.FillPolygon(brColorBlue, pp)
        End If
        If blnEditOutDx Then
            l = 5
            ReDim pp(2)
            j = 0
            pp(j).X = xEdit + wEdit
            pp(j).Y = yEdit + 5 * hEdit / 12
            j = j + 1
            pp(j).X = pp(j - 1).X + l
            pp(j).Y = pp(j - 1).Y + l
            j = j + 1
            pp(j).X = pp(0).X
            pp(j).Y = pp(j - 1).Y + l
            p.Color = Color.Blue
            grBmpControl.FillPolygon(brColorBlue, pp)
        End If
        p.Dispose()
    End Sub

    ''' <summary>
    ''' A two-pixel bevel: gray top and left with black bottom and right on the outer ring, then
    ''' white top and left with gray bottom and right on the inner ring.
    ''' </summary>
    Private Sub DrawFrame3D(ByRef rc As Rectangle)
        Dim p As New Pen(m_FrameColor)
        p.Width = 1
        rc.Width -= 1
        rc.Height -= 1
        p.Color = Color.Gray
        grBmpControl.DrawLine(p, 0, 0, rc.Width, 0)
        grBmpControl.DrawLine(p, 0, 0, 0, rc.Height)
        p.Color = Color.Black
        grBmpControl.DrawLine(p, 0, rc.Height, rc.Width, rc.Height)
        grBmpControl.DrawLine(p, rc.Width, 0, rc.Width, rc.Height)
        p.Color = Color.White
        grBmpControl.DrawLine(p, 1, 1, rc.Width - 1, 1)
        grBmpControl.DrawLine(p, 1, 1, 1, rc.Height - 1)
        p.Color = Color.Gray
        grBmpControl.DrawLine(p, 1, rc.Height - 1, rc.Width - 1, rc.Height - 1)
        grBmpControl.DrawLine(p, rc.Width - 1, 1, rc.Width - 1, rc.Height - 1)
        p.Dispose()
    End Sub
#End Region

#Region "PAINT CARET"
    ''' <summary>
    ''' The caret is 3 pixels wide and fills the edit height. blnSoloCaret True redraws into the
    ''' existing bitmaps; False recreates both to the current size.
    ''' </summary>
    Private Sub CaretSetup(Optional blnSoloCaret As Boolean = False)
        Dim gr As Graphics
        Dim rc As Rectangle
        m_CaretWidth = 3
        m_CaretTop = yEdit
        m_CaretHeight = hEdit
        If Not blnSoloCaret Then
            If bmpM IsNot Nothing Then bmpM.Dispose()
            If bmpC IsNot Nothing Then bmpC.Dispose()
            bmpM = New Bitmap(m_CaretWidth, m_CaretHeight, Imaging.PixelFormat.Format24bppRgb)
            bmpC = New Bitmap(m_CaretWidth, m_CaretHeight, Imaging.PixelFormat.Format24bppRgb)
        End If
        gr = Graphics.FromImage(bmpC)
        rc = New Rectangle(0, 0, m_CaretWidth, m_CaretHeight)
        Using br As New SolidBrush(BackColor)
            gr.FillRectangle(br, rc)
        End Using
        ' The overwrite caret is a blue box with a white inner line, and the insert caret is two
        ' blue vertical lines; both sit on a BackColor fill.
        If m_Overwrite Then
            rc.Width -= 1
            rc.Height -= 1
            gr.DrawRectangle(peColorBlue, rc)
            gr.DrawLine(peColorWhite, 1, 1, 1, m_CaretHeight - 2)
        Else
            gr.DrawLine(peColorBlue, 0, 0, 0, m_CaretHeight)
            gr.DrawLine(peColorBlue, 2, 0, 2, m_CaretHeight)
        End If
        gr.Dispose()
    End Sub

    Private Sub CaretSaveBackground()
        ' Before the first resize pass there is no bitmap to fill, so nothing is captured.
        If IsNothing(bmpM) Then
            Exit Sub
        End If
        Dim gr As Graphics
        Dim grScreen As Graphics
        Dim hdcDest As IntPtr
        Dim hdcSrc As IntPtr


        gr = Graphics.FromImage(bmpM)
        hdcDest = gr.GetHdc

        grScreen = CreateGraphics()

        hdcSrc = grScreen.GetHdc

        ' Copies the caret-sized window pixels at the caret position into bmpM; it must run before
        ' bmpC is drawn there, or the caret itself would be saved.
        BitBlt(hdcDest, 0, 0, m_CaretWidth, m_CaretHeight, hdcSrc, m_CaretLeft, m_CaretTop, SRCCOPY)

        grScreen.ReleaseHdc(hdcSrc)
        gr.ReleaseHdc(hdcDest)
        grScreen.Dispose()

        gr.Dispose()
    End Sub

#End Region

#Region "PAINT CARATTERI st"
    ''' <summary>
    ''' Measures with MeasureString and rounds both sides to whole pixels with CInt, which rounds
    ''' halves to even.
    ''' </summary>
    Private Function MeasureDisplayStringWidthHeight _
        (ByVal gr As Graphics, _
         ByVal text As String, _
         ByVal f As Font) As Size
        Dim sz As Size
        Dim sizeF As SizeF
        sizeF = New SizeF
        sizeF = gr.MeasureString(text, f)
        sz.Height = CInt(sizeF.Height)
        sz.Width = CInt(sizeF.Width)
        Return sz
    End Function

    ''' <summary>
    ''' Fills one cell's character, type and size. EDITABLE cells turn into CRIPTED while Crypted is
    ''' on, and crypted cells are measured as "*" so every dot has the same width.
    ''' </summary>
    Private Sub SetChar(ByVal g As Graphics, ByVal i As Integer, ch As Char, ByVal type As eCHARTYPE)
        Dim sz As Size
        Select Case type
            Case eCHARTYPE.CRIPTED
                sz = MeasureDisplayStringWidthHeight(g, "*", Font)
            Case eCHARTYPE.EDITABLE
                If m_Crypted Then
                    sz = MeasureDisplayStringWidthHeight(g, "*", Font)
                    type = eCHARTYPE.CRIPTED
                Else
                    sz = MeasureDisplayStringWidthHeight(g, ch, Font)
                End If
            Case eCHARTYPE.LOCKED
                sz = MeasureDisplayStringWidthHeight(g, ch, Font)
            Case eCHARTYPE.SELECTED
                sz = MeasureDisplayStringWidthHeight(g, ch, Font)
        End Select
        uText(i).ch = ch
        uText(i).type = type
        uText(i).w = sz.Width
        uText(i).h = sz.Height

        ' Bottom-aligns the cell m_TextBase pixels above the control bottom. Example: Height 24,
        ' base 2, h 16 gives y = 6.
        uText(i).y = Height - m_TextBase - uText(i).h
    End Sub

    ''' <summary>
    ''' Lays out cells from bText onward at x = 0, 8, 16 ... and counts those whose right edge stays
    ''' under wEdit. Example: 8-pixel cells with wEdit 86 fit ten (ending at 80); the eleventh ends
    ''' at 88 and sets isOut.
    ''' </summary>
    Private Sub RicalcolaCaratteriInEdit(ByVal g As Graphics, ByRef n As Integer, ByRef isOut As Boolean)
        isOut = False
        n = 0

        Dim i As Integer
        Dim x As Integer = 0
        For i = bText To uText.Length - 2
            uText(i).x = x
            x = uText(i).x + uText(i).w
            If x < wEdit Then
                n += 1
            Else
                isOut = True 'carattere i out
                Exit For
            End If
        Next i
        ' The terminator x becomes the running right edge, which includes the overflowing cell
        ' when the loop stopped early; cells before bText keep their old x.
        uText(uText.Length - 1).x = x  'il terminatore part0 sempre da w0

    End Sub

    ''' <summary>
    ''' Sums the widths of cells bText to iText - 1 without moving them; isOut means those cells,
    ''' ending at the caret, reach or pass wEdit.
    ''' </summary>
    Private Sub ComputaCaratteriInEditIndietro(ByRef n As Integer, ByRef isOut As Boolean)
        isOut = False
        n = 0

        Dim i As Integer
        Dim x As Integer = 0
        For i = iText - 1 To bText Step -1
            x += uText(i).w
            n += 1
        Next i

        If x < wEdit Then
        Else
            isOut = True
        End If
    End Sub

    ''' <summary>
    ''' Only these separator characters are fixed in a mask; every other mask character is a
    ''' placeholder that typing replaces.
    ''' </summary>
    Private Function IsCharMask(ByVal ch As Char) As Boolean
        Dim bln As Boolean = False
        Select Case ch
            Case ","
                bln = True
            Case "."
                bln = True
            Case "-"
                bln = True
            Case ":"
                bln = True
            Case "/", "\"
                bln = True
        End Select
        IsCharMask = bln
    End Function
#End Region

#Region "PAINT DRAWCONTROL (BITMAP CONTROL IMAGE)"

    Private Sub DrawControl(ByVal gr As Graphics, ByVal altPaintMode As MODEPAINT)
        Dim sf As New StringFormat
        '                      RESET & INIT
        Dim i As Integer
        Dim j As Integer
        ' The resize pass rebuilds all geometry and the caret bitmaps and puts the caret and
        ' scroll back to 0. A mask forces overwrite and MaxLen, and Numeric turns keypad mode off,
        ' before ctlReady is set.
        If paintMode = MODEPAINT.RESIZE Or altPaintMode = MODEPAINT.RESIZE Then
            Call ResetCtrl()
            If m_CharMask <> "" Then
                m_TextLeft = m_intFrameWidth + 1
            End If
            wStatus = 5
            wEdit = Width - m_TextLeft - wStatus - 2 * m_intFrameWidth
            hEdit = Height - m_TextBase - 2 * m_intFrameWidth
            xEdit = m_TextLeft
            yEdit = Height - m_TextBase - hEdit
            Call CaretSetup()
            xStatus = xEdit + wEdit + 1
            yStatus = yEdit
            hStatus = hEdit
            wCharCrypted = MeasureDisplayStringWidthHeight(gr, "*", Font)
            iText = 0
            bText = 0
            uText(0).x = 0
            blnEditOutDx = False
            tUp = Environment.TickCount
            If m_Mobile Then
                blnMobile2Arrows = True
            End If
            If m_CharMask <> "" Then
                m_Overwrite = True
                m_MaxLen = m_CharMask.Length
                iText = 0
                Call CaretSetup(True)
            End If
            If m_Numeric AndAlso m_Mobile Then
                m_Mobile = False
                m_Overwrite = True
                Call CaretSetup(True)
            End If

            ctlReady = True
        End If

        Dim bln As Boolean
        mText = eMODEEDIT.none
        Dim blnNoBara As Boolean = False
        ' blnLayout stays true unless the action only moves the caret within the visible cells; in
        ' that case only the caret is redrawn.
        Dim blnLayout As Boolean = True
        Select Case paintMode
            Case MODEPAINT.VALUECHANGED
                mText = eMODEEDIT.SETTEXT
                Dim typeChar As eCHARTYPE = eCHARTYPE.EDITABLE

                ' Every cell is rebuilt from sText, with mask separators locked and crypted cells
                ' marked, and the caret is first put at the end.
                iText = uText.Length - 1
                bText = 0
                blnEditOutDx = False

                For i = 0 To uText.Length - 2 ' uText(uText.Length -1) has only a x value terminal
                    typeChar = eCHARTYPE.EDITABLE
                    If m_CharMask <> "" Then
                        If IsCharMask(uText(i).ch) Then
                            bln = True
                            typeChar = eCHARTYPE.LOCKED
                        End If
                    End If
                    typeChar = IIf(m_Crypted, eCHARTYPE.CRIPTED, typeChar)
                    If sText <> Nothing Then
                        SetChar(gr, i, sText(i), typeChar)
                    End If
                Next
                ' With a mask or in overwrite mode the caret starts at the first cell; otherwise
                ' it stays after the last one.
                If m_CharMask <> "" Then
                    iText = 0 'dopo mask optzerooo
                End If
                If m_Overwrite Then
                    iText = 0 'dopo mask optzerooo
                End If
            Case MODEPAINT.CLICKCARET
                mText = eMODEEDIT.POS
                blnLayout = False
                ' Takes the first cell from bText whose left x lies right of the click, so
                ' clicking on a character puts the caret after it. Example: x values 0, 8, 16 and
                ' a click 13 pixels into the edit give index 2.
                If uText.Length - 1 > 0 Then
                    iText = uText.Length - 1
                    For j = bText To uText.Length - 1
                        If eMouseX - m_TextLeft < uText(j).x Then
                            bln = True
                            iText = j
                            Exit For
                        End If
                    Next j
                End If
            Case MODEPAINT.KEYUP
                '                             aggiusto i tasti
                If blnMobile2Arrows AndAlso eKey = Keys.Left AndAlso eKeyPrec = Keys.Left AndAlso tiUp < INTERVAL_MOBILE2ARROWS AndAlso paintMode <> MODEPAINT.MOBILESELECTCHANGE Then
                    ' The double-Left rule applies to two Left releases within
                    ' INTERVAL_MOBILE2ARROWS milliseconds while blnMobile2Arrows is set.
                    eKey = Keys.Delete
                End If


                Select Case eKey
                    Case Keys.Left
                        If iText <= 0 Then
                            Exit Sub
                        End If
                        mText = eMODEEDIT.LEFT
                        iText -= 1
                        ' Only reaching the first visible cell while scrolled triggers a full
                        ' layout, which the LEFT case uses to scroll one cell back.
                        If iText = bText And bText > 0 Then
                            DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)
                        Else
                            blnLayout = False
                        End If
                    Case Keys.Right
                        mText = eMODEEDIT.RIGHT
                        If iText >= uText.Length - 1 Then
                            Exit Sub
                        End If
                        ' A full layout is needed only when the text overflows on the right and
                        ' the caret is leaving the last visible cell.
                        If blnEditOutDx AndAlso iText - bText = nText Then
                            '                             spingo fuori 
                            iText += 1
                            DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)
                        Else
                            iText += 1
                            blnLayout = False
                        End If
                    Case Keys.Back
                        If iText <= 0 Then
                            Exit Sub
                        End If

                        mText = eMODEEDIT.BACKSPACE
                        ' A LOCKED cell in front of the caret is stepped over first; if no cell
                        ' would remain to erase, the key is ignored.
                        If uText(iText - 1).type = eCHARTYPE.LOCKED Then
                            If iText - 2 < 0 Then
                                Exit Sub
                            End If
                            iText -= 1
                        End If

                        ' With a mask the length never changes: the cell gets its placeholder back
                        ' from the mask. Without one, cells from the caret through the terminator
                        ' shift left by one and the array shrinks.
                        If m_CharMask <> "" Then
                            uText(iText - 1).ch = m_CharMask(iText - 1)
                            iText -= 1
                        Else
                            ' Example: "abc" with the caret at 2 becomes "ac" with the caret at 1.
                            For i = iText To uText.Length - 1
                                uText(i - 1) = uText(i)
                            Next

                            iText -= 1
                            ReDim Preserve uText(uText.Length - 1 - 1)
                        End If
                        RaiseEvent ValueChanged(Me, EventArgs.Empty)
                    Case Keys.Delete
                        If iText >= uText.Length - 1 Then 'carattere finale
                            Exit Sub
                        End If

                        mText = eMODEEDIT.DELETE
                        ' Without a mask, later cells shift left over the caret cell; with one,
                        ' the cell gets its mask placeholder back and the caret stays.
                        If m_CharMask = "" Then

                            For i = iText To uText.Length - 2
                                uText(i) = uText(i + 1)
                            Next
                            ReDim Preserve uText(uText.Length - 1 - 1)
                        Else
                            uText(iText).ch = m_CharMask(iText)
                        End If
                        RaiseEvent ValueChanged(Me, EventArgs.Empty)
                    Case Keys.Home
                        If iText = 0 Then
                            Exit Sub
                        End If
                        mText = eMODEEDIT.HOME
                    Case Keys.End
                        If iText >= uText.Length - 1 Then 'carattere finale
                            Exit Sub
                        End If
                        mText = eMODEEDIT.END_
                End Select
            ' No cell is edited here; the caller has already reset the cell type, and after
            ' drawing MOBILESET moves the caret past the committed cell.
            Case MODEPAINT.MOBILESET, MODEPAINT.MOBILESET_NOSPOSTAMENTO  'MOBILESETALTERNATIVI
                mText = eMODEEDIT.SETTEXTMOBILE
            Case MODEPAINT.MOBILESELECTCHANGE
                mText = eMODEEDIT.SETTEXTMOBILE
                eChar = chMobileSel
                ' Replaces the pending cell in place with the next keypad choice, still SELECTED.
                SetChar(gr, iText, eChar, eCHARTYPE.SELECTED)
            Case MODEPAINT.KEYPRESS, MODEPAINT.MOBILESELECT
                ' blnNoBara means the buffer already holds MaxLen characters, so nothing may be
                ' appended.
                If m_MaxLen > 0 And uText.Length - 1 = m_MaxLen Then
                    blnNoBara = True
                End If
                If m_Numeric Then
                    ' Anything other than a digit, +, -, . or , flashes the control red for 200
                    ' ms; the full redraw that follows paints over the flash.
                    If Not Char.IsNumber(eChar) Then
                        If Not eChar = "+" And Not eChar = "-" And Not eChar = "." And Not eChar = "," Then
                            gr.FillRectangle(brColorRed, ClientRectangle)
                            System.Threading.Thread.Sleep(200)
                            mText = eMODEEDIT.none
                            Exit Select
                        End If
                    End If
                End If
                Dim typeChar As eCHARTYPE = eCHARTYPE.EDITABLE
                ' A keypad selection is inserted like a typed character but with the chosen
                ' character and the SELECTED type.
                If paintMode = MODEPAINT.MOBILESELECT Then
                    typeChar = eCHARTYPE.SELECTED
                    eChar = chMobileSel
                End If

                ' Overwrite replaces the cell under the caret and leaves the length alone; only at
                ' the terminator does it append, which is where MaxLen is enforced.
                If m_Overwrite Then 'overwrite or append
                    If iText = uText.Length - 1 Then ' at the end 
                        If blnNoBara Then
                            gr.FillRectangle(brColorRed, ClientRectangle)
                            System.Threading.Thread.Sleep(200)
                            mText = eMODEEDIT.none
                            Exit Select
                        End If
                        ' Appending fills the terminator cell and then grows the array to add a
                        ' new terminator.
                        mText = eMODEEDIT.SETTEXT
                        SetChar(gr, iText, eChar, typeChar)
                        iText += 1
                        ReDim Preserve uText(iText)
                    Else 
                        mText = eMODEEDIT.OVERWRITE
                        SetChar(gr, iText, eChar, typeChar)
                        iText += 1
                    End If
                Else 
                    If iText = uText.Length - 1 Then ' at the end
                        If blnNoBara Then
                            gr.FillRectangle(brColorRed, ClientRectangle)
                            System.Threading.Thread.Sleep(200)
                            mText = eMODEEDIT.none
                            Exit Select
                        End If
                        mText = eMODEEDIT.SETTEXT
                        SetChar(gr, iText, eChar, typeChar)
                        iText += 1
                        ReDim Preserve uText(iText)
                    Else  'INSERT IN AN ALREADY ALLOCATED AND NOT FULL BUFFER
                        mText = eMODEEDIT.INSERT
                        ' The array grows by one and cells shift right from the end down to the
                        ' caret, copying backwards so each cell is copied before it is
                        ' overwritten.
                        ReDim Preserve uText(uText.Length)
                        For i = uText.Length - 2 To iText Step -1 ' in overlapped retro
                            uText(i + 1) = uText(i)
                        Next
                        SetChar(gr, iText, eChar, typeChar)
                        iText += 1
                        ' At MaxLen the array is trimmed again, so the character pushed into the
                        ' terminator slot drops out of Text. Example: limit 3, "abc", inserting x
                        ' at 1 gives "axb".
                        If blnNoBara Then 'break isert
                            ReDim Preserve uText(uText.Length - 1 - 1) ' 1 di incr fisso...
                        End If
                    End If
                End If
                ' Reached only when a character was stored, since rejected input leaves through
                ' Exit Select.
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Select

        ' Full redraw: background, frames, scroll update, visible cells and status marks are drawn
        ' into bmpControl, which is then copied to the target surface.
        If blnLayout Then
            '                              Painting 
            grBmpControl = Graphics.FromImage(bmpControl)
            Dim rcBmp As Rectangle = Me.ClientRectangle
            Dim brBack As New SolidBrush(BackColor)
            grBmpControl.FillRectangle(IIf(Focused, brBack, brColorLightGray), rcBmp)
            brBack.Dispose()
            If m_blnFrame Then
                DrawFrame(rcBmp)
            End If
            If m_blnFrame3D Then
                DrawFrame3D(rcBmp)
                rcBmp.Y = -1
            End If
            sf.Alignment = m_saTextAlignHor
            sf.LineAlignment = m_saTextAlignVer
            blnEditOutSx = False

            Select Case mText

                Case eMODEEDIT.none

                Case eMODEEDIT.OVERWRITE 'immediate back
                    ' When a character goes past the last visible cell, the view jumps by half a
                    ' screen, plus one if the caret is still ahead. Example: nText 10, bText 0,
                    ' iText 11 gives bText 5 and then 6.
                    If blnEditOutDx AndAlso iText - 1 - bText = nText Then
                        bText += nText / 2
                        If bText < iText Then
                            bText += 1
                        End If
                    End If

                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                ' Scrolls right one cell at a time until nothing overflows, which shows the tail.
                ' Example: twelve 8-pixel cells with wEdit 86 end with bText 2.
                Case eMODEEDIT.SETTEXT, eMODEEDIT.SETTEXTMOBILE
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                    Do While blnEditOutDx
                        bText += 1
                        Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)
                    Loop

                Case eMODEEDIT.INSERT
                    ' Same half-screen jump as overwrite, applied when an insert pushes the caret
                    ' past the last visible cell.
                    If blnEditOutDx AndAlso iText - 1 - bText = nText Then
                        bText += nText / 2
                        'condizione solita 
                        If bText < iText Then
                            bText += 1
                        End If
                    End If
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                Case eMODEEDIT.LEFT
                    ' Reached only when the caret has moved onto the first visible cell while
                    ' scrolled, so the view shifts one cell left.
                    bText -= 1
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                Case eMODEEDIT.RIGHT
                    ' Moves the start right until the cells from bText up to the caret fit, then
                    ' lays them out.
                    bText += 1
                    Call ComputaCaratteriInEditIndietro(nText, blnEditOutDx)
                    Do While blnEditOutDx
                        bText += 1
                        Call ComputaCaratteriInEditIndietro(nText, blnEditOutDx)
                    Loop
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                Case eMODEEDIT.BACKSPACE
                    ' Scrolls back one cell when the caret has erased back to the first visible
                    ' cell.
                    If iText = bText And bText <> 0 Then
                        bText -= 1
                    End If
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                Case eMODEEDIT.DELETE
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                Case eMODEEDIT.HOME
                    iText = 0
                    bText = 0
                    Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                    DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)

                Case eMODEEDIT.END_
                    ' Walks the start back from the end until the cells before the caret overflow,
                    ' then steps forward once. Example: twenty 8-pixel cells with wEdit 86 give
                    ' bText 10 and nText 10.
                    iText = uText.Length - 1
                    bText = iText
                    Do
                        bText -= 1
                        Call ComputaCaratteriInEditIndietro(nText, blnEditOutDx)
                    Loop Until blnEditOutDx Or bText = 0
                    If bText <> 0 Then
                        bText += 1
                        nText -= 1
                    End If
                    If blnEditOutDx Then
                        If bText = 0 Then bText += 1
                        Call RicalcolaCaratteriInEdit(gr, nText, blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & iText & ");[" & bText & "," & nText & "];" & blnEditOutDx)
                    End If

            End Select
            ' Any scrolled start shows the left overflow arrow in DrawStatus.
            If bText > 0 Then
                blnEditOutSx = True
            End If

            ' Draws only the cells bText to bText + nText - 1; with nText 0 (empty text, or before
            ' the first layout) nothing is drawn.
            If uText.Length > 0 And nText > 0 Then 'all'inizializzazione
                Dim brFore As New SolidBrush(ForeColor)
                For i = bText To bText + nText - 1
                    Dim rid As Rectangle = New Rectangle(m_TextLeft + uText(i).x, uText(i).y, uText(i).w, uText(i).h)
                    Dim ch As Char = uText(i).ch
                    Dim x As Single = m_TextLeft + uText(i).x
                    Dim y As Single = uText(i).y
                    Dim br As Brush

                    Select Case uText(i).type
                        Case eCHARTYPE.EDITABLE
                            br = brFore
                        Case eCHARTYPE.LOCKED
                            br = brColorDimGray
                        Case eCHARTYPE.CRIPTED
                            ch = CHARCRYPTED
                            br = brFore
                        ' A selected cell gets a black box and white text shifted one pixel right.
                        Case eCHARTYPE.SELECTED
                            br = brColorWhite
                            rid.Width = rid.Width
                            x += 1
                            grBmpControl.FillRectangle(brColorBlack, rid)
                        Case Else
                            br = Nothing
                    End Select
                    If uText(i).type <> eCHARTYPE.CRIPTED Then
                        grBmpControl.DrawString(ch, Font, br, x, y)
                    Else

                        ' A crypted cell is a dot with a diameter two pixels under the cell width,
                        ' placed near the bottom of the cell.
                        Dim recc As Rectangle
                        recc.X = rid.X + 1
                        recc.Y = rid.Y + rid.Height - m_TextBase - rid.Width
                        recc.Height = rid.Width - 2
                        recc.Width = rid.Width - 2
                        grBmpControl.FillEllipse(br, recc)
                    End If
                Next i
                brFore.Dispose()
            End If
            Call DrawStatus(rcBmp)

            gr.DrawImage(bmpControl, 0, 0)

            grBmpControl.Dispose()
            ' The redraw has erased the caret and maybe changed what lies under it, so the next
            ' blink recaptures the background and shows the caret.
            blnCaretNewBackground = True ' dopo il repaint deve cambiare background perchè puo' averlo cambiato
            blnCaretOnOff = True 'per il repaint
        Else
            blnCaretNewBackground = True
            ' A caret-only move erases the visible caret at its old place; this has to happen
            ' before m_CaretLeft is updated below.
            If Not blnCaretOnOff Then
                gr.DrawImage(bmpM, m_CaretLeft, m_CaretTop)
                blnCaretOnOff = True
            End If
        End If

        ' MOBILESET commits the cell under the caret and steps past it; MOBILESELECT steps back so
        ' the caret stays on the inserted selection.
        If paintMode = MODEPAINT.MOBILESET Then
            iText += 1
        End If

        If paintMode = MODEPAINT.MOBILESELECT Then
            iText -= 1
        End If


        ' The caret never rests on a separator: backward actions step left (or right at index 0),
        ' forward ones step right. Example: with mask "__/__", after typing the second digit the
        ' caret moves from index 2 to 3.
        If uText(iText).type = eCHARTYPE.LOCKED Then
            Select Case mText
                Case eMODEEDIT.BACKSPACE, eMODEEDIT.LEFT, eMODEEDIT.END_, eMODEEDIT.POS
                    If iText > 0 Then
                        iText -= 1
                    Else
                        iText += 1
                    End If
                Case eMODEEDIT.SETTEXTMOBILE, _
                     eMODEEDIT.OVERWRITE, _
                     eMODEEDIT.INSERT, _
                     eMODEEDIT.RIGHT, _
                     eMODEEDIT.HOME
                    If iText < uText.Length - 1 Then
                        iText += 1
                    End If
            End Select
        End If

        ' The cell x values come from the last layout, so this tracks the scroll as well.
        m_CaretLeft = m_TextLeft + uText(iText).x

        ' A 1 ms interval makes the next tick come almost at once, so the caret appears at its new
        ' place without waiting a full blink.
        Me.tmr.Interval = 1
    End Sub
    Private Sub tmr_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr.Tick
        ' Puts back the blink rate after DrawControl's immediate-tick setting.
        If Me.tmr.Interval <> INTERVAL_BLINK Then
            Me.tmr.Interval = INTERVAL_BLINK
        End If
        If blnMobileSelectedOn Then
            ' Once the caret index equals MaxLen, the pending selection is dropped without being
            ' committed.
            If m_MaxLen > 0 AndAlso m_MaxLen = iText Then
                blnMobileSelectedOn = False
                iKeysPrec = -1
                Exit Sub
            End If
            ' After INTERVAL_MOBILESEL ms with no new press, the pending cell gets its normal type
            ' and MOBILESET moves the caret past it; an empty buffer holding only the terminator
            ' is skipped.
            If Environment.TickCount - tDown > INTERVAL_MOBILESEL Then
                iKeysPrec = -1
                blnMobileSelectedOn = False
                If uText.Length > 1 Then
                    uText(iText).type = IIf(m_Crypted, eCHARTYPE.CRIPTED, eCHARTYPE.EDITABLE)
                    uText(iText).w = IIf(m_Crypted, wCharCrypted.Width, uText(iText).w)
                    paintMode = MODEPAINT.MOBILESET
                    idxPM += 1
                    ReDim Preserve aPaintMode(idxPM)
                    aPaintMode(idxPM) = paintMode
                    grControl = CreateGraphics()
                    DrawControl(grControl, paintMode)
                    grControl.Dispose()
                End If
            End If
        Else
            ' With no selection pending, each tick queues CARET and invalidates, and OnPaint
            ' toggles the caret through DrawCaret.
            If blnCaret Then
                paintMode = MODEPAINT.CARET
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                Invalidate()
            End If
        End If

    End Sub

#End Region

#Region "DBG"

    ''' <summary>
    ''' Record type for the aDbg entries.
    ''' </summary>
    Private Structure DBGPAINTS
        Public p As MODEPAINT
        Public col As Color
        Public R As Byte
        Public G As Byte
        Public B As Byte
    End Structure

    ''' <summary>
    ''' Has an empty body, so every DebugString call in the control has no effect.
    ''' </summary>
    Private Sub DebugString(quale As eMODEDBG, dove As Integer, strMsg As String)

    End Sub


#End Region
End Class
