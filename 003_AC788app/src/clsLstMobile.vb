''' <summary>
''' An owner-drawn list control that paints its rows into the OffScreen image and then copies that
''' image to the screen, using one of three row layouts chosen by the Standard, Doppio and Triplo
''' flags. OnPaint opens gOffScreen on OffScreen and hands off to one of the PaintItems routines.
''' Each of those either repaints every row from vs.Value onward for DrawCount rows, or, when
''' blnSingleItem is set, repaints only the rows whose iitemModify flag is set. The Item*Modify
''' methods rewrite an item in Items, raise its change flags and request such a single-row refresh
''' when the row is on screen. Each PaintSingleItem routine clears those flags again and writes the
''' item back to Items.
''' </summary>
Public Class clsLstMobile
    Inherits OwnerDrawnListBox

    ''' <summary>
    ''' Layout codes used only inside PaintSingleItemDoppio. RV11 puts description and data on one
    ''' line. The codes R11_V11 through R22_V22 pair an IDMODORIGA choice for the description (R
    ''' part) with one for the data (V part). RALLDAT is chosen when an item's itagd is 1.
    ''' </summary>
    Private Enum IDMODOTEXT As Integer
        RV11 = 0
        R11_V11 = 1
        R11_V12 = 2
        R11_V22 = 3
        R12_V11 = 4
        R12_V12 = 5
        R12_V22 = 6
        R22_V11 = 7
        R22_V12 = 8
        R22_V22 = 9
        RALLDAT = 10
    End Enum

    ''' <summary>
    ''' How one string is laid out in a Doppio row: R11 is one line in Font, R12 is one line in
    ''' FontMini, and R22 is two FontMini lines split by Spezza.
    ''' </summary>
    Private Enum IDMODORIGA As Integer
        R11 = 0
        R12 = 1
        R22 = 2
    End Enum
    ''' <summary>
    ''' Layout selectors. Each of the three setters leaves exactly one flag True, and OnPaint tests
    ''' Standard first, then Doppio, and falls back to Triplo. Doppio is the default.
    ''' </summary>
    Private blnStandard As Boolean = False
    Private blnDoppio As Boolean = True
    Private blnTriplo As Boolean = False
    Private intLeftTextItem As Integer = 1
    Private intTopTextItem As Integer = 0
    ''' <summary>
    ''' Colour of the rectangle drawn around the client area after a full repaint.
    ''' </summary>
    Private colBordo As Color = Color.Black
    Private blnGrid As Boolean = False
    ''' <summary>
    ''' Row fill colour for SelectedIndex in the Standard and Doppio layouts. The Triplo layout
    ''' marks selection with an arrow instead.
    ''' </summary>
    Private colBackSel As Color = Color.LightGray
    ''' <summary>
    ''' These alignments are applied to the description text in the Standard and Triplo layouts.
    ''' Doppio always uses its own fixed alignments.
    ''' </summary>
    Private m_saTextAlignHor As StringAlignment = StringAlignment.Near
    Private m_saTextAlignVer As StringAlignment = StringAlignment.Center

    ''' <summary>
    ''' Fallback font for Doppio text that is too wide for Font, and the font for des1 in
    ''' supplementary Triplo rows.
    ''' </summary>
    Private fntMini As New Font("Courier New", 10, FontStyle.Regular)
    Private colMini As Color = Color.Black

    ''' <summary>
    ''' Highlight for items whose magnify field is set. Standard rows use both this colour and
    ''' fntMagnify. Triplo rows use them for the description. Doppio rows take only the colour, for
    ''' the description.
    ''' </summary>
    Private colMagnify As Color = Color.Red
    Private fntMagnify As New Font("Arial", 10, FontStyle.Bold)

    ''' <summary>
    ''' vs starts with Minimum, Maximum and Value all 0, so the paint loops begin at item 0.
    ''' ItemHeight of 1 is only an initial value, and HeightItem is expected to set the real row
    ''' height.
    ''' </summary>
    Public Sub New()
        ItemHeight = 1
        vs.Width = 15
        vs.Minimum = 0
        vs.Maximum = 0
        vs.Value = 0
    End Sub


    Public Property FontMini() As Font
        Get
            Return fntMini
        End Get
        Set(ByVal Value As Font)
            fntMini = Value
        End Set
    End Property
    Public Property ForecolorMini() As Color
        Get
            Return colMini
        End Get
        Set(ByVal Value As Color)
            colMini = Value
        End Set
    End Property
    Public Property ColorBackSel() As Color
        Get
            Return colBackSel
        End Get
        Set(ByVal Value As Color)
            colBackSel = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting True selects Standard and turns Doppio off. Setting False selects Doppio. Triplo is
    ''' always cleared, so one layout stays active.
    ''' </summary>
    Public Property Standard() As Boolean
        Get
            Return blnStandard
        End Get
        Set(ByVal Value As Boolean)
            blnTriplo = False
            If Value = True Then
                blnDoppio = False
            Else
                blnDoppio = True
            End If
            blnStandard = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting False here selects Standard, not Triplo.
    ''' </summary>
    Public Property Doppio() As Boolean
        Get
            Return blnDoppio
        End Get
        Set(ByVal Value As Boolean)
            blnTriplo = False
            If Value = True Then
                blnStandard = False
            Else
                blnStandard = True
            End If
            blnDoppio = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting False falls back to Doppio. Standard is always cleared.
    ''' </summary>
    Public Property Triplo() As Boolean
        Get
            Return blnTriplo
        End Get
        Set(ByVal Value As Boolean)
            blnStandard = False
            If Value = True Then
                blnDoppio = False
            Else
                blnDoppio = True
            End If
            blnTriplo = Value
        End Set
    End Property

    ''' <summary>
    ''' Widths of the first two Triplo columns. intWidth3 is not set from outside:
    ''' PaintSingleItemTriplo recomputes it on every row as whatever width is left over.
    ''' </summary>
    Private intWidth1 As Integer
    Private intWidth2 As Integer
    Private intWidth3 As Integer
    Public Property TriploWidth1() As Integer
        Get
            Return intWidth1
        End Get
        Set(ByVal Value As Integer)
            intWidth1 = Value
        End Set
    End Property
    Public Property TriploWidth2() As Integer
        Get
            Return intWidth2
        End Get
        Set(ByVal Value As Integer)
            intWidth2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Colours and fonts for the second (dat) and third (app) Triplo columns.
    ''' </summary>
    Private colFore2 As Color = Color.White
    Private colFore3 As Color = Color.White
    Private colBack2 As Color = Color.Black
    Private colBack3 As Color = Color.Black
    Private fnt2 As New Font("Courier New", 10, FontStyle.Bold)
    Private fnt3 As New Font("Courier New", 9, FontStyle.Regular)
    ''' <summary>
    ''' Valid only while OnPaint runs, which creates it from OffScreen and disposes it afterwards.
    ''' Every PaintSingleItem and PaintItems routine must therefore be reached through OnPaint.
    ''' </summary>
    Private gOffScreen As Graphics
    Public Property TriploBackcolor2() As Color
        Get
            Return colBack2
        End Get
        Set(ByVal Value As Color)
            colBack2 = Value
        End Set
    End Property
    Public Property TriploBackcolor3() As Color
        Get
            Return colBack3
        End Get
        Set(ByVal Value As Color)
            colBack3 = Value
        End Set
    End Property
    Public Property TriploForecolor2() As Color
        Get
            Return colFore2
        End Get
        Set(ByVal Value As Color)
            colFore2 = Value
        End Set
    End Property
    Public Property TriploForecolor3() As Color
        Get
            Return colFore3
        End Get
        Set(ByVal Value As Color)
            colFore3 = Value
        End Set
    End Property
    Public Property TriploFont2() As Font
        Get
            Return fnt2
        End Get
        Set(ByVal Value As Font)
            fnt2 = Value
        End Set
    End Property
    Public Property TriploFont3() As Font
        Get
            Return fnt3
        End Get
        Set(ByVal Value As Font)
            fnt3 = Value
        End Set
    End Property
    Public Property MagnifyColor() As Color
        Get
            Return colMagnify
        End Get
        Set(ByVal Value As Color)
            colMagnify = Value
        End Set
    End Property
    Public Property MagnifyFont() As Font
        Get
            Return fntMagnify
        End Get
        Set(ByVal Value As Font)
            fntMagnify = Value
        End Set
    End Property
    Public Property KeysEvent() As Boolean
        Get
            Return blnKeysEvent
        End Get
        Set(ByVal Value As Boolean)
            blnKeysEvent = Value
        End Set
    End Property
    Public Property StandardTextAlignHor() As StringAlignment
        Get
            Return m_saTextAlignHor
        End Get
        Set(ByVal Value As StringAlignment)
            m_saTextAlignHor = Value
        End Set
    End Property
    Public Property StandardTextAlignVer() As StringAlignment
        Get
            Return m_saTextAlignVer
        End Get
        Set(ByVal Value As StringAlignment)
            m_saTextAlignVer = Value
        End Set
    End Property
    Public Property ScrollVerticalVisible() As Boolean
        Get
            Return vsSetResetVisible
        End Get
        Set(ByVal Value As Boolean)
            vsSetResetVisible = Value
        End Set
    End Property
    Public ReadOnly Property ScrollVerticalPresent() As Boolean
        Get
            Return VsIsPresent
        End Get
    End Property
    Public Property LeftTextItem() As Integer
        Get
            Return intLeftTextItem
        End Get
        Set(ByVal Value As Integer)
            intLeftTextItem = Value
        End Set
    End Property
    Public Property TopTextItem() As Integer
        Get
            Return intTopTextItem
        End Get
        Set(ByVal Value As Integer)
            intTopTextItem = Value
        End Set
    End Property
    ''' <summary>
    ''' ItemHeight is both the height of each row and the vertical step between rows. Every paint
    ''' routine places a row's top at (index - vs.Value) * ItemHeight.
    ''' </summary>
    Public Property HeightItem() As Integer
        Get
            Return ItemHeight
        End Get
        Set(ByVal Value As Integer)
            ItemHeight = Value
        End Set
    End Property
    Public Property ColFrame() As Color
        Get
            Return colBordo
        End Get
        Set(ByVal Value As Color)
            colBordo = Value
        End Set
    End Property
    Public Property Grid() As Boolean
        Get
            Return blnGrid
        End Get
        Set(ByVal Value As Boolean)
            blnGrid = Value
        End Set
    End Property

    ''' <summary>
    ''' Requests a Refresh only when EnsureVisible returns False.
    ''' </summary>
    Public Sub ItemVisible(ByVal index As Integer)
        Dim blnRes As Boolean = EnsureVisible(index)
        If blnRes = False Then
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The previous Visible value is saved and restored. Svuota and the Refresh run while the
    ''' control is hidden, and a control that was already hidden stays hidden.
    ''' </summary>
    Public Sub ItemsClear()
        Dim blnVisib As Boolean = Visible
        Visible = False
        Svuota()
        Refresh()
        Visible = blnVisib
    End Sub

    ''' <summary>
    ''' Any negative index appends the item. Zero or more inserts it at that position and shifts
    ''' later items down. Recalculate runs after every addition.
    ''' </summary>
    Public Sub ItemAdd(ByVal o As Object, Optional ByVal index As Integer = -1)
        If index > -1 Then
            Items.Insert(index, o)
        Else
            Items.Add(o)
        End If
        Recalculate()
    End Sub
    ''' <summary>
    ''' c is handed unchanged to Items.AddRange, so it must be something AddRange accepts.
    ''' Recalculate runs once for the whole batch.
    ''' </summary>
    Public Sub ItemsAdd(ByVal c As Object)
        Items.AddRange(c)
        Recalculate()
    End Sub
    ''' <summary>
    ''' Picks black or white text from the sum of R, G and B, which ranges from 0 to 765. A sum
    ''' above 256 gives black, otherwise white: (100,100,100) sums to 300 and gives black,
    ''' (80,80,80) sums to 240 and gives white. Color.Empty returns black before any sum is taken.
    ''' </summary>
    Private Function CalcTextColor(ByVal backgroundColor As Color) As Color

        If backgroundColor.Equals(Color.Empty) Then
            Return Color.Black
        End If

        Dim currentColorValue As Long

        currentColorValue = backgroundColor.R
        currentColorValue += backgroundColor.G
        currentColorValue += backgroundColor.B

        If currentColorValue > 256 Then
            Return Color.Black
        Else
            Return Color.White
        End If

    End Function
    ''' <summary>
    ''' Splits str at whitespace and adds up each word's width plus one space width. Words added
    ''' while the running total is below w go to str1, and all later words go to str2, since the
    ''' total only grows. Example with w = 100, space 5 and word widths 30, 40, 50: the totals are
    ''' 35, 80 and 135, so the first two words go to str1 and the third to str2. Every word is
    ''' followed by a space. str2 is empty only when everything fitted.
    ''' </summary>
    Private Sub Spezza(ByVal str As String, ByVal w As Integer, ByRef str1 As String, ByRef str2 As String, ByVal f As Font, ByVal g As Graphics)
        Dim index As Integer
        Dim ss() As String
        Dim spaceWidth, SepLen As Double
        Dim sizeWord As SizeF

        str1 = ""
        str2 = ""
        ss = str.Split()
        SepLen = 0.0
        spaceWidth = g.MeasureString(" ", f).Width
        For index = 0 To ss.Length - 1
            sizeWord = g.MeasureString(ss(index), f)
            SepLen += sizeWord.Width + spaceWidth
            If SepLen < w Then
                str1 += ss(index) & " "
            Else
                str2 += ss(index) & " "
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws one Doppio row. It measures des and dat in Font and FontMini against the usable width,
    ''' picks an IDMODOTEXT layout and draws the text. A selected row gets the selection fill, and
    ''' grid and change flags are handled last. Rows whose itagd is 1 take a separate multi-line
    ''' path.
    ''' </summary>
    Private Sub PaintSingleItemDoppio(ByVal index As Integer)
        Dim sdes, sdat As String
        Dim sdestmp1, sdattmp1 As String
        Dim sdestmp2, sdattmp2 As String
        Dim stmp1, stmp2, stmp3, stmp4 As String
        Dim ssfdes, ssfdat As SizeF
        Dim ssfdesMini, ssfdatMini As SizeF
        Dim sfOriginal As New StringFormat
        Dim intAdd, intHorizYC, intItemHeight, y As Integer
        Dim udtc As UDT_LSTCOLITEM
        Dim rit As LSTITEM
        Dim eModoTextDes, eModoTextDat As IDMODORIGA
        Dim eModoOriga As IDMODOTEXT
        Dim forecolorTmp, forecolore As Color

        sdestmp1 = Nothing
        sdattmp1 = Nothing
        sdestmp2 = Nothing
        sdattmp2 = Nothing
        stmp1 = Nothing
        stmp2 = Nothing
        stmp3 = Nothing
        stmp4 = Nothing

        ' Row top relative to the client area. For example, index 7 with vs.Value 5 and ItemHeight
        ' 40 gives 80.
        intHorizYC = (index - vs.Value) * ItemHeight
        udtc = Items(index)
        sdes = udtc.des
        sdat = udtc.dat
        rit = udtc.itemtype

        ssfdes = gOffScreen.MeasureString(sdes, Font)
        ssfdat = gOffScreen.MeasureString(sdat, Font)
        ssfdesMini = gOffScreen.MeasureString(sdes, FontMini)
        ssfdatMini = gOffScreen.MeasureString(sdat, FontMini)
        ' Despite its name, y holds the usable text width: the client width minus vs.Width when vs
        ' is visible, otherwise minus 2. For example, 240 - 15 = 225.
        y = ClientSize.Width - IIf(vs.Visible = True, vs.Width, 2)
        intItemHeight = ItemHeight

        ' A data string wider than two rows in FontMini, on an item whose itagd is 0, is split
        ' into two list items. The overflow part (stmp4, itagd 1) is inserted at index first, then
        ' the original description with the first two lines is inserted at the same index, which
        ' pushes the overflow item to index + 1. After that the code re-measures the shortened
        ' strings.
        If ssfdatMini.Width > (2 * y) And udtc.itagd = IDMODOTEXT.RV11 Then
            Spezza(sdat, y, stmp1, stmp2, FontMini, gOffScreen)
            Spezza(stmp2, y, stmp3, stmp4, FontMini, gOffScreen)
            Items.RemoveAt(index)
            udtc.des = ""
            udtc.dat = stmp4
            udtc.itagd = 1
            Items.Insert(index, udtc)
            udtc.des = sdes
            udtc.dat = stmp1 & " " & stmp3
            udtc.itagd = 0
            Items.Insert(index, udtc)
            Recalculate()
            sdes = udtc.des
            sdat = udtc.dat
            ssfdes = gOffScreen.MeasureString(sdes, Font)
            ssfdat = gOffScreen.MeasureString(sdat, Font)
            ssfdesMini = gOffScreen.MeasureString(sdes, FontMini)
            ssfdatMini = gOffScreen.MeasureString(sdat, FontMini)
        End If
        ' -1 means no layout has been chosen yet. The eModoOriga = -1 test below depends on this
        ' starting value.
        eModoTextDat = -1
        eModoTextDes = -1
        eModoOriga = -1
        ' Continuation rows (itagd = 1) show only data, broken into FontMini lines of width y by
        ' repeated Spezza passes. The four temporary strings serve as line buffers 1 to 4, and the
        ' passes stop as soon as the remainder is empty, so at most four lines are kept.
        If udtc.itagd = 1 Then
            eModoOriga = IDMODOTEXT.RALLDAT
            sdestmp1 = ""
            sdestmp2 = ""
            sdattmp1 = ""
            sdattmp2 = ""
            stmp1 = sdat
            Spezza(stmp1, y, stmp2, stmp3, FontMini, gOffScreen)
            sdestmp1 = stmp2
            If stmp3 <> "" Then
                stmp1 = stmp3
                Spezza(stmp1, y, stmp2, stmp3, FontMini, gOffScreen)
                sdestmp2 = stmp2
                If stmp3 <> "" Then
                    stmp1 = stmp3
                    Spezza(stmp1, y, stmp2, stmp3, FontMini, gOffScreen)
                    sdattmp1 = stmp2
                    If stmp3 <> "" Then
                        stmp1 = stmp3
                        Spezza(stmp1, y, stmp2, stmp3, FontMini, gOffScreen)
                        sdattmp2 = stmp2
                    End If
                End If
            End If
        Else
            ' Both strings fit side by side in Font, so RV11 is chosen and no separate per-string
            ' choice is made.
            If ssfdes.Width + ssfdat.Width < y Then
                eModoOriga = IDMODOTEXT.RV11
            Else

                ' Each string independently takes the first choice that fits: Font, then FontMini,
                ' then two FontMini lines. For example, with y = 225, a description 250 wide in
                ' Font and 200 wide in FontMini gets R12.
                If ssfdes.Width < y Then
                    eModoTextDes = IDMODORIGA.R11
                ElseIf ssfdesMini.Width < y Then
                    eModoTextDes = IDMODORIGA.R12
                Else
                    eModoTextDes = IDMODORIGA.R22
                    Spezza(sdes, y, sdestmp1, sdestmp2, FontMini, gOffScreen)
                End If

                If ssfdat.Width < y Then
                    eModoTextDat = IDMODORIGA.R11
                ElseIf ssfdatMini.Width < y Then
                    eModoTextDat = IDMODORIGA.R12
                Else
                    eModoTextDat = IDMODORIGA.R22
                    Spezza(sdat, y, sdattmp1, sdattmp2, FontMini, gOffScreen)
                End If
            End If
            ' Combines the two per-string choices into one of nine codes. The description choice
            ' selects the group and the data choice selects the member.
            If eModoOriga = -1 Then
                Select Case eModoTextDes
                    Case IDMODORIGA.R11
                        Select Case eModoTextDat
                            Case IDMODORIGA.R11
                                eModoOriga = IDMODOTEXT.R11_V11
                            Case IDMODORIGA.R12
                                eModoOriga = IDMODOTEXT.R11_V12
                            Case IDMODORIGA.R22
                                eModoOriga = IDMODOTEXT.R11_V22
                        End Select
                    Case IDMODORIGA.R12
                        Select Case eModoTextDat
                            Case IDMODORIGA.R11
                                eModoOriga = IDMODOTEXT.R12_V11
                            Case IDMODORIGA.R12
                                eModoOriga = IDMODOTEXT.R12_V12
                            Case IDMODORIGA.R22
                                eModoOriga = IDMODOTEXT.R12_V22
                        End Select
                    Case IDMODORIGA.R22
                        Select Case eModoTextDat
                            Case IDMODORIGA.R11
                                eModoOriga = IDMODOTEXT.R22_V11
                            Case IDMODORIGA.R12
                                eModoOriga = IDMODOTEXT.R22_V12
                            Case IDMODORIGA.R22
                                eModoOriga = IDMODOTEXT.R22_V22
                        End Select
                End Select
            End If
        End If

        'VIDEO
        If index = SelectedIndex Then
            ' The selected row is filled with colBackSel. The fill is 2 pixels narrower when vs is
            ' visible.
            gOffScreen.FillRectangle(New SolidBrush(colBackSel), 1, intHorizYC + 1, IIf(vs.Visible, y - 2, y), intItemHeight - 1)
            forecolorTmp = ForeColor
            forecolore = colMini
        Else
            ' An unselected row is refilled only during a single-row refresh. A full repaint has
            ' already cleared the whole client area with BackColor.
            If udtc.iitemModify Then
                gOffScreen.FillRectangle(New SolidBrush(BackColor), 1, intHorizYC + 1, IIf(vs.Visible, y - 2, y), intItemHeight - 1)
            End If
            forecolorTmp = ForeColor
            forecolore = colMini
        End If
        'SOTTORIGA DES
        Select Case rit
            ' Inactive rows grey out both strings. The magnify check that follows can still
            ' recolour the description, but never the data.
            Case LSTITEM.NOACTIVE
                forecolorTmp = Color.Gray
                forecolore = Color.Gray
        End Select
        If udtc.magnify Then forecolorTmp = MagnifyColor
        '  RIGA PIENA
        Select Case eModoOriga
            ' Continuation lines sit at 1/5 to 4/5 of the row height, each shifted up by intAdd =
            ' ItemHeight/5 + 1, and are all drawn in the data colour. With ItemHeight 50, intAdd
            ' is 11 and the line tops fall at -1, 9, 19 and 29 from the row top. Each line is
            ' drawn only if its buffer is non-empty.
            Case IDMODOTEXT.RALLDAT
                'TESTO
                intAdd = (intItemHeight / 5 + 1)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp1, FontMini, New SolidBrush(forecolore), 2, intHorizYC + (1 * intItemHeight) / 5 - intAdd, sfOriginal)
                If sdestmp2 <> "" Then
                    sfOriginal.Alignment = StringAlignment.Near
                    gOffScreen.DrawString(sdestmp2, FontMini, New SolidBrush(forecolore), 2, intHorizYC + (2 * intItemHeight) / 5 - intAdd, sfOriginal)
                    If sdattmp1 <> "" Then
                        sfOriginal.Alignment = StringAlignment.Near
                        gOffScreen.DrawString(sdattmp1, FontMini, New SolidBrush(forecolore), 2, intHorizYC + (3 * intItemHeight) / 5 - intAdd, sfOriginal)
                        If sdattmp2 <> "" Then
                            sfOriginal.Alignment = StringAlignment.Near
                            gOffScreen.DrawString(sdattmp2, FontMini, New SolidBrush(forecolore), 2, intHorizYC + (4 * intItemHeight) / 5 - intAdd, sfOriginal)
                        End If
                    End If
                End If
            ' The description is drawn left from x 2. The data uses Far alignment anchored at x =
            ' y - 2, so it ends at the right edge. Both are vertically centred on the
            ' description's height.
            Case IDMODOTEXT.RV11
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, Font, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 2 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Far
                gOffScreen.DrawString(sdat, Font, New SolidBrush(forecolore), y - 2, intHorizYC + intItemHeight / 2 - ssfdes.Height / 2, sfOriginal)
            ' Two lines centred at 1/3 and 2/3 of the row height, for example 20 and 40 when
            ' ItemHeight is 60. The only difference among the R11 and R12 cases is which font each
            ' string uses.
            Case IDMODOTEXT.R11_V11
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, Font, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 3 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdat, Font, New SolidBrush(forecolore), 2, intHorizYC + 2 * intItemHeight / 3 - ssfdat.Height / 2, sfOriginal)
            Case IDMODOTEXT.R11_V12
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, Font, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 3 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdat, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 2 * intItemHeight / 3 - ssfdat.Height / 2, sfOriginal)
            ' The description is centred at 1/4 of the row. The two data lines start at 2/4 and
            ' 3/4, each lifted by intAdd = H/8 - miniHeight/2 + H/10. With H 80 and a FontMini
            ' height of 16, intAdd is 10 - 8 + 8 = 10, so the lines start at 30 and 50.
            Case IDMODOTEXT.R11_V22
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, Font, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 4 - ssfdes.Height / 2, sfOriginal)
                'DATO
                intAdd = intItemHeight / 8 - ssfdesMini.Height / 2 + intItemHeight / 10
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdattmp1, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 2 * intItemHeight / 4 - intAdd, sfOriginal)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdattmp2, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 3 * intItemHeight / 4 - intAdd, sfOriginal)
            Case IDMODOTEXT.R12_V11
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 3 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdat, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 2 * intItemHeight / 3 - ssfdat.Height / 2, sfOriginal)
            Case IDMODOTEXT.R12_V12
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 3 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdat, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 2 * intItemHeight / 3 - ssfdat.Height / 2, sfOriginal)
            Case IDMODOTEXT.R12_V22
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdes, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 4 - ssfdes.Height / 2, sfOriginal)
                'DATO
                intAdd = intItemHeight / 8 - ssfdesMini.Height / 2 + intItemHeight / 10
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdattmp1, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 2 * intItemHeight / 4 - intAdd, sfOriginal)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdattmp2, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 3 * intItemHeight / 4 - intAdd, sfOriginal)

            ' Description lines at 1/4 and 2/4, and a single data line at 3/4.
            Case IDMODOTEXT.R22_V11
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp1, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 4 - ssfdes.Height / 2, sfOriginal)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp2, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + 2 * intItemHeight / 4 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdat, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 3 * intItemHeight / 4 - ssfdat.Height / 2, sfOriginal)
            Case IDMODOTEXT.R22_V12
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp1, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 4 - ssfdes.Height / 2, sfOriginal)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp2, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + 2 * intItemHeight / 4 - ssfdes.Height / 2, sfOriginal)
                'DATO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdat, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 3 * intItemHeight / 4 - ssfdat.Height / 2, sfOriginal)
            ' Four lines at fifths of the row. The data lines are lifted by intAdd = H/10 -
            ' miniHeight/2 + H/10. With H 100 and a FontMini height of 16, intAdd is 12, so the
            ' data lines start at 48 and 68.
            Case IDMODOTEXT.R22_V22
                'TESTO
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp1, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + intItemHeight / 5 - ssfdes.Height / 2, sfOriginal)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdestmp2, FontMini, New SolidBrush(forecolorTmp), 2, intHorizYC + 2 * intItemHeight / 5 - ssfdes.Height / 2, sfOriginal)
                'DATO
                intAdd = intItemHeight / 10 - ssfdesMini.Height / 2 + intItemHeight / 10
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdattmp1, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 3 * intItemHeight / 5 - intAdd, sfOriginal)
                sfOriginal.Alignment = StringAlignment.Near
                gOffScreen.DrawString(sdattmp2, FontMini, New SolidBrush(forecolore), 2, intHorizYC + 4 * intItemHeight / 5 - intAdd, sfOriginal)
        End Select
        ' The grid line goes on the row's top edge. It is skipped for the row at the top of the
        ' client area, where the border is drawn.
        If blnGrid Then
            If intHorizYC > 0 Then gOffScreen.DrawLine(New Pen(Color.Gray), 1, intHorizYC, y, intHorizYC)
        End If
        ' The flags are cleared and the item is written back to Items, so the next single-row
        ' refresh skips this row. Items is written to only if some flag was set.
        If udtc.iitemModify Or udtc.itypeModify Or udtc.imagnifyModify Then
            If udtc.iitemModify Then udtc.iitemModify = False
            If udtc.itypeModify Then udtc.itypeModify = False
            If udtc.imagnifyModify Then udtc.imagnifyModify = False
            Items(index) = udtc
        End If
    End Sub

    ''' <summary>
    ''' Draws one Standard row, showing only des. The background is always refilled (colBackSel when
    ''' selected), which lets this routine serve full and single-row repaints alike.
    ''' </summary>
    Private Sub PaintSingleItemStandard(ByVal index As Integer)
        Dim backcolore, forecolore As Color
        Dim sfOriginal As New StringFormat
        Dim fntLoc As Font = Font
        Dim y As Integer = (index - vs.Value) * ItemHeight
        Dim udtc As UDT_LSTCOLITEM = Items(index)
        Dim rectItem As Rectangle
        Dim subSize As SizeF
        Dim sizeMainvisible, subItemHeight As Integer

        sizeMainvisible = ClientSize.Width - IIf(vs.Visible = True, vs.Width, 2)
        subItemHeight = ItemHeight
        backcolore = BackColor
        If index = SelectedIndex Then backcolore = colBackSel
        forecolore = ForeColor
        If udtc.magnify Then
            forecolore = colMagnify
            fntLoc = fntMagnify
        End If
        ' The fill rectangle is 2 pixels narrower when vs is visible, which keeps it clear of the
        ' border.
        rectItem = New Rectangle(1, y + 1, IIf(vs.Visible, sizeMainvisible - 2, sizeMainvisible), subItemHeight - 1)
        gOffScreen.FillRectangle(New SolidBrush(backcolore), rectItem)
        sfOriginal.Alignment = m_saTextAlignHor
        subSize = gOffScreen.MeasureString(udtc.des, fntLoc)
        ' Vertical alignment is applied only when the text fits the row width. Wider text keeps
        ' the default Near line alignment, so wrapped lines start at the row top.
        If subSize.Width < rectItem.Width Then
            sfOriginal.LineAlignment = m_saTextAlignVer
        End If
        ' Only items of type STANDARD use the normal or magnify colour. Every other item type is
        ' drawn in gray.
        gOffScreen.DrawString(udtc.des, fntLoc, IIf(udtc.itemtype = LSTITEM.STANDARD, New SolidBrush(forecolore), New SolidBrush(Color.Gray)), rectItem, sfOriginal)
        If blnGrid Then
            If y > 0 Then gOffScreen.DrawLine(New Pen(Color.Gray), 1, y, sizeMainvisible, y)
        End If
        If udtc.iitemModify Or udtc.itypeModify Or udtc.imagnifyModify Then
            If udtc.iitemModify Then udtc.iitemModify = False
            If udtc.itypeModify Then udtc.itypeModify = False
            If udtc.imagnifyModify Then udtc.imagnifyModify = False
            Items(index) = udtc
        End If
    End Sub

    ''' <summary>
    ''' Draws one Triplo row in three columns separated by 1-pixel gaps. Column 1 holds des behind a
    ''' margin for the selection arrow. Column 2 holds dat or a check box. Column 3 holds app and
    ''' gets whatever width remains. For example, with a client width of 240 and vs visible, the
    ''' usable width is 223, so column widths 120 and 60 leave 43 for column 3. With widths 150 and
    ''' 80 the remainder is -7: column 3 is dropped and w2 shrinks to 63.
    ''' </summary>
    Private Sub PaintSingleItemTriplo(ByVal index As Integer)
        Dim rect1, rect2, rect3 As Rectangle
        Dim w1, h1, w3, w2, x, y, j, sizeMainvisible, subItemHeight As Integer
        Dim backcolore, forecolore2, forecolore3 As Color
        Dim sfOriginal As New StringFormat
        Dim f As Font
        Dim radio As Boolean = False
        Dim suppl As Boolean = False
        Dim y1 As Integer = (index - vs.Value) * ItemHeight
        Dim udtc As UDT_LSTCOLITEM = Items(index)
        Dim penRadio As Pen
        Dim rectangle2 As Rectangle

        sizeMainvisible = ClientSize.Width - IIf(vs.Visible = True, vs.Width + 2, 2)
        subItemHeight = ItemHeight
        ' j is the height of the selection arrow. Column 1 text also starts after a margin of 3 +
        ' j/2 + 3. For ItemHeight 40, j is 36 and the margin is 24.
        j = subItemHeight - 4
        intWidth3 = sizeMainvisible - intWidth1 - intWidth2
        w1 = intWidth1
        w2 = IIf(intWidth3 > 0, intWidth2, intWidth2 - IIf(vs.Visible, vs.Width + 2, 2))
        w3 = intWidth3
        ' Picks the description colour (stored in backcolore) and the column colours by type.
        ' SUPPLEMENTARE types add des1 and dat1. RADIO types draw a box in column 2. NOACTIVE
        ' types are all gray.
        Select Case udtc.itemtype
            Case LSTITEM.STANDARD
                backcolore = ForeColor
                forecolore2 = colFore2
                forecolore3 = colFore3
            Case LSTITEM.STANDARD_SUPPLEMENTARE
                suppl = True
                backcolore = ForeColor
                forecolore2 = colFore2
                forecolore3 = colFore3
            Case LSTITEM.NOACTIVE
                backcolore = Color.Gray
                forecolore2 = Color.Gray
                forecolore3 = Color.Gray
            Case LSTITEM.NOACTIVE_SUPPLEMENTARE
                suppl = True
                backcolore = Color.Gray
                forecolore2 = Color.Gray
                forecolore3 = Color.Gray
            Case LSTITEM.STANDARD_RADIO
                radio = True
                backcolore = ForeColor
                forecolore2 = colFore2
                forecolore3 = colFore3
            Case LSTITEM.NOACTIVE_RADIO
                radio = True
                backcolore = Color.Gray
                forecolore2 = Color.Gray
                forecolore3 = Color.Gray
        End Select
        ' Not binds tighter than Or. The block runs on a full repaint (iitemModify False) or when
        ' the type or magnify flag is set. A single-row refresh that changed only dat therefore
        ' redraws column 2 and leaves columns 1 and 3 as they are in OffScreen.
        If Not udtc.iitemModify Or udtc.itypeModify Or udtc.imagnifyModify Then
            f = Font
            If udtc.itypeModify Or udtc.imagnifyModify Then
                udtc.itypeModify = False
                udtc.imagnifyModify = False
                Items(index) = udtc
            End If
            If udtc.magnify Then
                backcolore = colMagnify
                f = fntMagnify
            End If
            ' Column 1 is filled with BackColor. The text rectangle is then moved right past the
            ' arrow margin, so the arrow area stays cleared.
            rect2 = New Rectangle(1, y1 + 1, w1, subItemHeight - 1)
            gOffScreen.FillRectangle(New SolidBrush(BackColor), rect2)
            If (w3 > 0) Then
                rect3 = New Rectangle(1 + w1 + 1 + w2 + 1, y1 + 1, w3, subItemHeight - 1)
                gOffScreen.FillRectangle(New SolidBrush(colBack3), rect3)
            End If
            rect2.X = rect2.X + 3 + j / 2 + 3
            rect2.Width = rect2.Width - (3 + j / 2 + 3)
            ' In supplementary rows, des1 is drawn in FontMini at the top right of column 1. des
            ' is then drawn into the same rectangle with the configured alignment.
            If suppl = True Then
                sfOriginal.Alignment = StringAlignment.Far
                sfOriginal.LineAlignment = StringAlignment.Near
                gOffScreen.DrawString(udtc.des1, FontMini, New SolidBrush(backcolore), rect2, sfOriginal)
            End If
            sfOriginal.Alignment = m_saTextAlignHor
            sfOriginal.LineAlignment = m_saTextAlignVer
            gOffScreen.DrawString(udtc.des, f, New SolidBrush(backcolore), rect2, sfOriginal)
            If w3 > 0 Then
                sfOriginal.Alignment = StringAlignment.Center
                gOffScreen.DrawString(udtc.app, fnt3, New SolidBrush(forecolore3), rect3, sfOriginal)
            End If
        End If
        ' Column 2 is repainted on every call. That is why a data-only change still shows up even
        ' when the block above is skipped.
        rect1 = New Rectangle(1 + w1 + 1, y1 + 1, w2 - 1, subItemHeight - 1)
        gOffScreen.FillRectangle(New SolidBrush(colBack2), rect1)
        If radio = False Then
            If suppl = True Then
                sfOriginal.LineAlignment = StringAlignment.Near
                sfOriginal.Alignment = StringAlignment.Far
                ' Supplementary rows stack dat and dat1 on two lines, separated by vbLf, anchored
                ' top-right.
                gOffScreen.DrawString(udtc.dat & vbLf & udtc.dat1, fnt2, New SolidBrush(forecolore2), rect1, sfOriginal)
            Else
                sfOriginal.LineAlignment = m_saTextAlignVer
                sfOriginal.Alignment = StringAlignment.Far
                gOffScreen.DrawString(udtc.dat, fnt2, New SolidBrush(forecolore2), rect1, sfOriginal)
            End If
        Else
            ' The box is a square whose side is 7/12 of the row height, centred in column 2. For
            ' ItemHeight 48 the side is 28, placed 10 pixels from the row top. Any dat other than
            ' "0" adds an X whose arms are inset by the pen width plus 2, giving 20-pixel
            ' diagonals with a 2-pixel pen.
            penRadio = New Pen(forecolore2)
            penRadio.Width = 2.0!
            w1 = 7 * subItemHeight / 12
            h1 = (subItemHeight - w1) / 2
            rectangle2 = New Rectangle(rect1.X + (w2 - w1) / 2, y1 + (subItemHeight - w1) / 2, w1, w1)
            gOffScreen.DrawRectangle(penRadio, rectangle2)
            If udtc.dat <> "0" Then
                x = rectangle2.X + penRadio.Width + 2
                y = rectangle2.Y + penRadio.Width + 2
                gOffScreen.DrawLine(penRadio, x, y, CInt(x + (w1 - 4 - 2 * penRadio.Width)), CInt(y + (w1 - 4 - 2 * penRadio.Width)))
                gOffScreen.DrawLine(penRadio, CInt(x + (w1 - 4 - 2 * penRadio.Width)), y, x, CInt(y + (w1 - 4 - 2 * penRadio.Width)))
            End If
        End If
        ' The selection arrow is a filled triangle at the left margin. With j 36 its points are
        ' (3, top+2), (21, top+20) and (3, top+38).
        If index = SelectedIndex Then
            Dim selectionArrow(2) As Point
            Dim i2 As Integer = 0
            selectionArrow(i2).X = 3
            selectionArrow(i2).Y = y1 + 2
            i2 += 1
            selectionArrow(i2).X = 3 + j / 2
            selectionArrow(i2).Y = y1 + 2 + j / 2
            i2 += 1
            selectionArrow(i2).X = 3
            selectionArrow(i2).Y = y1 + 2 + j

            gOffScreen.DrawPolygon(New Pen(ForeColor), selectionArrow)
            gOffScreen.FillPolygon(New SolidBrush(ForeColor), selectionArrow)
        End If
        If blnGrid Then
            If y1 > 0 Then gOffScreen.DrawLine(New Pen(Color.Gray), 1, y1, sizeMainvisible, y1)
        End If
        ' Only iitemModify is left to clear here. The type and magnify flags were already cleared
        ' inside the block above.
        If udtc.iitemModify Then
            udtc.iitemModify = False
            Items(index) = udtc
        End If
    End Sub

    ''' <summary>
    ''' Stores strval as des. Passing MAGNIFY toggles magnify, so two calls undo each other, and
    ''' leaves itemtype unchanged. Any other type is stored, and itypeModify is raised only if the
    ''' type actually differs. A repaint happens only when index lies in the visible range from
    ''' vs.Value to vs.Value + DrawCount - 1. In that case iitemModify is set and Refresh runs with
    ''' blnSingleItem True, which redraws just this row.
    ''' </summary>
    Public Sub ItemStandardModify(ByVal index As Integer, ByVal strval As String, ByVal itemtype As LSTITEM)
        Dim puntoudtc As UDT_LSTCOLITEM = Items(index)
        puntoudtc.des = strval
        If itemtype <> LSTITEM.MAGNIFY Then
            If puntoudtc.itemtype <> itemtype Then
                puntoudtc.itemtype = itemtype
                puntoudtc.itypeModify = True
            End If
        Else
            puntoudtc.imagnifyModify = True
            puntoudtc.magnify = Not puntoudtc.magnify
        End If
        Items(index) = puntoudtc
        If index >= vs.Value And index < vs.Value + DrawCount Then
            puntoudtc.iitemModify = True
            Items(index) = puntoudtc
            blnSingleItem = True
            Refresh()
            blnSingleItem = False
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as ItemStandardModify, except that strval replaces dat instead of des.
    ''' </summary>
    Public Sub ItemDoppioModify(ByVal index As Integer, ByVal strval As String, ByVal itemtype As LSTITEM)
        Dim puntoudtc As UDT_LSTCOLITEM = Items(index)
        puntoudtc.dat = strval
        If itemtype <> LSTITEM.MAGNIFY Then
            If puntoudtc.itemtype <> itemtype Then
                puntoudtc.itemtype = itemtype
                puntoudtc.itypeModify = True
            End If
        Else
            puntoudtc.imagnifyModify = True
            puntoudtc.magnify = Not puntoudtc.magnify
        End If
        Items(index) = puntoudtc
        If index >= vs.Value And index < vs.Value + DrawCount Then
            puntoudtc.iitemModify = True
            Items(index) = puntoudtc
            blnSingleItem = True
            Refresh()
            blnSingleItem = False
        End If
    End Sub

    ''' <summary>
    ''' strval always replaces dat. A non-empty strval1 goes to des1 when the item is supplementary
    ''' and CHANGEDES1 is passed. CHANGEDES1 is then swapped for the current type, so the type does
    ''' not change. With any other type on a supplementary item, strval1 goes to dat1, and on a
    ''' non-supplementary item it goes to des. Empty strval1 or strapp1 leave those fields
    ''' unchanged, so this method cannot blank them.
    ''' </summary>
    Public Sub ItemTriploModify(ByVal index As Integer, ByVal strval As String, ByVal itemtype As LSTITEM, Optional ByVal strval1 As String = "", Optional ByVal strapp1 As String = "")
        Dim puntoudtc As UDT_LSTCOLITEM = Items(index)
        puntoudtc.dat = strval
        If strval1 <> "" Then
            If puntoudtc.itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE Or puntoudtc.itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                If itemtype = LSTITEM.CHANGEDES1 Then
                    itemtype = puntoudtc.itemtype
                    puntoudtc.itypeModify = True
                    puntoudtc.des1 = strval1
                Else
                    puntoudtc.dat1 = strval1
                End If
            Else
                puntoudtc.des = strval1
                puntoudtc.itypeModify = True
            End If
        End If
        If strapp1 <> "" Then
            puntoudtc.app = strapp1
            puntoudtc.itypeModify = True
        End If
        If itemtype <> LSTITEM.MAGNIFY Then
            If puntoudtc.itemtype <> itemtype Then
                puntoudtc.itemtype = itemtype
                puntoudtc.itypeModify = True
            End If
        Else
            puntoudtc.imagnifyModify = True
            puntoudtc.magnify = Not puntoudtc.magnify
        End If
        Items(index) = puntoudtc
        If index >= vs.Value And index < vs.Value + DrawCount Then
            puntoudtc.iitemModify = True
            Items(index) = puntoudtc
            blnSingleItem = True
            Refresh()
            blnSingleItem = False
        End If
    End Sub

    ''' <summary>
    ''' In single-row mode only the flagged rows in the visible range are drawn, with no background
    ''' clear and no border. Everything else comes from the previous OffScreen contents. A full
    ''' paint clears the client area, draws every visible row and finishes with the border, narrowed
    ''' by vs.Width + 1 when vs is visible.
    ''' </summary>
    Private Sub PaintItemsStandard()
        Dim index As Integer
        Dim uu As UDT_LSTCOLITEM
        If blnSingleItem Then
            For index = vs.Value To vs.Value + DrawCount - 1
                uu = Items(index)
                If uu.iitemModify Then
                    PaintSingleItemStandard(index)
                End If
            Next
        Else
            gOffScreen.FillRectangle(New SolidBrush(BackColor), ClientRectangle)
            For index = vs.Value To vs.Value + DrawCount - 1
                PaintSingleItemStandard(index)
            Next
            gOffScreen.DrawRectangle(New Pen(colBordo), 0, 0, ClientSize.Width - IIf(vs.Visible = True, vs.Width + 1, 1), ClientSize.Height - 1)
        End If
    End Sub
    ''' <summary>
    ''' Follows the same two-mode pattern as PaintItemsStandard, using the Doppio row painter.
    ''' </summary>
    Private Sub PaintItemsDoppio()
        Dim index As Integer
        Dim uu As UDT_LSTCOLITEM
        If blnSingleItem Then
            For index = vs.Value To vs.Value + DrawCount - 1
                uu = Items(index)
                If uu.iitemModify Then
                    PaintSingleItemDoppio(index)
                End If
            Next
        Else
            gOffScreen.FillRectangle(New SolidBrush(BackColor), ClientRectangle)
            For index = vs.Value To vs.Value + DrawCount - 1
                PaintSingleItemDoppio(index)
            Next
            gOffScreen.DrawRectangle(New Pen(colBordo), 0, 0, ClientSize.Width - IIf(vs.Visible = True, vs.Width + 1, 1), ClientSize.Height - 1)
        End If
    End Sub
    ''' <summary>
    ''' Follows the same two-mode pattern as PaintItemsStandard, using the Triplo row painter.
    ''' </summary>
    Private Sub PaintItemsTriplo()
        Dim index As Integer
        Dim uu As UDT_LSTCOLITEM
        If blnSingleItem Then
            For index = vs.Value To vs.Value + DrawCount - 1
                uu = Items(index)
                If uu.iitemModify Then
                    PaintSingleItemTriplo(index)
                End If
            Next
        Else
            gOffScreen.FillRectangle(New SolidBrush(BackColor), ClientRectangle)
            For index = vs.Value To vs.Value + DrawCount - 1
                PaintSingleItemTriplo(index)
            Next
            gOffScreen.DrawRectangle(New Pen(colBordo), 0, 0, ClientSize.Width - IIf(vs.Visible = True, vs.Width + 1, 1), ClientSize.Height - 1)
        End If
    End Sub

    ''' <summary>
    ''' A new Graphics is opened on OffScreen for each paint and disposed once the image has been
    ''' copied to the screen at 0,0. Single-row refreshes depend on OffScreen keeping the previous
    ''' frame, because only the changed rows are redrawn before the whole image is copied.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        gOffScreen = Graphics.FromImage(OffScreen)
        If blnStandard Then
            PaintItemsStandard()
        Else
            If blnDoppio Then
                PaintItemsDoppio()
            Else
                PaintItemsTriplo()
            End If
        End If
        e.Graphics.DrawImage(OffScreen, 0, 0)
        gOffScreen.Dispose()
    End Sub

    'OnPaintBackground is overridden and left empty to stop the ListBox flickering.
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

End Class
