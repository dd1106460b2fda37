' Builds the screens of the app from fixed pools of pre-made controls, shows the message box,
' input box and progress bar on fMain, paints small status graphics onto the shared gGra surface,
' and formats measured values for display in metric or imperial units. app_CreateCtls runs once to
' fill the pools and load the keypad and message-box bitmaps. Each page then calls app_InitCtls,
' sets gCtl.Ctl(id).Text, and calls app_LayoutAndSetCtl once per id; that routine takes the next
' free pool slot through app_AddCtl and records it in gCtl. app_TogliControlli later takes the
' tagged controls off a form and detaches their click handlers. When a subscriber has been added
' through app_EventLayout, app_ValVideo raises evnt_AppLayout each time the sign of an imperial
' pressure changes.
Option Explicit On
Option Infer Off

Module modAppLayout
#Region " Declaration "
    ''' <summary>
    ''' Raised only by app_ValVideo, for imperial pressure. Param1 is 5 for a positive value and 4
    ''' otherwise, and Param2 is the idDimension slot (0..4) whose sign changed.
    ''' </summary>
    Public Event evnt_AppLayout(ByVal Code As modApp.EVNT, ByVal Param1 As Integer, ByVal Param2 As Integer)

    ''' <summary>
    ''' One entry per logical control id in gCtl.Ctl. The caller sets Text before layout, and the
    ''' layout copies it into the pooled control. ctl points at that pooled control. idctlbase is
    ''' the pool index and is set only for text boxes and buttons. evnSet is True while a Click
    ''' handler is attached, which tells app_TogliControlli to detach it.
    ''' </summary>
    Public Structure UDT_CTL
        Public ctl As Control
        Public typ As CTLTYP
        Public Tag As Integer
        Public Text As String
        Public evnSet As Boolean
        Public idctlbase As Integer
    End Structure
    ''' <summary>
    ''' Per-page state. Each n* counter holds the last pool index handed out for its kind, and -1
    ''' means none is used yet. The two map arrays turn a key slot into the id of the control on
    ''' that key, with -1 meaning no control.
    ''' </summary>
    Public Structure UDT_CTLPAG
        Public nlbl As Integer
        Public npic As Integer
        Public nbtn As Integer
        Public ntxt As Integer
        Public nlblm As Integer
        ''' <summary>
        ''' Indexed by BTNVERMAP (nine slots after app_InitCtls); MapidBtnHor is indexed by
        ''' BTNHORMAP (five slots).
        ''' </summary>
        Public MapidBtnVer() As Integer
        Public MapidBtnHor() As Integer
        Public Ctl() As UDT_CTL
    End Structure

    ''' <summary>
    ''' Icon and position for the message box. quale remembers the last kind shown, so the bitmap is
    ''' swapped only when the kind changes.
    ''' </summary>
    Public Structure UDT_MSGBOX
        Public quale As MSGBOXTYP
        Public bmp As Bitmap
        Public Leftbmp As Integer
        Public Topbmp As Integer
    End Structure

    ''' <summary>
    ''' PaintTopText and the other Paint routines read this: TESTO draws the text, FONDO paints it
    ''' out with the background brush, and FONDOTESTO does both.
    ''' </summary>
    Public Enum GMODEDRAW
        TESTO
        FONDOTESTO
        FONDO
        DESC
    End Enum

    Public Enum CODCOLOR
        BLACK
        WHITE
        BLUE
        RED
        GREEN
        YELLOW
        MAGENTA
        CYAN
    End Enum


    'LAYOUT APPLICATION
    Public Enum CTLLAYOUTTYPE
        ''' <summary>
        ''' Picks a branch in the coordinate overload of app_LayoutAndSetCtl. INPUTUSER differs from
        ''' TXT only by an 11-point font and by forcing Visible. That overload has no branch for
        ''' LBLM or its aliases, so such a call lays out nothing. LBL is an alias of VAL and is laid
        ''' out as a value label.
        ''' </summary>
        VAL
        UDM
        DES
        TITLE
        MSG
        TXT
        BTNH
        BTNV
        BTNVPIC
        BTNVPICMINI
        LBLMINI
        VALMINI
        UDMMINI
        DESMINI
        INPUTUSER
        LBLM
        ' Other names the callers give: the framed-label layouts (the overload that lays out a
        ' clsLblMobile) and a plain value label.
        BTNOVAL = LBLM
        VERTVALTBND_H40 = LBLM
        LBL = VAL
    End Enum

    ''' <summary>
    ''' WAIT and AVVISO share INFO's value and CONFERMA shares ALARM's, so app_MsgBox treats them
    ''' exactly like those two. INPUT is stored only by app_InputBox.
    ''' </summary>
    Public Enum MSGBOXTYP
        none
        INFO
        ALARM
        INPUT
        WAIT = INFO
        CONFERMA = ALARM
        AVVISO = INFO
    End Enum
    Public Enum INPUTBOXTYP
        ALFANUMERIC
        NUMERIC
    End Enum


    ''' <summary>
    ''' Nine slots, F1..F9, matching the nine entries that app_InitCtls gives MapidBtnVer. A BTNV
    ''' layout passes its own id as the slot, so vertical keys must use ids 0..8.
    ''' </summary>
    Public Enum BTNVERMAP
        F1
        F2
        F3
        F4
        F5
        F6
        F7
        F8
        F9
        last
    End Enum
    ''' <summary>
    ''' Five slots, ESC..H2, matching the five entries of MapidBtnHor. last is the "no mapping"
    ''' default of app_LayoutAndSetCtl.
    ''' </summary>
    Public Enum BTNHORMAP
        ESC
        OK
        H0
        H1
        H2
        last
    End Enum

    ''' <summary>
    ''' none means no evnt_AppLayout subscriber. FIRTS means a subscriber was just added, and the
    ''' next imperial pressure in app_ValVideo clears its cached states and moves to ACTIVATED.
    ''' </summary>
    Public Enum STSEVENT
        none
        FIRTS
        ACTIVATED
    End Enum

    ''' <summary>
    ''' Says which pool a control is drawn from and which counter app_AddCtl advances.
    ''' </summary>
    Public Enum CTLTYP
        LBL
        BTN
        PIC
        TXT
        LBLM
    End Enum

    Public Enum PRESSURE
        P3_BOMBOLA
        P2_SEPARATORE
        P1_LP
        P4_none
        P5_none
        last
    End Enum

    ''' <summary>
    ''' Native GDI entry points from the Windows CE core library, used only by the two
    ''' screen-capture routines.
    ''' </summary>
    Public Declare Function BitBlt Lib "coredll.dll" ( _
       ByVal hdcDest As IntPtr, ByVal nXDest As Int32, _
       ByVal nYDest As Int32, ByVal nWidth As Int32, _
       ByVal nHeight As Int32, ByVal hdcSrc As IntPtr, _
       ByVal nXSrc As Int32, ByVal nYSrc As Int32, _
       ByVal dwRop As Int32) As Boolean
    Public Declare Function GetDC Lib "coredll.dll" _
              (ByVal hWnd As IntPtr) As IntPtr
    Public Declare Function ReleaseDC Lib "coredll.dll" _
              (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Int32

    ''' <summary>
    ''' SRCCOPY raster operation; both capture routines pass the same value as a literal.
    ''' </summary>
    Public Const SRCCOPY As UInteger = &HCC0020UI

    Public Const NFR_LOGODEFAULT As String = "default.gif"
    Public Const NFR_ALARM As String = "alarm.gif"
    Public Const NFR_INFO As String = "info.gif"
    Public Const NFR_LOGOAUTOCLIMATE As String = "autoclimate100.gif"
    Public Const NFR_MULTIMEDIA As String = "multimedia.gif"

    Public Const NF_KEYPAD As String = "keypad.bmp"

    Public gstrNfBitmapLogo As String = NFR_LOGODEFAULT
    ' The value a layout argument takes when the caller leaves it to the layout type.
    Public Const app_DEFAULT As Integer = -1
    ''' <summary>
    ''' The gbln*View flags below are set at the end of app_MsgBox, app_InputBox and app_ProgressBar
    ''' to record whether each overlay is on screen.
    ''' </summary>
    Public gblnOpenAllKeys As Boolean = False
    Public gblnScreenCapture As Boolean = False
    Public gblnInternalButton As Boolean
    Public gblnMsgBoxView As Boolean
    Public gblnInputBoxView As Boolean
    Public gblnPrgBarView As Boolean
    Public gblnBTIconVisibile As Boolean
    ''' <summary>
    ''' Mirrors fMain.pgb.Value after each app_ProgressBar call; app_InitCtls resets it to -1.
    ''' </summary>
    Public gintPrgBarVal As Integer

    ''' <summary>
    ''' app_CreateCtls compares gColBackButton with this colour to decide whether the keypad bitmaps
    ''' are recoloured or only loaded.
    ''' </summary>
    Public gcolApplication As Color = Color.PowderBlue
    ''' <summary>
    ''' Key-face and surround colours sampled from the corners of m1.gif in app_CreateCtls; they are
    ''' the "from" colours when recolouring the keypad bitmaps.
    ''' </summary>
    Public gcolBmpButton As Color
    Public gcolBmpBackButton As Color
    Public gColBackground As Color
    Public gColBackValuesUdm As Color
    Public gColForeValuesUdm As Color
    Public gColForeMenu As Color
    Public gColBackButton As Color
    Public gBmpLogo As Bitmap
    Public gBmpIXTEVIOLogo As Bitmap
    ''' <summary>
    ''' Shared drawing surface for every Paint routine here. It, gFnt and the brushes must be
    ''' assigned before any of them runs.
    ''' </summary>
    Public gGra As Graphics
    Public gFnt As Font
    Public gFntCN10 As Font
    Public gPen As Pen
    Public gBruGreen As Brush
    Public gBruBlu As Brush
    Public gBruBlack As Brush
    Public gBruBack As Brush
    Public gBruWhite As Brush
    Public gBruRed As Brush

    Public gCtl As UDT_CTLPAG
    ''' <summary>
    ''' Control pools, indexed by the counters in gCtl. An array declared (n) holds n+1 items, so a
    ''' page can use at most 16 buttons, 9 pictures, 21 labels, 11 text boxes and 11 framed labels.
    ''' </summary>
    Public gbtn(15) As Button
    Public gpic(8) As clsPicMobile
    Public glbl(20) As Label
    Public gtxt(10) As clsTxtMobile
    Public glblm(10) As clsLblMobile
    ''' <summary>
    ''' Created on demand by app_InputBox and set to Nothing when the box is closed.
    ''' </summary>
    Public txtMobInput As clsTxtMobile

    ''' <summary>
    ''' Nine keypad images, m1.gif..m9.gif. A picture key shows the image whose index equals its
    ''' pool index.
    ''' </summary>
    Public bmpKeyNum(8) As Bitmap
    Private bmpMsgboxInfo As Bitmap, bmpMsgboxAlarm As Bitmap
    ''' <summary>
    ''' NoClip lets DrawString run past its layout point; every text draw here uses it.
    ''' </summary>
    Private sfnc As New StringFormat(StringFormatFlags.NoClip)

    ''' <summary>
    ''' Bottom-row button geometry: each button is 61x27 at y 210. H1 = 5+66 = 71, H2 = 137 and H3 =
    ''' 203, and ESC at 254 ends at 315 on the 320-pixel screen.
    ''' </summary>
    Public Const GLAY_BTNW As Integer = 61
    Public Const GLAY_BTNY As Integer = 210
    Public Const GLAY_BTNH As Integer = 27
    Public Const GLAY_BTNESCX As Integer = 254
    Public Const GLAY_BTNOKX As Integer = 5
    Public Const GLAY_BTNH0 As Integer = 5
    Public Const GLAY_BTNH1 As Integer = 5 + (5 + GLAY_BTNW)
    Public Const GLAY_BTNH2 As Integer = 5 + (5 + GLAY_BTNW) * 2
    Public Const GLAY_BTNH3 As Integer = 5 + (5 + GLAY_BTNW) * 3

    ''' <summary>
    ''' Default sizes for VAL (91x23), UDM (35x16) and DES (153x23) labels.
    ''' </summary>
    Public Const GLAY_CTLH As Integer = 23
    Private Const LAY_CTLW As Integer = 91
    Public Const GLAY_CTLUH As Integer = 16
    Private Const LAY_CTLUW As Integer = 35
    Public Const GLAY_CTLDH As Integer = 23
    Private Const LAY_CTLDW As Integer = 153

    ''' <summary>
    ''' Message-box panel starts at top 110 with height 70. Its title label sits 50 px down in the
    ''' message box, while app_InputBox uses a literal 10.
    ''' </summary>
    Public Const GLAY_MSGBOXTOP As Integer = 110
    Public Const GLAY_MSGBOXH As Integer = 70
    Public Const GLAY_MSGBOX_TTITLE As Integer = 50
    Public Const GLAY_INPUTBOX_TTITLE As Integer = 10

    ''' <summary>
    ''' GXVERSION is 131. app_PaintVersion writes the literal y values 37 and 47, which equal
    ''' GYVERSION and GYVERSION1.
    ''' </summary>
    Public Const GXVERSION As Integer = 5 + 78 + 22 + 26
    Public Const GYVERSION As Integer = 37
    Public Const GYVERSION1 As Integer = 37 + 10
    Public Const GXDATA As Integer = 5
    ''' <summary>
    ''' The time is drawn 50 px from the right edge of a 320-pixel screen.
    ''' </summary>
    Public Const GXORA As Integer = 320 - 50
    Public Const GYDATAORA As Integer = 20

    Public Const GX_ASANETWORK_ORDER As Integer = 5
    Public Const GX_TARGA As Integer = 320 - 70
    Public Const GY_ASANETWORK As Integer = 10
    Public Const GY_TARGA As Integer = 20
    Public Const GY_ORDER As Integer = 20 + 5

    ''' <summary>
    ''' Positions of the wireless bars and the BT icon in the top band.
    ''' </summary>
    Public Const GXWIRELESS As Integer = 320 - 50
    Public Const GYWIRELESS As Integer = 5
    Public Const GXICONBT As Integer = 270
    Public Const GYICONBT As Integer = 5

    Public Const GX_IXTEVIO_TASK As Integer = 5
    Public Const GY_IXTEVIO As Integer = 10
    Public Const GY_IXTEVIO_TARGA As Integer = 20
    Public Const GY_IXTEVIO_JOB As Integer = 25

    ''' <summary>
    ''' Subscription state shared by app_EventLayout and the pressure branch of app_ValVideo.
    ''' </summary>
    Public gblnStsLayEvent As STSEVENT
    Public uMsgBox As UDT_MSGBOX

    Public gsngPressureSeparatorPrec As Single = -9999
    Public intXseparatore As Single = 107


#End Region

    ''' <summary>
    ''' Adds or removes the single evnt_AppLayout subscriber; only UDMPRESSIONI is handled. The
    ''' state guard ignores a second add while one subscriber is attached, and a remove when none is
    ''' attached. Setting FIRTS makes app_ValVideo forget the last reported states, so the new
    ''' subscriber hears the current sign on the next value. A remove must pass the same delegate
    ''' that was added.
    ''' </summary>
    Public Sub app_EventLayout(ByVal tipo As modApp.EVNT, ByRef responseevent As evnt_AppLayoutEventHandler, ByVal blnAddRemove As Boolean)
        Select Case tipo
            Case modApp.EVNT.UDMPRESSIONI
                If blnAddRemove Then
                    If gblnStsLayEvent = STSEVENT.none Then
                        gblnStsLayEvent = STSEVENT.FIRTS
                        AddHandler evnt_AppLayout, responseevent
                    End If
                Else
                    If gblnStsLayEvent <> STSEVENT.none Then
                        gblnStsLayEvent = STSEVENT.none
                        RemoveHandler evnt_AppLayout, responseevent
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Starts a page. The counters return to -1, so the first app_AddCtl of each kind yields index
    ''' 0. ReDim gives quanti+1 fresh entries (ids 0..quanti) and discards every previous Text, so
    ''' texts must be set after this call.
    ''' </summary>
    Public Sub app_InitCtls(ByVal quanti As Integer)
        gblnMsgBoxView = False
        gblnPrgBarView = False
        gintPrgBarVal = -1

        gCtl.nbtn = -1
        gCtl.nlbl = -1
        gCtl.npic = -1
        gCtl.ntxt = -1
        gCtl.nlblm = -1
        ReDim gCtl.MapidBtnVer(8)
        ReDim gCtl.MapidBtnHor(4)
        Dim i As Integer
        ' Every key slot starts unmapped (-1).
        For i = 0 To gCtl.MapidBtnVer.Length - 1
            gCtl.MapidBtnVer(i) = -1
        Next
        For i = 0 To gCtl.MapidBtnHor.Length - 1
            gCtl.MapidBtnHor(i) = -1
        Next
        ReDim gCtl.Ctl(quanti)
    End Sub
    ''' <summary>
    ''' Reads the typ already stored in Ctl(idx), advances that kind's counter, and returns it as
    ''' the pool index. For example, two labels then a button get label slots 0 and 1 and button
    ''' slot 0. mapH or mapV of -1 means no mapping, and maps are recorded only for BTN and LBLM.
    ''' </summary>
    Public Function app_AddCtl(ByVal idx As Integer, Optional ByVal mapH As BTNHORMAP = -1, Optional ByVal mapV As BTNVERMAP = -1) As Integer
        Dim cuanti As Integer
        Select Case gCtl.Ctl(idx).typ
            Case CTLTYP.BTN
                gCtl.nbtn += 1
                cuanti = gCtl.nbtn

                ' A later control mapped to the same slot replaces the earlier id.
                If mapH > -1 Then
                    gCtl.MapidBtnHor(CInt(mapH)) = idx
                End If
                If mapV > -1 Then
                    gCtl.MapidBtnVer(CInt(mapV)) = idx
                End If

            Case CTLTYP.TXT
                gCtl.ntxt += 1
                cuanti = gCtl.ntxt
            Case CTLTYP.LBL
                gCtl.nlbl += 1
                cuanti = gCtl.nlbl
            Case CTLTYP.PIC
                gCtl.npic += 1
                cuanti = gCtl.npic
            Case CTLTYP.LBLM
                gCtl.nlblm += 1
                cuanti = gCtl.nlblm
                If mapH > -1 Then
                    gCtl.MapidBtnHor(CInt(mapH)) = idx
                End If
                If mapV > -1 Then
                    gCtl.MapidBtnVer(CInt(mapV)) = idx
                End If
        End Select
        Return cuanti
    End Function


    ''' <summary>
    ''' Runs once, before any layout. It creates and names every pooled control, loads and recolours
    ''' the nine keypad bitmaps, and loads the two message-box icons. gColBackButton and
    ''' gColBackground must already hold their final colours.
    ''' </summary>
    Public Sub app_CreateCtls()
        Dim i As Integer
        For i = 0 To gbtn.Length - 1
            gbtn(i) = New Button
            gbtn(i).Name = "gbtn" & CStr(i)
            gbtn(i).Padding = New Padding(0, -6, 0, -6) ' Mono draws no text line taller than a control's inside (CE clips it): room for the captions of the 20 and 27 px keys
        Next i
        For i = 0 To gpic.Length - 1
            gpic(i) = New clsPicMobile
            gpic(i).Name = "gpic" & CStr(i)
        Next i
        For i = 0 To glbl.Length - 1
            glbl(i) = New Label
            glbl(i).Name = "glbl" & CStr(i)
            glbl(i).Padding = New Padding(0, 0, 0, -GLAY_CTLH) ' likewise: a line taller than the (top-aligned) label is drawn, clipped as on CE
        Next i
        For i = 0 To gtxt.Length - 1
            gtxt(i) = New clsTxtMobile
            gtxt(i).Name = "gtxt" & CStr(i)
        Next i
        For i = 0 To glblm.Length - 1
            glblm(i) = New clsLblMobile
            glblm(i).Name = "glblm" & CStr(i)
        Next i

        ' Only m1.gif is sampled: its top-left pixel is taken as the key face and its bottom-right
        ' pixel as the surround. Those two colours are then replaced in all nine images.
        bmpKeyNum(0) = ce_GetBitmap("m" & CStr(1) & ".gif")
        gcolBmpButton = bmpKeyNum(0).GetPixel(0, 0)
        gcolBmpBackButton = bmpKeyNum(0).GetPixel(bmpKeyNum(0).Width - 1, bmpKeyNum(0).Height - 1)


        For i = 0 To bmpKeyNum.Length - 1
            ' Both paths reload each file into bmpKeyNum(i), including index 0. The pixel pass
            ' runs only when the button colour differs from gcolApplication.
            If gColBackButton <> gcolApplication Then
                app_ChangeColBmp("m" & CStr(i + 1) & ".gif", bmpKeyNum(i), gcolBmpButton, gColBackButton, gcolBmpBackButton, gColBackground, True, True)
            Else
                app_ChangeColBmp("m" & CStr(i + 1) & ".gif", bmpKeyNum(i), gcolBmpButton, gColBackButton, gcolBmpBackButton, gColBackground, True, False)
            End If


        Next

        bmpMsgboxInfo = ce_GetBitmap(NFR_INFO)
        bmpMsgboxAlarm = ce_GetBitmap(NFR_ALARM)
        uMsgBox.quale = MSGBOXTYP.none
    End Sub

    ''' <summary>
    ''' With blnCaricaBitmap the file is loaded into the caller's variable, which is passed ByRef.
    ''' With blnPaint each pixel equal to colForeFrom becomes colForeTo, then the pixel is read
    ''' again and turned to colTransparentTo if it equals colTransparentFrom. If colForeTo equals
    ''' colTransparentFrom, a face pixel is therefore changed twice. The pass costs width times
    ''' height GetPixel calls.
    ''' </summary>
    Public Sub app_ChangeColBmp(ByVal strNfBitmap As String, ByRef bmp As Bitmap, ByVal colForeFrom As Color, ByVal colForeTo As Color, ByVal colTransparentFrom As Color, ByVal colTransparentTo As Color, Optional ByVal blnCaricaBitmap As Boolean = False, Optional ByVal blnPaint As Boolean = False)
        Dim x As Integer, y As Integer

        If blnCaricaBitmap Then
            bmp = ce_GetBitmap(strNfBitmap)
        End If
        If blnPaint Then
            bmp = New Bitmap(bmp) ' an indexed GIF takes no SetPixel: paint a full-colour copy
            For x = 0 To bmp.Width - 1
                For y = 0 To bmp.Height - 1
                    If bmp.GetPixel(x, y) = colForeFrom Then
                        bmp.SetPixel(x, y, colForeTo)
                    End If
                    If bmp.GetPixel(x, y) = colTransparentFrom Then
                        bmp.SetPixel(x, y, colTransparentTo)
                    End If
                Next
            Next
        End If
    End Sub

    Public Enum PROGRESSTYP
        SETUP
        AUTOINCREMENT
        AUTOTERMINATE
        VALUE
    End Enum

    ''' <summary>
    ''' With come False the bar is hidden. SETUP sets the range 0..max and the value, so val must
    ''' lie in that range. AUTOINCREMENT adds val and clamps the result: value 95, max 100, val 10
    ''' gives 100. AUTOTERMINATE jumps to the maximum and repaints at once. VALUE clamps the same
    ''' way and logs when clamping was needed.
    ''' </summary>
    Public Sub app_ProgressBar(Optional ByVal come As Boolean = False, Optional ByVal modo As PROGRESSTYP = PROGRESSTYP.SETUP, Optional ByVal val As Integer = 0, Optional ByVal max As Integer = 100)
        If Not come Then
            fMain.pgb.Visible = False
        Else
            Select Case modo
                Case PROGRESSTYP.SETUP
                    fMain.pgb.Minimum = 0
                    fMain.pgb.Maximum = max
                    fMain.pgb.Value = val
                    fMain.pgb.Visible = True
                Case PROGRESSTYP.AUTOINCREMENT
                    Dim i As Integer
                    i = fMain.pgb.Value + val
                    If i > fMain.pgb.Maximum Then
                        i = fMain.pgb.Maximum
                    End If
                    If i < fMain.pgb.Minimum Then
                        i = fMain.pgb.Minimum
                    End If
                    fMain.pgb.Value = i
                Case PROGRESSTYP.AUTOTERMINATE
                    fMain.pgb.Value = fMain.pgb.Maximum
                    fMain.pgb.Refresh()
                Case PROGRESSTYP.VALUE
                    If val > fMain.pgb.Maximum Or val < fMain.pgb.Minimum Then
                        io_DebugString("   #app : app_ProgressBar, (" & val.ToString & ") OUT OF RANGE.", False)
                    End If
                    If val > fMain.pgb.Maximum Then
                        val = fMain.pgb.Maximum
                    End If
                    If val < fMain.pgb.Minimum Then
                        val = fMain.pgb.Minimum
                    End If
                    fMain.pgb.Value = val

            End Select
        End If
        ' The global mirror and view flag are updated in every mode, including hide.
        gintPrgBarVal = fMain.pgb.Value
        If fMain.pgb.Value > fMain.pgb.Maximum Then
            gintPrgBarVal = -1
        End If
        gblnPrgBarView = come
    End Sub
    ''' <summary>
    ''' Shows fMain's message panel. The first line of msg is the title in lblMsgBox, and any
    ''' further lines go to lblMsgBox0. The panel widens to fit the title, shows an INFO or ALARM
    ''' icon (ALARM also beeps), and can add a help line. It is then centred on a 320x240 screen.
    ''' With atempo of 0 or more, the call blocks for atempo ms and hides the panel again.
    ''' </summary>
    Public Sub app_MsgBox(Optional ByVal come As Boolean = False, Optional ByVal quale As MSGBOXTYP = MSGBOXTYP.INFO, Optional ByVal msg As String = "", Optional ByVal atempo As Integer = -1, Optional ByVal blnHelp As Boolean = False, Optional ByVal strHelp As String = "")
        Dim i As Integer, j As Integer, k As Integer
        Dim w As Integer
        Dim lbltmp As Control
        Dim gra As Graphics
        Dim sise As SizeF
        Dim blnMoltRighe As Boolean = False
        Dim strRighe() As String
        Dim strMsg As String
        Dim letargo As Integer
        If Not come Then
            fMain.pnlMsgBox.Visible = False
        Else
            fMain.pnlMsgBox.Top = GLAY_MSGBOXTOP
            fMain.pnlMsgBox.Height = GLAY_MSGBOXH
            fMain.lblMsgBox.Top = GLAY_MSGBOX_TTITLE
            fMain.pnlMsgBox.Width = 237
            fMain.lblMsgBox.Width = 231
            fMain.lblMsgBox0.Width = 231
            fMain.lblMsgBox0.Visible = False
            fMain.lblMsgBox0.Text = ""
            ' Lines are split on Chr(10) only. "T" & Chr(10) & "A" & Chr(10) & "B" gives three
            ' parts, so lblMsgBox0 shows "A" and "B" on two lines, letargo is 30, the panel height
            ' is 70+30+15 = 115 and lblMsgBox0 is 35 high. The Top shift is later replaced by the
            ' centring, so only the height counts.
            strRighe = msg.Split(New Char() {Chr(10)})
            blnMoltRighe = False
            If strRighe.Length > 1 Then
                blnMoltRighe = True
                strMsg = ""
                letargo = 0
                For i = 1 To strRighe.Length - 1
                    strMsg &= strRighe(i) & IIf(i <> strRighe.Length - 1, vbNewLine, "")
                    letargo += 15
                    If strRighe(i).Length > w Then
                        w = strRighe(i).Length
                    End If
                Next
                fMain.pnlMsgBox.Top -= letargo
                fMain.pnlMsgBox.Height = fMain.pnlMsgBox.Height + letargo + 15
                fMain.lblMsgBox0.Height = letargo + 5
                fMain.lblMsgBox0.Text = strMsg
                fMain.lblMsgBox0.Visible = True
                fMain.lblMsgBox0.Font = gFnt
            Else
                fMain.pnlMsgBox.Height = fMain.pnlMsgBox.Height + 10
            End If
            ' A throwaway Control supplies a Graphics for measuring the title in lblMsgBox's font.
            lbltmp = New Control
            gra = lbltmp.CreateGraphics()
            sise = gra.MeasureString(strRighe(0), fMain.lblMsgBox.Font)
            w = CInt(sise.Width)

            ' The label grows to the text width plus 5, capped at 310, and the panel is 7 wider. A
            ' 250 px title gives a 255 label and a 262 panel, while a 400 px title gives 310 and
            ' 317.
            If w > fMain.lblMsgBox.Width Then
                fMain.lblMsgBox.Width = w + 5
                fMain.lblMsgBox.Width = CInt(IIf(fMain.lblMsgBox.Width > 310, 310, w + 5))
                fMain.lblMsgBox0.Width = fMain.lblMsgBox.Width
                fMain.pnlMsgBox.Width = fMain.lblMsgBox.Width + 7
            End If

            fMain.lblMsgBox.Text = strRighe(0)

            Select Case quale
                Case MSGBOXTYP.ALARM
                    ' The bitmap is swapped only on a change of kind. Leftbmp centres the icon in
                    ' the panel: a 237-wide panel and a 32-wide icon give CInt(102.5) = 102, using
                    ' banker's rounding.
                    If uMsgBox.quale <> MSGBOXTYP.ALARM Then
                        uMsgBox.bmp = bmpMsgboxAlarm
                    End If
                    uMsgBox.quale = MSGBOXTYP.ALARM
                    uMsgBox.Leftbmp = CInt(fMain.pnlMsgBox.Width / 2 - uMsgBox.bmp.Width / 2)
                    uMsgBox.Topbmp = 5
                    io_AlarmBeep()
                    If atempo > -1 Then
                        io_IoUtility(IOUTILITY.STRINGTODISPLAY, "", -1, -1, -1)
                    End If
                Case MSGBOXTYP.INFO
                    If uMsgBox.quale <> MSGBOXTYP.INFO Then
                        uMsgBox.bmp = bmpMsgboxInfo
                    End If
                    uMsgBox.quale = MSGBOXTYP.INFO
                    uMsgBox.Leftbmp = CInt(fMain.pnlMsgBox.Width / 2 - uMsgBox.bmp.Width / 2)
                    uMsgBox.Topbmp = 5
            End Select
            fMain.lblMsgBoxHelp.Visible = blnHelp
            ' The help line sits 2 px under whichever label is lowest. Without strHelp, the text
            ' is built from the localized Esc, No, Ok and Si strings as "Esc = No; Ok = Si".
            If blnHelp Then
                fMain.pnlMsgBox.Height = fMain.pnlMsgBox.Height + fMain.lblMsgBoxHelp.Height + 2
                j = fMain.lblMsgBox.Top + fMain.lblMsgBox.Height
                If blnMoltRighe Then
                    j = fMain.lblMsgBox0.Top + fMain.lblMsgBox0.Height
                End If

                fMain.lblMsgBoxHelp.Top = j + 2
                If strHelp = "" Then
                    strHelp = lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                End If
                fMain.lblMsgBoxHelp.Text = strHelp
            End If

            ' Centred on 320x240: a 237x80 panel gets Left CInt(41.5) = 42 and Top 80.
            fMain.pnlMsgBox.Left = CInt(((320 - fMain.pnlMsgBox.Width) / 2))
            fMain.pnlMsgBox.Top = CInt(((240 - fMain.pnlMsgBox.Height) / 2))
            fMain.pnlMsgBox.BringToFront()
            fMain.pnlMsgBox.Visible = True
            fMain.pnlMsgBox.BringToFront()
            ' Timed mode repaints at once, then sleeps the UI thread, so nothing else is drawn or
            ' handled until it returns. come becomes False, so gblnMsgBoxView reports the box as
            ' closed.
            If atempo > -1 Then
                Dim strStr As String = ""
                io_IoUtility(IOUTILITY.MSGDISPLAY_ON, strStr, -1, -1, -1)
                fMain.lblMsgBox.Refresh()
                fMain.lblMsgBox0.Refresh()
                fMain.pnlMsgBox.Refresh()
                System.Threading.Thread.Sleep(atempo)
                fMain.pnlMsgBox.Visible = False
                come = False
            End If
        End If
        gblnMsgBoxView = come
    End Sub

    ''' <summary>
    ''' Opens or closes a one-line text entry on the message panel. Closing moves focus to picLogo,
    ''' then removes the text box and drops it, so the caller must read txtMobInput.Text before
    ''' closing. The panel width is not set here and keeps whatever value app_MsgBox last gave it.
    ''' </summary>
    Public Sub app_InputBox(ByVal come As Boolean, Optional ByVal quale As INPUTBOXTYP = INPUTBOXTYP.ALFANUMERIC, Optional ByVal msg As String = "", Optional ByVal maxlen As Integer = -1, Optional ByVal pwd As Boolean = False)
        Dim i As Integer
        Dim blnMoltRighe As Boolean = False
        Dim strRighe() As String
        Dim strMsg As String
        Dim letargo As Integer
        If Not come Then
            fMain.picLogo.Focus()
            txtMobInput.Visible = False
            fMain.pnlMsgBox.Controls.Remove(txtMobInput)
            txtMobInput = Nothing
            fMain.pnlMsgBox.Visible = False
        Else

            uMsgBox.quale = MSGBOXTYP.INPUT
            If IsNothing(txtMobInput) Then
                txtMobInput = New clsTxtMobile
            End If
            ' A maxlen of zero or less becomes 18 characters.
            maxlen = CInt(IIf(maxlen > 0, maxlen, 18))

            txtMobInput.BackColor = gColBackButton
            txtMobInput.ForeColor = Color.Black
            txtMobInput.PasswordChar = IIf(pwd, "*", "")
            If quale = INPUTBOXTYP.NUMERIC Then
                txtMobInput.IsNumeric = True
            Else
                txtMobInput.IsNumeric = False
            End If
            txtMobInput.AutoTab = False
            txtMobInput.ReadOnly = False
            txtMobInput.MaxLength = maxlen
            ' The box is as wide as maxlen capital Ws in its font, a wide glyph, so maxlen typed
            ' characters fit. It sits under the title, which is placed at top 10.
            Dim sz As SizeF = gGra.MeasureString(New String("W"c, maxlen), txtMobInput.Font)
            txtMobInput.Size = New Size(CInt(sz.Width), CInt(sz.Height))
            txtMobInput.Location = New Point(CInt((fMain.pnlMsgBox.Width - txtMobInput.Width) / 2), 10 + fMain.lblMsgBox.Height + 5)

            txtMobInput.Text = ""
            fMain.pnlMsgBox.Controls.Add(txtMobInput)

            fMain.pnlMsgBox.Top = GLAY_MSGBOXTOP
            fMain.pnlMsgBox.Height = GLAY_MSGBOXH
            fMain.lblMsgBox.Top = 10
            fMain.lblMsgBox0.Visible = False
            fMain.lblMsgBox0.Text = ""

            fMain.lblMsgBoxHelp.Visible = False

            ' Same multi-line handling as app_MsgBox, but in gFntCN10 and with no widening of the
            ' panel.
            strRighe = msg.Split(New Char() {Chr(10)})
            blnMoltRighe = False
            If strRighe.Length > 1 Then
                blnMoltRighe = True
                strMsg = ""
                letargo = 0
                For i = 1 To strRighe.Length - 1
                    strMsg &= strRighe(i) & IIf(i <> strRighe.Length - 1, vbNewLine, "")
                    letargo += 15
                Next
                fMain.pnlMsgBox.Top -= letargo
                fMain.pnlMsgBox.Height = fMain.pnlMsgBox.Height + letargo + 15
                fMain.lblMsgBox0.Height = letargo + 5
                fMain.lblMsgBox0.Font = gFntCN10
                fMain.lblMsgBox0.Text = strMsg
                fMain.lblMsgBox0.Visible = True
            End If

            fMain.lblMsgBox.Text = strRighe(0)
            fMain.lblMsgBox.Visible = True
            txtMobInput.Visible = True

            ' Past 20 characters the box spans the panel minus 10 px and is re-centred, which puts
            ' it at left 5.
            If maxlen > 20 Then
                txtMobInput.Size = New Size(fMain.pnlMsgBox.Width - 10, CInt(sz.Height))
                txtMobInput.Location = New Point(CInt((fMain.pnlMsgBox.Width - txtMobInput.Width) / 2), 10 + fMain.lblMsgBox.Height + 5)
            End If
            fMain.pnlMsgBox.Left = CInt(((320 - fMain.pnlMsgBox.Width) / 2))
            fMain.pnlMsgBox.Top = CInt(((240 - fMain.pnlMsgBox.Height) / 2))
            fMain.pnlMsgBox.BringToFront()
            fMain.pnlMsgBox.Visible = True
            fMain.pnlMsgBox.BringToFront()
            txtMobInput.Focus()

        End If
        gblnInputBoxView = come
    End Sub


    ''' <summary>
    ''' Lays out a framed clsLblMobile at an explicit point and size; an empty size becomes 153x23.
    ''' With blnMapVertical the id itself is the vertical key slot, so it must be 0..8. Otherwise
    ''' idMapHorizontal is recorded unless it is last. Text and Tag come from gCtl.Ctl(id), and the
    ''' font is bold Arial at intSizeFont.
    ''' </summary>
    Public Sub app_LayoutAndSetCtl(ByVal id As Integer, ByVal tipo As CTLLAYOUTTYPE, ByVal pt As Point, ByVal sz As Size, ByVal clf As Color, ByVal clb As Color, ByVal frame3D As Boolean, ByVal frame As Boolean, ByVal framecol As Color, ByVal ah As StringAlignment, ByVal av As StringAlignment, Optional ByVal intSizeFont As Integer = 14, Optional ByVal blnMapVertical As Boolean = False, Optional ByVal idMapHorizontal As BTNHORMAP = BTNHORMAP.last)
        Dim i As Integer
        gCtl.Ctl(id).evnSet = False
        If sz.IsEmpty Then
            sz.Width = LAY_CTLDW
            sz.Height = GLAY_CTLDH
        End If
        gCtl.Ctl(id).Tag = id
        gCtl.Ctl(id).typ = CTLTYP.LBLM
        If blnMapVertical Then

            i = app_AddCtl(id, , CType(id, BTNVERMAP))
        Else
            If idMapHorizontal <> BTNHORMAP.last Then
                i = app_AddCtl(id, idMapHorizontal, -1)
            Else
                i = app_AddCtl(id)
            End If
        End If
        glblm(i).Tag = gCtl.Ctl(id).Tag
        glblm(i).Text = gCtl.Ctl(id).Text
        glblm(i).Location = pt
        glblm(i).Size = sz
        glblm(i).Font = New Font("Arial", intSizeFont, FontStyle.Bold)
        glblm(i).BackColor = clb
        glblm(i).ForeColor = clf
        glblm(i).Frame = frame
        glblm(i).FrameColor = Color.Green
        glblm(i).Frame3D = frame3D
        glblm(i).TextAlignHor = ah
        glblm(i).TextAlignVer = av
        gCtl.Ctl(id).ctl = glblm(i)

    End Sub

    ''' <summary>
    ''' Lays out one control by type: missing w or h get type defaults, and typ is stored before
    ''' app_AddCtl picks the pool slot. Tag is set to id, which is how app_TogliControlli and
    ''' app_ControlliVisibili later recognise the control. No branch adds the control to a form. x
    ''' and y are used as given, except that BTNH sets x from btnmap.
    ''' </summary>
    Public Sub app_LayoutAndSetCtl(ByVal id As Integer, ByVal tipo As CTLLAYOUTTYPE, Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1, Optional ByVal w As Integer = -1, Optional ByVal h As Integer = -1, Optional ByVal btnmap As BTNHORMAP = BTNHORMAP.last, Optional ByVal col As CODCOLOR = CODCOLOR.BLACK, Optional ByVal editmaxlen As Integer = -1)
        Dim i As Integer
        Dim c As Color
        Dim sz As Single
        gCtl.Ctl(id).evnSet = False
        Select Case tipo
            Case CTLLAYOUTTYPE.DES
                If w = -1 Then w = LAY_CTLDW
                If h = -1 Then h = GLAY_CTLDH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Arial", 14, FontStyle.Regular)
                glbl(i).BackColor = System.Drawing.SystemColors.Control
                glbl(i).ForeColor = Color.Black
                glbl(i).TextAlign = ContentAlignment.TopRight
                gCtl.Ctl(id).ctl = glbl(i)
            Case CTLLAYOUTTYPE.VAL
                If w = -1 Then w = LAY_CTLW
                If h = -1 Then h = GLAY_CTLH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Courier New", 16, FontStyle.Bold)
                glbl(i).BackColor = gColBackValuesUdm
                glbl(i).ForeColor = gColForeValuesUdm
                glbl(i).TextAlign = ContentAlignment.TopRight
                gCtl.Ctl(id).ctl = glbl(i)
            Case CTLLAYOUTTYPE.UDM
                If w = -1 Then w = LAY_CTLUW
                If h = -1 Then h = GLAY_CTLUH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Arial", 10, FontStyle.Bold)
                glbl(i).BackColor = gColBackValuesUdm
                glbl(i).ForeColor = gColForeValuesUdm
                glbl(i).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(i)
            Case CTLLAYOUTTYPE.TXT
                If w = -1 Then w = 80
                If h = -1 Then h = 20
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.TXT
                i = app_AddCtl(id)
                gtxt(i).Tag = gCtl.Ctl(id).Tag
                gtxt(i).Text = gCtl.Ctl(id).Text
                gtxt(i).BackColor = gColBackButton
                gtxt(i).Font = New Font("Tahoma", 14, FontStyle.Bold)
                gtxt(i).ForeColor = Color.Black
                gtxt(i).Location = New Point(x, y)
                gtxt(i).Size = New Size(w, h)
                gtxt(i).PasswordChar = ""
                gtxt(i).IsNumeric = False
                gtxt(i).ReadOnly = False
                gtxt(i).AutoTab = False
                ' A negative editmaxlen gives the default limit of 24 characters.
                If editmaxlen > -1 Then
                    gtxt(i).MaxLength = editmaxlen
                Else
                    gtxt(i).MaxLength = 24
                End If
                ' idctlbase lets the pool element be found from the id later.
                gCtl.Ctl(id).idctlbase = i
                gCtl.Ctl(id).ctl = gtxt(i)
                gCtl.Ctl(id).ctl.Enabled = True
            Case CTLLAYOUTTYPE.INPUTUSER
                If w = -1 Then w = 80
                If h = -1 Then h = 20
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.TXT
                i = app_AddCtl(id)
                gtxt(i).Tag = gCtl.Ctl(id).Tag
                gtxt(i).Text = gCtl.Ctl(id).Text
                gtxt(i).BackColor = gColBackButton
                gtxt(i).Font = New Font("Tahoma", 11, FontStyle.Bold)
                gtxt(i).ForeColor = Color.Black
                gtxt(i).Location = New Point(x, y)
                gtxt(i).Size = New Size(w, h)
                gtxt(i).PasswordChar = ""
                gtxt(i).IsNumeric = False
                gtxt(i).AutoTab = False
                gtxt(i).ReadOnly = False
                If editmaxlen > -1 Then
                    gtxt(i).MaxLength = editmaxlen
                Else
                    gtxt(i).MaxLength = 24
                End If
                gCtl.Ctl(id).idctlbase = i
                gCtl.Ctl(id).ctl = gtxt(i)
                gCtl.Ctl(id).ctl.Enabled = True
                gCtl.Ctl(id).ctl.Visible = True
            Case CTLLAYOUTTYPE.MSG
                If w = -1 Then w = 300
                If h = -1 Then h = 24
                c = Color.Black
                ' Only BLUE changes the colour, to gColForeMenu; every other CODCOLOR keeps black.
                Select Case col
                    Case CODCOLOR.BLACK
                        'default
                    Case CODCOLOR.BLUE
                        c = gColForeMenu
                End Select
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Arial", 12, FontStyle.Bold Or FontStyle.Italic)
                glbl(i).BackColor = System.Drawing.SystemColors.Control
                glbl(i).ForeColor = c
                glbl(i).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(i)
            Case CTLLAYOUTTYPE.TITLE
                If w = -1 Then w = 300
                If h = -1 Then h = 24
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Arial", 14, FontStyle.Bold)
                glbl(i).BackColor = System.Drawing.SystemColors.Control
                glbl(i).ForeColor = Color.Black
                glbl(i).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(i)

            ' Bottom-row button at y 210. x comes from btnmap: OK 5, H1 71, H2 137, ESC 254. H0
            ' and last keep the caller's x. The font is 10 pt when "=" appears after the first
            ' character (for example "F1=Save") and 14 pt otherwise.
            Case CTLLAYOUTTYPE.BTNH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.BTN
                ' last is passed as -1, which records no horizontal mapping.
                i = app_AddCtl(id, IIf(btnmap = BTNHORMAP.last, -1, btnmap))
                Select Case btnmap
                    Case BTNHORMAP.OK
                        x = 5
                    Case BTNHORMAP.H1
                        x = GLAY_BTNH1
                    Case BTNHORMAP.H2
                        x = GLAY_BTNH2
                    Case BTNHORMAP.ESC
                        x = GLAY_BTNESCX

                End Select
                gbtn(i).Visible = True
                gbtn(i).Tag = gCtl.Ctl(id).Tag
                gbtn(i).Text = gCtl.Ctl(id).Text
                gbtn(i).TabIndex = id
                gbtn(i).Location = New Point(x, GLAY_BTNY)
                gbtn(i).Size = New Size(GLAY_BTNW, GLAY_BTNH)
                gbtn(i).ForeColor = System.Drawing.SystemColors.ControlText
                gbtn(i).BackColor = gColBackButton
                gbtn(i).Font = New Font("Arial", CType(IIf(gCtl.Ctl(id).Text.IndexOf("="c) > 0, 10, 14), Single), FontStyle.Bold)
                ' A Click handler is attached on every layout, and evnSet marks it for
                ' app_TogliControlli. Each layout of a pool button must be followed by that
                ' removal before the button is laid out again.
                AddHandler gbtn(i).Click, AddressOf modApp.app_BtnClick
                gCtl.Ctl(id).evnSet = True
                gCtl.Ctl(id).idctlbase = i
                gCtl.Ctl(id).ctl = gbtn(i)
                gCtl.Ctl(id).ctl.Enabled = True
            ' The font size is 10 unless editmaxlen is positive, in which case it is used as the
            ' size. The id is passed as the vertical slot, so it must be 0..8. w and h have no
            ' defaults here.
            Case CTLLAYOUTTYPE.BTNV
                sz = 10
                If editmaxlen > 0 Then
                    sz = editmaxlen
                End If

                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.BTN
                i = app_AddCtl(id, , id)
                gbtn(i).Visible = True
                gbtn(i).Tag = gCtl.Ctl(id).Tag
                gbtn(i).Text = gCtl.Ctl(id).Text
                gbtn(i).TabIndex = id
                gbtn(i).Location = New Point(x, y)
                gbtn(i).Size = New Size(w, h)
                gbtn(i).Font = New Font("Arial", sz, FontStyle.Bold)
                gbtn(i).BackColor = gColBackground
                gbtn(i).ForeColor = Color.Black
                AddHandler gbtn(i).Click, AddressOf modApp.app_BtnClick
                gCtl.Ctl(id).evnSet = True
                gCtl.Ctl(id).idctlbase = i
                gCtl.Ctl(id).ctl = gbtn(i)
                gCtl.Ctl(id).ctl.Enabled = True

            ' The image is bmpKeyNum at the picture pool index, so the n-th picture key on a page
            ' shows m(n+1).gif. BTNVPIC draws it unscaled, and BTNVPICMINI stretches it to the
            ' given size.
            Case CTLLAYOUTTYPE.BTNVPIC
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.PIC
                i = app_AddCtl(id)
                gpic(i).Tag = gCtl.Ctl(id).Tag
                gpic(i).Location = New Point(x, y)
                gpic(i).Size = New Size(w, h)
                gpic(i).Image = bmpKeyNum(i)
                gpic(i).SizeMode = PictureBoxSizeMode.Normal
                gpic(i).Transparent = False
                gCtl.Ctl(id).ctl = gpic(i)

            Case CTLLAYOUTTYPE.BTNVPICMINI
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.PIC
                i = app_AddCtl(id)
                gpic(i).Tag = gCtl.Ctl(id).Tag
                gpic(i).Location = New Point(x, y)
                gpic(i).Size = New Size(w, h)
                gpic(i).SizeMode = PictureBoxSizeMode.StretchImage
                gpic(i).Image = bmpKeyNum(i)
                gpic(i).Transparent = False
                gCtl.Ctl(id).ctl = gpic(i)
            ' Small italic label, default 86x30.
            Case CTLLAYOUTTYPE.LBLMINI
                If w = -1 Then w = 86
                If h = -1 Then h = 30
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).BackColor = gColBackValuesUdm
                glbl(i).ForeColor = gColForeValuesUdm
                glbl(i).Size = New Size(w, h)

                glbl(i).Font = New Font("Arial", 9, FontStyle.Bold Or FontStyle.Italic)
                glbl(i).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(i)

            ' Defaults to 110x16 on the page background.
            Case CTLLAYOUTTYPE.DESMINI
                If w = -1 Then w = GLAY_MSGBOXTOP
                If h = -1 Then h = GLAY_CTLUH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).BackColor = gColBackground
                glbl(i).ForeColor = System.Drawing.SystemColors.ControlText
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Arial", 11, FontStyle.Bold)
                glbl(i).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(i)

            ' Small value label in monospace, default 60x18.
            Case CTLLAYOUTTYPE.VALMINI
                If w = -1 Then w = 60
                If h = -1 Then h = 18
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Courier New", 12, FontStyle.Bold)
                glbl(i).BackColor = gColBackValuesUdm
                glbl(i).ForeColor = gColForeValuesUdm
                glbl(i).TextAlign = ContentAlignment.TopRight
                gCtl.Ctl(id).ctl = glbl(i)
            ' Small unit label, default 30x14.
            Case CTLLAYOUTTYPE.UDMMINI
                If w = -1 Then w = 30
                If h = -1 Then h = 14

                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                i = app_AddCtl(id)
                glbl(i).Tag = gCtl.Ctl(id).Tag
                glbl(i).Text = gCtl.Ctl(id).Text
                glbl(i).Location = New Point(x, y)
                glbl(i).Size = New Size(w, h)
                glbl(i).Font = New Font("Arial", 9, FontStyle.Bold)
                glbl(i).BackColor = gColBackValuesUdm
                glbl(i).ForeColor = gColForeValuesUdm
                glbl(i).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(i)


        End Select

    End Sub


    ''' <summary>
    ''' Removes from f every control whose Tag is an id within gCtl.Ctl, detaching the click handler
    ''' of buttons marked evnSet. Focus first moves to picLogo. Controls meant to stay need a Tag
    ''' outside that range, such as -1: an empty Tag converts to 0 and counts as id 0, and a
    ''' non-numeric Tag fails the conversion.
    ''' </summary>
    Public Sub app_TogliControlli(ByVal f As Windows.Forms.Form, Optional ByVal blnFocus As Boolean = False)
        Dim i As Integer = 0
        f.SuspendLayout()
        fMain.picLogo.Focus()
        For Each ctl As Control In New ArrayList(f.Controls) ' a copy: removing from the collection itself skips every other control here
            i = CType(ctl.Tag, Integer)
            If i > -1 And i < gCtl.Ctl.Length Then
                If gCtl.Ctl(i).evnSet Then
                    gCtl.Ctl(i).evnSet = False
                    Select Case gCtl.Ctl(i).typ
                        Case CTLTYP.LBL
                        Case CTLTYP.BTN
                            RemoveHandler gbtn(gCtl.Ctl(i).idctlbase).Click, AddressOf modApp.app_BtnClick
                        Case CTLTYP.TXT


                    End Select
                End If
                f.Controls.Remove(ctl)
            End If
        Next
        f.ResumeLayout(False)
        ' The second collection reclaims objects whose finalizers ran during the wait; DoEvents
        ' then lets the form repaint.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets Visible on every control with a Tag of 0 or more; there is no upper bound check here.
    ''' With blnFuoriForm, controls placed above the form (Top &lt; 0) are left untouched. The
    ''' collection is not changed, so it is walked directly.
    ''' </summary>
    Public Sub app_ControlliVisibili(ByVal f As Windows.Forms.Form, ByVal blnCome As Boolean, Optional ByVal blnFuoriForm As Boolean = False)
        Dim i As Integer = 0
        f.SuspendLayout()
        For Each ctl As Control In f.Controls
            i = CType(ctl.Tag, Integer)
            If blnFuoriForm Then
                If (ctl.Top < 0) Then i = -2
            End If
            If i > -1 Then
                ctl.Visible = blnCome
            End If
        Next
        f.ResumeLayout(False)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Centres the app and DLL release strings across intResX at y 37 and 47. FONDO draws the same
    ''' strings in the background brush to erase them. FONDOTESTO and DESC draw nothing here.
    ''' </summary>
    Public Sub app_PaintVersion(ByVal come As GMODEDRAW)
        Dim sise As SizeF

        Select Case come
            Case GMODEDRAW.TESTO
                sise = gGra.MeasureString(modApp.gstrRelApp, gFnt)
                gGra.DrawString(modApp.gstrRelApp, gFnt, gBruBlu, CSng(((modApp.App.intResX - sise.Width) / 2)), 37, sfnc)
                sise = gGra.MeasureString(modApp.gstrRelDll, gFnt)
                gGra.DrawString(modApp.gstrRelDll, gFnt, gBruGreen, CSng(((modApp.App.intResX - sise.Width) / 2)), 47, sfnc)
            Case GMODEDRAW.FONDO
                sise = gGra.MeasureString(modApp.gstrRelApp, gFnt)
                gGra.DrawString(modApp.gstrRelApp, gFnt, gBruBack, CSng(((modApp.App.intResX - sise.Width) / 2)), 37, sfnc)
                sise = gGra.MeasureString(modApp.gstrRelDll, gFnt)
                gGra.DrawString(modApp.gstrRelDll, gFnt, gBruBack, CSng(((modApp.App.intResX - sise.Width) / 2)), 47, sfnc)

        End Select
    End Sub

    ''' <summary>
    ''' The sign of the screen on show: the page name (SetPag) or a phase code such as "C01".
    ''' </summary>
    Public gstrPageSign As String = ""
    ''' <summary>
    ''' Stores the sign and writes it to the debug log.
    ''' </summary>
    Public Sub app_PageSign(ByVal strSign As String)
        gstrPageSign = strSign
        io_DebugString("   #app SIGN: " & strSign)
    End Sub

    ''' <summary>
    ''' Top-band texts of the standby page and of a running Asanet or IXTEVIO order: TESTO draws,
    ''' FONDO fills the text's box with the background brush, FONDOTESTO does both.
    ''' </summary>
    Private Sub PaintTopText(ByVal come As GMODEDRAW, ByVal s As String, ByVal br As Brush, ByVal x As Single, ByVal y As Single)
        ' Empty text does nothing, so erasing with FONDO needs the same string that was drawn. The
        ' fill is 2 px wider than the measured text.
        If String.IsNullOrEmpty(s) Then Exit Sub
        Dim sise As SizeF = gGra.MeasureString(s, gFnt)
        If come <> GMODEDRAW.TESTO Then gGra.FillRectangle(gBruBack, x, y, sise.Width + 2, sise.Height)
        If come <> GMODEDRAW.FONDO Then gGra.DrawString(s, gFnt, br, x, y, sfnc)
    End Sub

    ''' <summary>
    ''' Date at the left edge and time 50 px from the right, both at y 20.
    ''' </summary>
    Public Sub app_PaintDataOra(ByVal come As GMODEDRAW)
        PaintTopText(come, modApp.gstrData, gBruBlack, GXDATA, GYDATAORA)
        PaintTopText(come, modApp.gstrOra, gBruBlack, GXORA, GYDATAORA)
    End Sub

    ''' <summary>
    ''' Draws the localized service title at (5,10), srv.ordine below it at y 25, and srv.targa at
    ''' (250,20).
    ''' </summary>
    Public Sub app_PaintAsanetService(ByVal come As GMODEDRAW, ByVal srv As uAsanet.AsanetServiceRunning)
        PaintTopText(come, lng_Gets(IDS.Asanetwork_Service), gBruBlu, GX_ASANETWORK_ORDER, GY_ASANETWORK)
        PaintTopText(come, srv.ordine, gBruBlack, GX_ASANETWORK_ORDER, GY_ORDER)
        PaintTopText(come, srv.targa, gBruBlack, GX_TARGA, GY_TARGA)
    End Sub

    ''' <summary>
    ''' Same band as app_PaintAsanetService, with a fixed title and values taken from
    ''' modApp.IXTEVIORunningService.
    ''' </summary>
    Public Sub app_PaintIXTEVIOService(ByVal come As GMODEDRAW)
        PaintTopText(come, "IXTEVIO", gBruBlu, GX_IXTEVIO_TASK, GY_IXTEVIO)
        PaintTopText(come, modApp.IXTEVIORunningService.targa, gBruBlack, GX_TARGA, GY_IXTEVIO_TARGA)
        PaintTopText(come, modApp.IXTEVIORunningService.ordine, gBruBlack, GX_IXTEVIO_TASK, GY_IXTEVIO_JOB)
    End Sub

    ''' <summary>
    ''' Polls the wireless state at most once every 3000 ms; the statics keep the next due time and
    ''' the last good bar count between calls. While connected with no known IP, the TCP info is
    ''' refreshed and the entry whose name matches the card supplies IP and MAC. Signal strength
    ''' becomes 1 to 4 bars. When disconnected, the icon is erased.
    ''' </summary>
    Public Sub app_CheckWireless()
        Static aLastCheck As Long = 0
        Static aTsk As Long = 0
        Static aWiFiPercentualeRicezione As Integer = 0, aWiFiFaultCurrent As Integer = 0

        Dim i As Integer
        Dim intAuthModeValue As Integer
        Dim intPrivacyMode As Integer
        Dim intWFSignalStrength As Integer
        If Not modIo.gblnWIFIDllPresent Then Exit Sub


        ' Ticks divided by 10000 gives milliseconds.
        aTsk = CLng(Now.Ticks / 10000)


        If aTsk >= aLastCheck Or aLastCheck = -1 Then

            aLastCheck = CLng(aTsk + 3000)
            modIo.WiFi_GetConnectedSSID()
            If modIo.gblnWFIsConnected Then
                If modIo.gstrWifiTcpIp = "0.0.0.0" Then
                    modIo.WF_Callback(7, 0, "")
                    modIo.WF_GetInfoTcpIp()
                    If Not IsNothing(modIo.gaudtTCPInfo) Then
                        For i = 0 To modIo.gaudtTCPInfo.Length - 1
                            If modIo.gstrWFCardName = modIo.gaudtTCPInfo(i).strName Then
                                modIo.gstrWifiTcpIp = modIo.gaudtTCPInfo(i).strIP
                                modIo.gstrWiFiMacAddress = modIo.gaudtTCPInfo(i).strMacAddress
                            End If
                        Next


                    End If
                End If

                Dim strWFAuthModeValue As String
                Dim strWFPrivacyMode As String
                Dim intRet As Integer
                Dim aidpensileprec As Integer

                intRet = modIo.WF_GetSSIDInfo(modIo.gstrWFSSIDConnected, intWFSignalStrength, intAuthModeValue, intPrivacyMode)
                If intRet = 0 Then
                    strWFAuthModeValue = modIo.gastrWFAuthenticationMode(intAuthModeValue)
                    strWFPrivacyMode = modIo.gastrWFPrivacyMode(intPrivacyMode)
                    ' Strength is negated and subtracted from 100. For -50, 50 is at least 45,
                    ' giving 4 bars. For -60, 40 gives 3, and for -75, 25 gives 1. A strength of
                    ' -100 or lower counts as no reading (0).
                    aidpensileprec = -1 * intWFSignalStrength

                    If aidpensileprec >= 100 Then
                        aidpensileprec = 0
                    Else
                        aidpensileprec = 100 - aidpensileprec
                        If aidpensileprec >= 45 Then
                            aidpensileprec = 4
                        ElseIf aidpensileprec >= 40 Then
                            aidpensileprec = 3
                        ElseIf aidpensileprec >= 30 Then
                            aidpensileprec = 2
                        Else
                            aidpensileprec = 1

                        End If
                        aWiFiPercentualeRicezione = aidpensileprec
                    End If
                    ' After no reading, the last good count is shown again. On the sixth
                    ' consecutive miss the counter resets and 0 is shown. The counter is not
                    ' cleared by good readings.
                    If aidpensileprec = 0 Then
                        aWiFiFaultCurrent += 1
                        aidpensileprec = aWiFiPercentualeRicezione
                        If aWiFiFaultCurrent > 5 Then
                            aWiFiFaultCurrent = 0
                            aidpensileprec = 0
                        End If
                    End If
                    app_PaintWireless(GXWIRELESS, GYWIRELESS, aidpensileprec)
                End If


            Else  'ORA NON è PIU CONNESSO
                app_PaintWireless(GXWIRELESS, GYWIRELESS, -1)

            End If

        End If


    End Sub
    ''' <summary>
    ''' Draws a mast 1x13 with a small triangle on top, then five bars 3 px wide, 2, 5, 8, 11 and 14
    ''' px tall, all ending at intTop+13. Bar j is dark when j &lt;= quanti, so 3 lights four bars
    ''' and 0 still lights one. A negative quanti paints everything in the background colour, which
    ''' erases the icon.
    ''' </summary>
    Public Sub app_PaintWireless(ByVal intLeft As Integer, ByVal intTop As Integer, ByVal quanti As Integer)
        Dim bruColor As Brush, bruBack As Brush
        Dim pe As Pen
        Dim pts(2) As Point
        Dim j As Integer

        If quanti < 0 Then
            pe = New Pen(gColBackground)
            bruColor = gBruBack
            bruBack = gBruBack
        Else
            pe = New Pen(Color.Blue)
            bruColor = gBruBlu
            bruBack = gBruBlack
        End If
        gGra.FillRectangle(bruColor, intLeft, intTop, 1, 13)
        j = 0
        pts(j).X = intLeft - 2
        pts(j).Y = intTop
        j += 1
        pts(j).X = CInt((intLeft + 0.5 + 2))
        pts(j).Y = intTop
        j += 1
        pts(j).X = CInt((intLeft + 0.5))
        pts(j).Y = intTop + 4
        gGra.DrawPolygon(pe, pts)
        gGra.FillPolygon(bruColor, pts)

        For j = 0 To 4
            gGra.FillRectangle(IIf(j <= quanti, bruBack, gBruBack), intLeft + 1 + (j + 1) * 4 - 3, intTop + 13 - (2 + j * 3), 3, 2 + j * 3)
        Next
    End Sub

    Public Enum DIMENSION
        PESO
        PESOK
        PESOK05
        PRESSIONE
        PRESSIONE_ENNEG
        PRESSIONE_ENPOS
        CAPACITA
        TEMPERATURA
        PERCENTUALE
    End Enum

    ''' <summary>
    ''' For imperial pressure the unit depends on sign: psi when positive, inHg otherwise. Every
    ''' other case delegates to app_GetsUdm.
    ''' </summary>
    Public Function app_GetPressureUdm(ByVal quale As DIMENSION, ByVal isPositive As Boolean) As String
        Dim s As String = ""
        Select Case modApp.gidMetrica
            Case modApp.GMETRICA.EU
                s = app_GetsUdm(quale)
            Case modApp.GMETRICA.EN
                If quale = DIMENSION.PRESSIONE Then
                    If isPositive Then
                        s = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    Else
                        s = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                    End If
                Else
                    s = app_GetsUdm(quale)
                End If
        End Select

        Return s
    End Function

    ''' <summary>
    ''' Localized unit label for the current metric. An unmatched metric or dimension returns "-".
    ''' Imperial PRESSIONE returns "..." because its unit depends on the sign.
    ''' </summary>
    Public Function app_GetsUdm(ByVal quale As DIMENSION) As String
        Dim s As String = "-"
        Select Case modApp.gidMetrica
            Case modApp.GMETRICA.EU
                Select Case quale
                    Case DIMENSION.PESO
                        s = lng_Gets(IDS.gr)
                    Case DIMENSION.PESOK
                        s = lng_Gets(IDS.kg)
                    Case DIMENSION.PESOK05
                        s = lng_Gets(IDS.kg)
                    Case DIMENSION.CAPACITA
                        s = lng_Gets(IDS.ml)
                    Case DIMENSION.TEMPERATURA
                        s = lng_Gets(IDS.Gradi_C)
                    Case DIMENSION.PRESSIONE
                        s = lng_Gets(IDS.Bar)
                    Case DIMENSION.PRESSIONE_ENNEG
                        s = lng_Gets(IDS.Bar)
                    Case DIMENSION.PRESSIONE_ENPOS
                        s = lng_Gets(IDS.Bar)
                    Case DIMENSION.PERCENTUALE
                        s = "%"

                End Select
            Case modApp.GMETRICA.EN
                Select Case quale
                    Case DIMENSION.PESO
                        s = lng_Gets(IDS.oz)
                    Case DIMENSION.PESOK
                        s = lng_Gets(IDS.lb)
                    Case DIMENSION.PESOK05
                        s = lng_Gets(IDS.lb)
                    Case DIMENSION.CAPACITA
                        s = lng_Gets(IDS.oz)
                    Case DIMENSION.TEMPERATURA
                        s = lng_Gets(IDS.Gradi_F)
                    Case DIMENSION.PRESSIONE
                        s = "..."
                    Case DIMENSION.PRESSIONE_ENNEG
                        s = "inHg"
                    Case DIMENSION.PRESSIONE_ENPOS
                        s = "psi"
                    Case DIMENSION.PERCENTUALE
                        s = "%"

                End Select
        End Select
        Return s
    End Function


    ''' <summary>
    ''' Converts from the system named by da to the other one. 10 kg gives 22.0458 lb, 100 C gives
    ''' 212 F and 212 F gives 100 C. Capacity, pressure and percentage pass through unchanged.
    ''' Dimensions with no branch here return 0.
    ''' </summary>
    Public Function app_ValConvert(ByVal sngval As Single, ByVal unita As DIMENSION, ByVal da As modApp.GMETRICA, ByVal a As modApp.GMETRICA) As Single
        Dim ris As Single
        Select Case unita
            Case DIMENSION.PESOK
                Select Case da
                    Case modApp.GMETRICA.EU
                        ris = CSng(sngval * 2.20458)
                    Case modApp.GMETRICA.EN
                        ris = CSng(sngval / 2.20458)
                End Select
            Case DIMENSION.PESO
                Select Case da
                    Case modApp.GMETRICA.EU
                        ris = CSng(sngval * 0.03527)
                    Case modApp.GMETRICA.EN
                        ris = CSng(sngval / 0.03527)
                End Select
            Case DIMENSION.CAPACITA
                ris = sngval

            Case DIMENSION.PRESSIONE
                ris = sngval

            Case DIMENSION.TEMPERATURA
                Select Case da
                    Case modApp.GMETRICA.EU
                        ris = CSng(sngval * 1.8 + 32)
                    Case modApp.GMETRICA.EN
                        ris = CSng((sngval - 32) / 1.8)
                End Select
            Case DIMENSION.PERCENTUALE
                ris = sngval
        End Select
        Return ris
    End Function


    ''' <summary>
    ''' Formats a value for display in the current metric. With blnUsaTara the tare at
    ''' gauTare(idTara) is subtracted and the result is clamped at 0, so idTara must be valid then.
    ''' An unmatched dimension or metric returns "".
    ''' </summary>
    Public Function app_ValVideo(ByVal come As DIMENSION, ByVal sng As Single, Optional ByVal blnUsaTara As Boolean = False, Optional ByVal idTara As modIo.ADCVAL = CType(-1, modIo.ADCVAL), Optional ByVal idDimension As Integer = 0) As String

        Dim s As String = ""
        Dim l As Long, c As Integer

        Select Case come


            Case DIMENSION.PESOK05
                If blnUsaTara Then
                    sng = sng - modIo.gauTare(CInt(idTara)).sngTara
                    If sng < 0 Then sng = 0
                End If
                ' PESOK05 shows three decimals with the last digit forced to 0 or 5, taken from
                ' the third decimal. 1.234 gives l = 1234 and c = 4, so "1.23" + "0" = "1.230";
                ' 1.237 gives c = 7, so "1.23" + "5" = "1.235".
                Select Case modApp.gidMetrica
                    Case modApp.GMETRICA.EU
                        ' CLng uses banker's rounding, so 1.2345 kg gives l = 1234 and is shown as
                        ' "1.230".
                        l = CLng(sng * 1000)
                        c = CInt((l Mod 10))
                        s = String.Format("{0:F2}", (l \ 10) / 100) & IIf(c < 5, "0", "5")
                    Case modApp.GMETRICA.EN

                        sng = sng * 2.20458
                        l = CLng(sng * 1000)
                        c = l Mod 10
                        s = String.Format("{0:F2}", (l \ 10) / 100) & IIf(c < 5, "0", "5")
                End Select
            Case DIMENSION.PESOK
                If blnUsaTara Then
                    sng = sng - modIo.gauTare(CInt(idTara)).sngTara
                    If sng < 0 Then sng = 0
                End If
                Select Case modApp.gidMetrica
                    Case modApp.GMETRICA.EU
                        ' Three decimals; imperial converts kg to lb first.
                        s = String.Format("{0:F3}", sng)
                    Case modApp.GMETRICA.EN
                        sng = sng * 2.20458
                        s = String.Format("{0:F3}", sng)
                End Select

            ' Grams and millilitres are shown whole; imperial multiplies both by the same factor.
            Case DIMENSION.PESO, DIMENSION.CAPACITA

                If blnUsaTara Then
                    sng = sng - modIo.gauTare(CInt(idTara)).sngTara
                    If sng < 0 Then sng = 0
                End If
                Select Case modApp.gidMetrica
                    Case modApp.GMETRICA.EU
                        s = String.Format("{0:F0}", sng)
                    Case modApp.GMETRICA.EN
                        sng = sng * 0.0352736
                        s = String.Format("{0:F0}", sng)
                End Select

            Case DIMENSION.PRESSIONE
                Select Case modApp.gidMetrica
                    Case modApp.GMETRICA.EU
                        s = String.Format("{0:F2}", sng)
                    Case modApp.GMETRICA.EN
                        ' Positive values convert to psi and the rest to inHg. 2 gives "29.01" and
                        ' -0.5 gives "-14.75".
                        If sng > 0 Then
                            sng = CSng(sng / 0.068948)
                        Else
                            sng = CSng(sng / 0.0339)
                        End If
                        s = String.Format("{0:F2}", sng)

                        ' Static per-slot cache of the last code reported for idDimension 0..4.
                        ' While a subscriber is active, the new code is 5 for a positive value and
                        ' 4 otherwise, so zero counts as negative. The event fires only when the
                        ' code differs from the cache. FIRTS clears the cache to -1, so the first
                        ' value always fires.
                        Static aPALastValue() As Integer = New Integer(4) {}
                        Static aPANewValue() As Integer = New Integer(4) {}
                        Dim blnEventPress As Boolean = False
                        If Not gblnStsLayEvent = STSEVENT.none Then
                            If gblnStsLayEvent = STSEVENT.FIRTS Then
                                For c = 0 To 4
                                    aPALastValue(c) = -1
                                    aPANewValue(c) = -1
                                Next
                                gblnStsLayEvent = STSEVENT.ACTIVATED
                            End If
                            If sng > 0 Then
                                aPANewValue(idDimension) = 5
                                blnEventPress = True
                            Else
                                aPANewValue(idDimension) = 4
                                blnEventPress = True

                            End If
                        End If
                        If blnEventPress And aPALastValue(idDimension) <> aPANewValue(idDimension) Then
                            RaiseEvent evnt_AppLayout(modApp.EVNT.UDMPRESSIONI, aPANewValue(idDimension), idDimension)
                            aPALastValue(idDimension) = aPANewValue(idDimension)
                        End If
                End Select

            ' One decimal; 25 C is shown as "77.0" in imperial.
            Case DIMENSION.TEMPERATURA
                Select Case modApp.gidMetrica
                    Case modApp.GMETRICA.EU
                        s = String.Format("{0:F1}", sng)
                    Case modApp.GMETRICA.EN
                        sng = CSng(sng * 1.8 + 32)
                        s = String.Format("{0:F1}", sng)
                End Select


            ' Whole percent in both systems.
            Case DIMENSION.PERCENTUALE
                Select Case modApp.gidMetrica
                    Case modApp.GMETRICA.EU
                        s = String.Format("{0:F0}", sng)
                    Case modApp.GMETRICA.EN
                        s = String.Format("{0:F0}", sng)
                End Select

        End Select

        Return s
    End Function

    ''' <summary>
    ''' Copies the form's window pixels into a bitmap with BitBlt, at form width and at most 240 px
    ''' high, and saves it as strnf plus ".jpg". The window DC is released right after the copy, and
    ''' the bitmap DC before the Graphics is disposed.
    ''' </summary>
    Public Sub app_CatturaForm(ByVal f As System.Windows.Forms.Form, ByVal strnf As String, Optional ByVal blnmsgbox As Boolean = False)
        Dim dc As IntPtr = GetDC(f.Handle)
        Dim bmp As Bitmap = New Bitmap(CInt(f.Width), CInt(IIf(f.Height > 240, 240, f.Height)))
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim whdc As IntPtr = g.GetHdc()
        BitBlt(whdc, 0, 0, bmp.Width, bmp.Height, dc, 0, 0, &HCC0020)
        ReleaseDC(f.Handle, dc)
        g.ReleaseHdc(whdc)
        g.Dispose()
        bmp.Save(strnf & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
        bmp.Dispose()
        If blnmsgbox Then
            MessageBox.Show("saved image: " & vbNewLine & strnf)
        End If
    End Sub
    ''' <summary>
    ''' GetDC on a zero handle returns the whole-screen DC, so the capture takes the area at the
    ''' screen's top-left corner, the task bar included, at the form's size. The file name is fixed,
    ''' so each capture overwrites the previous one.
    ''' </summary>
    Private Sub CatturaFormConTaskBar(ByVal f As Windows.Forms.Form)
        Dim dc As IntPtr = GetDC(IntPtr.Zero)
        Dim bmp As Bitmap = New Bitmap(CInt(f.Width), CInt(f.Height))
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim whdc As IntPtr = g.GetHdc()
        BitBlt(whdc, 0, 0, bmp.Width, bmp.Height, dc, 0, 0, &HCC0020)
        ReleaseDC(IntPtr.Zero, dc)
        g.ReleaseHdc(whdc)
        g.Dispose()
        Dim strImm As String = "immagine.jpg"
        bmp.Save(strImm, System.Drawing.Imaging.ImageFormat.Jpeg)
        bmp.Dispose()
        MessageBox.Show("Immagine salvata: " & strImm)
    End Sub

    ''' <summary>
    ''' Draws a 14x18 ellipse centred on intLeft with a zig-zag of 1-px lines inside it. blnDraw
    ''' False draws the same shapes in the background colour to erase them. gblnBTIconVisibile
    ''' records which state was painted last.
    ''' </summary>
    Public Sub app_PaintBTIcon(ByVal intLeft As Integer, ByVal intTop As Integer, ByVal blnDraw As Boolean)
        Dim bruColor As Brush, bruBack As Brush
        Dim peBack As Pen, peColor As Pen


        If Not blnDraw Then
            peBack = New Pen(gColBackground)

            bruColor = gBruBack
            peColor = New Pen(gColBackground)
            bruBack = gBruBack
            gblnBTIconVisibile = False
        Else
            peBack = New Pen(Color.White)
            bruColor = gBruWhite
            peColor = New Pen(Color.Blue)
            bruBack = gBruBlu
            gblnBTIconVisibile = True
        End If
        gGra.DrawEllipse(peColor, intLeft - 7, intTop - 2, 14, 18)
        gGra.FillEllipse(bruBack, intLeft - 7, intTop - 2, 14, 18)

        peBack.Width = 1
        gGra.DrawLine(peBack, intLeft, intTop, intLeft, intTop + 14)
        gGra.DrawLine(peBack, intLeft, intTop, intLeft + 4, intTop + 4)
        gGra.DrawLine(peBack, intLeft + 4, intTop + 4, intLeft - 4, intTop + 11)
        gGra.DrawLine(peBack, intLeft, intTop + 14, intLeft + 4, intTop + 14 - 4)
        gGra.DrawLine(peBack, intLeft + 4, intTop + 14 - 4, intLeft - 4, intTop + 14 - 11)


    End Sub

End Module
