''' <summary>
''' Runs one screen of an automatic service procedure as a state machine. wAutomatica_Automa is
''' called repeatedly with an init request, a key code or an I/O message, and each call moves the
''' module-level state intSts forward. CtlSetup builds the screen once: eight option buttons with
''' small pictures, numeric input boxes with unit labels, a value readout and OK/ESC soft keys. In
''' USEROPTION_WAITUSER the user picks a mode and quantities, which are kept in uCarica; OK copies
''' them into gauDat and signals the I/O layer through io_SetValue. Later phase, warning and
''' completion messages take the screen through waiting, prompts and the final page switch.
''' </summary>
Module wAutomatica
    '---------------------------------------------------------------------------------------------------------------------
    Private Enum CTL
        ''' <summary>
        ''' These are indices into gCtl.Ctl, and their order matters. Each PICn sits exactly 8 after
        ''' BTNn, which CtlSetup uses to place every picture beside its button. Each input box is
        ''' followed directly by its unit label, so code reaches the label as box index + 1. Key
        ''' codes that arrive through KEYPC are compared against these same values.
        ''' </summary>
        BTN0 = 0
        BTN1
        BTN2
        BTN3
        BTN4
        BTN5
        BTN6
        BTN7
        PIC0
        PIC1
        PIC2
        PIC3
        PIC4
        PIC5
        PIC6
        PIC7
        TXTDYE
        LBLDYEUDM
        TXTREF
        LBLREFUDM
        TXTOILEPOE
        LBLOILPOEUDM
        TXTVUOTO
        LBLVUOTOUDM
        TXTOILE
        LBLOILEUDM
        LBLTITLE
        LBLVAL
        LBLVALDES
        LBLVALUDM
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' These are the slots of uCarica. The button handlers index uCarica with CTL.BTNn values, so
    ''' BTN0..BTN2 all write MODE (0). The dye button uses slot 1, refrigerant slot 3, vacuum slot
    ''' 4, oil slot 5 and POE oil slot 6.
    ''' </summary>
    Private Enum IDVALAUTOMATICA
        MODE
        DYE
        OIL
        REF
        VUO
        OILE
        OILEPOE
        last
    End Enum
    '---------------------------------------------------------------------------------------------------------------------
    Private Enum STS
        ''' <summary>
        ''' init, LAYOUT and STARTPROCEDURE chain through within a single call. Every other state
        ''' waits for a key or an I/O message before it moves on.
        ''' </summary>
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        FASE_CARICA_REFRIGERANTE
        FASE_CARICA_OLIO
        FASE_CARICA_TRACCINATE
        USEROPTION_WAITUSER
        EWID_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Chooses how a DATVALUECHANGED message is formatted. Only DATA_CHANGE_GAS also stores the
    ''' value in gsngRefrigeranteCaricato.
    ''' </summary>
    Private Enum STSVALUE
        DATA_CHANGE_OIL
        DATA_CHANGE_DYE
        DATA_CHANGE_GAS
    End Enum

    ''' <summary>
    ''' Holds one user choice. v is the mode number or quantity, with -1 meaning not set, and sel
    ''' tells whether the choice is active.
    ''' </summary>
    Private Structure DATIAUTOMATICA
        Dim v As Single
        Dim sel As Boolean
    End Structure

    '---------------------------------------------------------------------------------------------------------------------
    Private intSts As STS
    Private intStsValue As STSVALUE
    ''' <summary>
    ''' Index of the last option button, set by CtlSetup. It comes out as 7 in both oil-caption
    ''' branches, so loops from 0 to it cover BTN0..BTN7.
    ''' </summary>
    Private intNumVoci As Integer
    ''' <summary>
    ''' Scratch values shared across cases of the state machine; their meaning changes from one use
    ''' to the next.
    ''' </summary>
    Private sng As Single
    Private sng1 As Single
    Private str As String
    Private strVal As String
    Private int As Integer
    Private intTimeVuotoDefault As Integer
    ''' <summary>
    ''' Seven slots, 0..6, one for each IDVALAUTOMATICA value before last. A fresh
    ''' AUTOMATIC_ENTER_VALUE phase resets them to v=-1, sel=False, and the OK handler reads them to
    ''' fill gauDat.
    ''' </summary>
    Private uCarica(6) As DATIAUTOMATICA
    Private blnOkInput As Boolean = False
    ''' <summary>
    ''' True while an input box has focus for typing; option buttons are ignored until OK or ESC
    ''' closes the edit. intEditOn holds that box's CTL index, or -1 when no edit is open.
    ''' </summary>
    Private blnEditOn As Boolean = False
    Private intEditOn As Integer = -1
    ''' <summary>
    ''' Decides which sources the first AUTOMATIC_ENTER_VALUE phase after STARTPROCEDURE reads its
    ''' defaults from. STARTPROCEDURE sets it back to True.
    ''' </summary>
    Private blnRealFirstTime As Boolean = True
    ''' <summary>
    ''' Set by the prompting warnings (codes 3, 14, 15 and 16). While it is true, a repeated
    ''' AUTOMATIC_ENTER_VALUE phase keeps the values already entered instead of resetting them.
    ''' STARTPROCEDURE clears it.
    ''' </summary>
    Private blnErrInStartProc As Boolean = False
    '---------------------------------------------------------------------------------------------------------------------
#Region "layout composizioni"

    '---------------------------------------------------------------------------------------------------------------------
    Private Function CtlSetup() As Integer
        ' Creates every control of the screen, sets its text and position, adds it to fMain and
        ' leaves it hidden; the FASE_START handler decides what to show. Rows of the left column
        ' are pasTxt apart. With startTxt 30 and endTxt 205, pasTxt = 175 \ 8 = 21.
        Dim ctlBotton As Integer, ctlPicture As Integer, qObb As Integer, ctlTxtY As Integer
        Dim bottonW As Integer
        Dim left As Integer, top As Integer, width As Integer, height As Integer
        Dim startTxt As Integer = 30, endTxt As Integer = 205, pasTxt As Integer

        pasTxt = (endTxt - startTxt) \ 8
        bottonW = 20

        top = 120
        ' Setup normale per tutte I controlli
        app_InitCtls(CTL.last - 1)

        ' Captions are filled in CTL order from BTN0 upward. ctlBotton ends at BTN7, so intNumVoci
        ' becomes 7.
        ctlBotton = CTL.BTN0
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.HP)
        ctlBotton = ctlBotton + 1
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.LP)
        ctlBotton = ctlBotton + 1
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.HP) & "+" & lng_Gets(IDS.LP)
        ctlBotton = ctlBotton + 1
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Tracciante)
        ctlBotton = ctlBotton + 1
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Refrigerante)
        ctlBotton = ctlBotton + 1
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Vuoto)
        ctlBotton = ctlBotton + 1
        ' Both branches label the last two buttons as oil buttons; the oil-in flag only switches
        ' them to the extra-oil text. With gblnPoe set, the first of them gets the PAG prefix so
        ' the two oil types can be told apart.
        If Not gblnOilInEnable Then
            gCtl.Ctl(ctlBotton).Text = IIf(gblnPoe, lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio), lng_Gets(IDS.Olio))
            ctlBotton = ctlBotton + 1
            gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio)
        Else
            gCtl.Ctl(ctlBotton).Text = IIf(gblnPoe, lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio_extra), lng_Gets(IDS.Olio_extra))
            ctlBotton = ctlBotton + 1
            gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio_extra)

        End If
        intNumVoci = ctlBotton

        left = 0
        ' top is reset here, so the button loop below uses 10 rather than the 120 set earlier.
        top = 10
        width = 120
        height = 120
        ' Visualizzazione controlli valore
        ctlBotton = CTL.lblTitle
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Procedura_automatica)
        ' The title and a message line sit across the top of the screen. The readout row at y 140
        ' shows the loaded quantity with a weight unit.
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.title, 10, 42, , 45)
        ctlBotton = CTL.lblMsgVal
        gCtl.Ctl(ctlBotton).Text = ""
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.MSG, 10, 90, , 40)

        ctlBotton = CTL.lblValDes
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.DES, 3, 140, 110, -1)
        ctlBotton = CTL.lblVal
        gCtl.Ctl(ctlBotton).Text = "..."
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.VAL, 167, 140)
        ctlBotton = CTL.lblValUdm
        gCtl.Ctl(ctlBotton).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.UDM, 264, 147)

        'Ctl Dye
        qObb = 5 + startTxt + 3 * pasTxt
        ctlBotton = CTL.TXTDYE
        gCtl.Ctl(ctlBotton).Text = "7"

        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.INPUTUSER, 170, qObb, 80, , , , 3)
        ' The box accepts numbers only. The OK handler still checks the text again with
        ' app_IsNumericString before using it.
        DirectCast(gCtl.Ctl(ctlBotton).ctl, clsTxtMobile).IsNumeric = True
        ctlBotton = CTL.LBLDYEUDM
        gCtl.Ctl(ctlBotton).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.UDM, 260, qObb + 7)

        'Ctl Refrigerante
        qObb = 5 + startTxt + 4 * pasTxt
        ctlBotton = CTL.TXTREF
        gCtl.Ctl(ctlBotton).Text = "0"
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.INPUTUSER, 170, qObb, 80, , , , 4)
        DirectCast(gCtl.Ctl(ctlBotton).ctl, clsTxtMobile).IsNumeric = True
        ctlBotton = CTL.LBLREFUDM
        gCtl.Ctl(ctlBotton).Text = app_GetsUdm(DIMENSION.PESO)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.UDM, 260, 125)

        'Ctl Tempo Vuoto
        qObb = 5 + startTxt + 5 * pasTxt
        ctlBotton = CTL.TXTVUOTO
        gCtl.Ctl(ctlBotton).Text = "0"

        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.INPUTUSER, 170, qObb, 80, , , , 3)
        DirectCast(gCtl.Ctl(ctlBotton).ctl, clsTxtMobile).IsNumeric = True
        ctlBotton = CTL.LBLVUOTOUDM
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.min)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.UDM, 260, 146)

        'Ctl Olio
        qObb = 5 + startTxt + 6 * pasTxt
        ctlBotton = CTL.TXTOILE
        gCtl.Ctl(ctlBotton).Text = "0"
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.INPUTUSER, 170, qObb, 80, , , , 3)
        DirectCast(gCtl.Ctl(ctlBotton).ctl, clsTxtMobile).IsNumeric = True
        ctlBotton = CTL.LBLOILEUDM
        gCtl.Ctl(ctlBotton).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.UDM, 260, qObb + 7)

        'Ctl olio poe
        qObb = 5 + startTxt + 7 * pasTxt
        ctlBotton = CTL.TXTOILEPOE
        gCtl.Ctl(ctlBotton).Text = "0"
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.INPUTUSER, 170, qObb, 80, , , , 3)
        DirectCast(gCtl.Ctl(ctlBotton).ctl, clsTxtMobile).IsNumeric = True
        ctlBotton = CTL.LBLOILPOEUDM
        gCtl.Ctl(ctlBotton).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.UDM, 260, qObb + 7)


        'Ctl Soft Key
        ctlBotton = CTL.btnESC
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        ctlBotton = CTL.BTNOK
        gCtl.Ctl(ctlBotton).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        'Disposizione tasti gialli
        For ctlBotton = CTL.BTN0 To intNumVoci
            ctlTxtY = 30 + (30 + height) * (ctlBotton \ 8)
            qObb = startTxt + (ctlBotton Mod 8) * pasTxt
            app_LayoutAndSetCtl(ctlBotton, CTLLAYOUTTYPE.BTNV, left + ctlTxtY, top + qObb, width, bottonW, -1)

            ctlPicture = 5 + (30 + height) * (ctlBotton \ 8)
            app_LayoutAndSetCtl(ctlBotton + 8, CTLLAYOUTTYPE.BTNVPICMINI, left + ctlPicture, top + qObb, 20, 20, -1)

        Next

        ' Layout is suspended while the controls are added in a batch, then resumed without
        ' forcing a layout pass.
        fMain.SuspendLayout()

        ' PIC7 through BTNOK covers the input boxes, labels and soft keys. The next two loops add
        ' the option buttons and then their pictures.
        For ctlBotton = CTL.PIC7 To CTL.last - 1
            fMain.Controls.Add(gCtl.Ctl(ctlBotton).ctl)
        Next

        For ctlBotton = 0 To intNumVoci
            fMain.Controls.Add(gCtl.Ctl(ctlBotton).ctl)
        Next

        For ctlBotton = CTL.PIC0 To CTL.PIC0 + intNumVoci
            fMain.Controls.Add(gCtl.Ctl(ctlBotton).ctl)
        Next


        ' Every control starts hidden; each phase shows only what it needs.
        For ctlBotton = 0 To CTL.last - 1
            gCtl.Ctl(ctlBotton).ctl.Visible = False
        Next


        ' Optional logo picture. It is added straight to fMain and is not tracked in gCtl.
        If gblnPelveBexProcedurePDF Then
            Dim picLogo As New PictureBox
            picLogo.Width = 24 : picLogo.Height = 24
            picLogo.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            picLogo.Left = 30 : picLogo.Top = 10
            picLogo.SizeMode = PictureBoxSizeMode.StretchImage
            picLogo.Visible = True
            fMain.Controls.Add(picLogo)

        End If
        fMain.ResumeLayout(False)

    End Function
    '---------------------------------------------------------------------------------------------------------------------

#End Region
    '--------------------------------------------------------------------------------------------------------------------
    Public Sub wAutomatica_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, _
                                   Optional ByVal intParam As Integer = -1, _
                                   Optional ByVal intOption As Integer = -1)
        '
        '
        Dim blnLoop As Boolean, intI As Integer, intj As Integer, intPos As Integer, intRow As Integer
        ' Entry point of the screen; intMode says what the call carries. INIT restarts at
        ' STS.init, GOTOSTS jumps to the state in intParam, and KEYPC passes a pressed control
        ' index in intParam. IOMESSAGE passes a message id in intParam with its argument in
        ' intOption. Messages are handled first; then the state loop runs once, or again as long
        ' as a state sets blnLoop to chain into the next one.
        Dim intTxt As Integer
        Dim blnInput As Boolean
        ' Last state written to the debug log. -2 never matches a state, so the first pass always
        ' logs. It is reset in done.
        Static stsOld As Integer = -2

        Dim intPagDest As PAG = PAG.init
        Dim intPhaseId As Integer = -1
        Dim intMsgId As IOMSG = -1
        Dim intMsgParam As Integer = -1

        Dim tSng As Single

        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then intPhaseId = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            ' Messages are dropped before the screen exists (init) and after the procedure has
            ' finished (WAITFINALE). In WAITFINALE only a key can still leave the page.
            If intSts = STS.init Or intSts = STS.WAITFINALE Then Exit Sub
            intMsgId = intParam : intMsgParam = intOption
        End If
        ' Live readings of three pressure channels, refreshed on every call. The FASE_START
        ' handler overwrites them with "...".
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999.0!, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999.0!, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999.0!, False)

        If intMsgId > -1 AndAlso intMsgId <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & intMsgId.ToString)
        End If
        io_DebugString("Verifica Globale0: " & gauDat(0).s.ToString)

        If intMsgId = IOMSG.FASE_START Then
            '----------------------------------------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------------
            ' configurazione automatica
            '----------------------------------------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------------
            Dim ph As FSID = intMsgParam
            ' A new phase closes any progress bar left over from the previous one.
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
            io_DebugString("       *app PHA: " & ph.ToString)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."
            io_DebugString("Entro nell'automa")
            io_DebugString("Verifica Globale1: " & gauDat(0).s.ToString)

            ' The phase id selects the screen content. AUTOMATIC_ENTER_VALUE opens the input page
            ' and AUTOMATIC_PROCEDURE_START jumps to the final layout. Any other phase only shows
            ' its number.
            Select Case ph
                Case FSID.AUTOMATIC_ENTER_VALUE
                    app_PageSign("A00")
                    ' The state is set before the early exit. After a prompting warning, the page
                    ' therefore still waits for input, with the values already entered.
                    intSts = STS.USEROPTION_WAITUSER
                    If blnErrInStartProc Then GoTo OUTSUB
                    For intI = 0 To uCarica.Length - 1
                        uCarica(intI).v = -1
                        uCarica(intI).sel = False
                    Next

                    ' The first entry after STARTPROCEDURE takes the refrigerant reference from
                    ' gauDat(0) times 1000 (0.75 becomes 750) and the vacuum time from gauDat(3).
                    ' Later entries take gauDat(0) unscaled and the vacuum time from gauDat(4),
                    ' the slots the OK handler writes.
                    If blnRealFirstTime Then
                        io_DebugString("Globale1: " & gauDat(0).s.ToString)
                        sng = gauDat(0).s * 1000 'valore di riferimento di pressione refrigerante
                        sng1 = gauDat(3).s
                        blnRealFirstTime = False

                    Else
                        io_DebugString("Globale2: " & gauDat(0).s.ToString)
                        sng = gauDat(0).s
                        sng1 = gauDat(4).s
                    End If
                    io_DebugString("REF: " & sng.ToString)
                    ' The refrigerant, oil and dye boxes are filled from gauDat 0, 1 and 2. The
                    ' vacuum minutes are shown as a whole number padded to two characters.
                    uCarica(IDVALAUTOMATICA.REF).v = sng
                    gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)

                    sng = gauDat(1).s
                    uCarica(IDVALAUTOMATICA.OILE).v = sng
                    gCtl.Ctl(CTL.TXTOILE).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)
                    sng = gauDat(2).s
                    uCarica(IDVALAUTOMATICA.DYE).v = sng
                    gCtl.Ctl(CTL.TXTDYE).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)
                    uCarica(IDVALAUTOMATICA.VUO).v = sng1
                    gCtl.Ctl(CTL.TXTVUOTO).ctl.Text = CStr(CInt(sng1)).PadRight(2, " "c)
                    ' Refrigerant is preselected. Below, the refrigerant and vacuum buttons are
                    ' drawn yellow on black to mark them as fixed entries.
                    uCarica(IDVALAUTOMATICA.REF).sel = True
                    blnEditOn = False
                    intEditOn = -1

                    ' Shows all eight option buttons in normal colors, then their pictures.
                    For intPos = 0 To intNumVoci
                        Select Case intPos
                            Case CTL.BTN0 To CTL.BTN7
                                gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                        End Select
                        gCtl.Ctl(intPos).ctl.Visible = True

                    Next
                    For intPos = CTL.PIC0 To CTL.PIC0 + intNumVoci
                        gCtl.Ctl(intPos).ctl.Visible = True
                    Next

                    ' When vehicle data is selected, a non-empty seventh customer field replaces
                    ' the refrigerant quantity. CSng converts that text according to the current
                    ' culture.
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        If gastrCliente(6) <> "" Then
                            io_DebugString("Carica: " & gastrCliente(6))
                            sng = CSng(gastrCliente(6))
                            uCarica(IDVALAUTOMATICA.REF).v = sng
                            gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)
                        End If
                    End If


                    gCtl.Ctl(CTL.BTN3).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC3).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN6).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC6).ctl.Visible = True

                    ' The POE oil button and its picture appear only when gblnPoe is set.
                    gCtl.Ctl(CTL.BTN7).ctl.Visible = gblnPoe
                    gCtl.Ctl(CTL.PIC7).ctl.Visible = gblnPoe
                    gCtl.Ctl(CTL.TXTREF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLREFUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.BTN4).ctl.ForeColor = Color.Yellow
                    gCtl.Ctl(CTL.BTN4).ctl.BackColor = Color.Black

                    gCtl.Ctl(CTL.TXTVUOTO).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVUOTOUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN5).ctl.ForeColor = Color.Yellow
                    gCtl.Ctl(CTL.BTN5).ctl.BackColor = Color.Black

                    gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                    gCtl.Ctl(CTL.btnESC).ctl.Visible = True

                Case FSID.AUTOMATIC_PROCEDURE_START
                    intSts = STS.LAYOUTFINALE

                Case Else
                    '
                    ' visualizzazione numero fase
                    '
                    str = "?" & CStr(CInt(ph)).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CTL.lblTitle).ctl.Text = ph.ToString
                    gCtl.Ctl(CTL.lblTitle).ctl.Visible = True
            End Select
OUTSUB:     '
        End If
        '
        If intMsgId = IOMSG.INTERVALTIME Then
            ' Total duration for the progress bar. ORARIO1SEC then reports elapsed seconds against
            ' it while the bar is shown.
            gstrTTime = intMsgParam
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, , intMsgParam)
        End If
        '
        If intMsgId = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = intMsgParam & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, intMsgParam)
        End If
        '
        If intMsgId = IOMSG.DATVALUECHANGED Then
            ' intStsValue selects the format. The gas case uses DIMENSION.PESOK05 and also keeps
            ' the value as the loaded refrigerant.
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_OIL
                    strVal = app_ValVideo(DIMENSION.PESO, gauDat(0).s, False)
                Case STSVALUE.DATA_CHANGE_DYE
                    strVal = app_ValVideo(DIMENSION.PESO, gauDat(0).s, False)
                Case STSVALUE.DATA_CHANGE_GAS
                    gsngRefrigeranteCaricato = gauDat(0).s
                    strVal = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato, False)
            End Select
            ' A failure writing the readout is only recorded in the debug log.
            Try
                gCtl.Ctl(CTL.lblVal).ctl.Text = strVal
            Catch ex As Exception
                io_DebugString("------- IOMSG.DATVALUECHANGED [wCarica_Automa()]")
            End Try
        End If
        '
        If intMsgId = IOMSG.PROCEDURECOMPLETE Then
            ' Completion codes 2 and 3 mark an abort, and code 3 later shows the high-pressure
            ' error. gblnAbortProc is left alone when the user already aborted, so the final
            ' message names the user.
            If intMsgParam = 2 Or intMsgParam = 3 Then
                gblnAbortProcId = intMsgParam
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If

        If intMsgId = IOMSG._ERROR Or intMsgId = IOMSG._WARNING Then
            ' Error and warning arguments pack key flags in the high 16 bits and a code in the low
            ' 16. For example, &H3000F gives intRow &H30000 and code 15, with both ESC (&H20000)
            ' and OK (&H10000) shown.
            intRow = intMsgParam And (Not &HFFFF)
            intMsgParam = intMsgParam And &HFFFF
            ' The same masks are applied again after the state machine runs, so the flags override
            ' whatever visibility the states set.
            gCtl.Ctl(CTL.btnESC).ctl.Visible = (intRow And &H20000) <> 0
            gCtl.Ctl(CTL.btnOK).ctl.Visible = (intRow And &H10000) <> 0
        End If

        ' Each pass lets pending UI events run, then handles the current state, then the message
        ' cases. It repeats only while blnLoop is set.
        Do
            blnLoop = False
            ' --------------------------------------------------------------------------------------------------------------
            Call Application.DoEvents()
            ' --------------------------------------------------------------------------------------------------------------

            If intSts <> stsOld Then
                stsOld = intSts : io_DebugString("   #app STS: " & intSts.ToString)
            End If

            Select Case intSts

                    ' --------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------
                    ' Procedura automatica 
                    '-------------------------------------------------------------------------------------------------------------
                    '-------------------------------------------------------------------------------------------------------------

                Case STS.init
                    ' Removes the previous page's controls before CtlSetup builds this one.
                    app_TogliControlli(fMain)
                    blnLoop = True : intSts = STS.LAYOUT
                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.LAYOUT
                    ' --------------------------------------------------------------------------------------------------------------
                    ' layout
                    ' --------------------------------------------------------------------------------------------------------------
                    CtlSetup()
                    gblnOnChangePag = False
                    blnLoop = True : intSts = STS.STARTPROCEDURE
                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.STARTPROCEDURE
                    ' Clears the results and flags of the previous run before the automatic
                    ' procedure starts. This includes the two flags that control how a re-entered
                    ' input phase fills its values.
                    gsngRefrigeranteCaricato = 0
                    gblnTraccianteModificabile = False
                    gblnOlioModificabile = False
                    blnRealFirstTime = True
                    blnErrInStartProc = False
                    '
                    ' gestione automatica
                    '
                    intSts = STS.RUNPROCEDURE
                    ' From here the screen waits in RUNPROCEDURE for PROCEDURESTART, then in
                    ' WAITPHASE for phase messages.
                    io_GoProcedure(IOPROC.AUTOMATIC)
                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.RUNPROCEDURE
                    ' --------------------------------------------------------------------------------------------------------------
                    If intMsgId = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If
                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.WAITPHASE
                    ' --------------------------------------------------------------------------------------------------------------
                    ' attesa fine parziale fase 
                    ' --------------------------------------------------------------------------------------------------------------

                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.USEROPTION_WAITUSER
                    ' Only key codes inside the CTL range are handled. A key pressed while a
                    ' message box is shown only reaches app_MsgBox, and nothing else changes.
                    If intPhaseId > -1 And intPhaseId < CTL.last Then
                        If gblnMsgBoxView Then
                            app_MsgBox(, MSGBOXTYP.INFO)
                            Exit Sub
                        End If
                        Select Case intPhaseId

                            ' Mode buttons: HP, LP and HP+LP store 0, 1 or 2 in slot MODE and mark
                            ' it selected, which OK requires. They are ignored while a box is
                            ' being edited.
                            Case CTL.BTN0, CTL.BTN1, CTL.BTN2
                                If Not blnEditOn Then
                                    uCarica(CTL.BTN0).sel = True
                                    gCtl.Ctl(intPhaseId).ctl.ForeColor = Color.White
                                    gCtl.Ctl(intPhaseId).ctl.BackColor = Color.Black
                                    ' The POE choice is kept only when POE oil is selected and POE
                                    ' is enabled.
                                    If Not uCarica(IDVALAUTOMATICA.OILEPOE).sel Or Not gblnPoe Then gblnPoeSelected = False
                                    Select Case intPhaseId
                                        Case CTL.BTN0
                                            uCarica(CTL.BTN0).v = 0
                                            intPos = CTL.BTN1
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            intPos = CTL.BTN2
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground

                                        Case CTL.BTN1
                                            ' LP mode clears the dye, both oil and POE oil
                                            ' choices, redraws their buttons in normal colors, and
                                            ' hides their boxes and unit labels. In LP mode, dye
                                            ' and (without POE) the first oil are refused further
                                            ' down.
                                            uCarica(CTL.BTN0).v = 1
                                            intPos = CTL.BTN0
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            intPos = CTL.BTN2
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            intPos = CTL.BTN3
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            intPos = CTL.BTN6
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            intPos = CTL.BTN7
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            uCarica(CTL.BTN2).sel = False
                                            uCarica(CTL.BTN1).sel = False
                                            uCarica(CTL.BTN6).sel = False
                                            uCarica(CTL.BTN5).sel = False
                                            gblnPoeSelected = False
                                            intPos = CTL.TXTDYE
                                            gCtl.Ctl(intPos).ctl.Visible = False
                                            gCtl.Ctl(intPos + 1).ctl.Visible = False
                                            intPos = CTL.TXTOILE
                                            gCtl.Ctl(intPos).ctl.Visible = False
                                            gCtl.Ctl(intPos + 1).ctl.Visible = False
                                            intPos = CTL.TXTOILEPOE
                                            gCtl.Ctl(intPos).ctl.Visible = False
                                            gCtl.Ctl(intPos + 1).ctl.Visible = False


                                        Case CTL.BTN2
                                            uCarica(CTL.BTN0).v = 2
                                            intPos = CTL.BTN0
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                            intPos = CTL.BTN1
                                            gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPos).ctl.BackColor = gColBackground

                                    End Select
                                End If

                            Case CTL.BTN3 To CTL.BTN7
                                If Not blnEditOn Then

                                    Select Case intPhaseId
                                        ' intTxt is the pressed button's input box and intj its
                                        ' uCarica slot: dye 1, refrigerant 3, vacuum 4, oil 5, POE
                                        ' oil 6.
                                        Case CTL.BTN3
                                            intTxt = CTL.TXTDYE
                                            intj = CTL.BTN1
                                        Case CTL.BTN4
                                            intTxt = CTL.TXTREF
                                            intj = CTL.BTN3
                                        Case CTL.BTN5
                                            intTxt = CTL.TXTVUOTO
                                            intj = CTL.BTN4
                                        Case CTL.BTN6
                                            intTxt = CTL.TXTOILE
                                            intj = CTL.BTN5
                                        Case CTL.BTN7
                                            intTxt = CTL.TXTOILEPOE
                                            intj = CTL.BTN6

                                    End Select

                                    ' In LP mode (slot MODE = 1), dye is refused, and so is the
                                    ' first oil unless POE is enabled.
                                    If uCarica(CTL.BTN0).v = 1 Then
                                        If intTxt = CTL.TXTDYE Then
                                            app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                                    lng_Gets(IDS.LP_selezionato) & vbLf & _
                                                                    lng_Gets(IDS.Olio) & ", " & _
                                                                     lng_Gets(IDS.Tracciante_non_abilitato), 2000)
                                            Exit Sub

                                        End If
                                        '
                                        If intTxt = CTL.TXTOILE And Not gblnPoe Then
                                            app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                                    lng_Gets(IDS.LP_selezionato) & vbLf & _
                                                                      lng_Gets(IDS.Olio_extra) & " " & _
                                                                     lng_Gets(IDS.disabilitato), 2000)
                                            Exit Sub
                                        End If

                                        '
                                    End If
                                    '------------------------------------------------------
                                    If uCarica(CTL.BTN5).sel AndAlso intTxt = CTL.TXTOILEPOE Then
                                        app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                                 lng_Gets(IDS.PAG) & " " & _
                                                                 lng_Gets(IDS.Olio_extra) & " " & _
                                                                 lng_Gets(IDS.selezionato) & vbLf & _
                                                                 lng_Gets(IDS.POE) & " " & _
                                                                  lng_Gets(IDS.Olio) & " " & _
                                                                 lng_Gets(IDS.disabilitato), 2000)
                                        Exit Sub
                                    End If
                                    '
                                    If uCarica(CTL.BTN6).sel AndAlso intTxt = CTL.TXTOILE Then
                                        app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                                 lng_Gets(IDS.POE) & " " & _
                                                                 lng_Gets(IDS.Olio_extra) & " " & _
                                                                 lng_Gets(IDS.selezionato) & vbLf & _
                                                                 lng_Gets(IDS.PAG) & " " & _
                                                                  lng_Gets(IDS.Olio) & " " & _
                                                                 lng_Gets(IDS.disabilitato), 2000)
                                        Exit Sub
                                    End If
                                    '------------------------------------------------------
                                    If Not gblnDyeEnabled And intTxt = CTL.TXTDYE Then
                                        If Not uCarica(intj).sel Then
                                            uCarica(intj).sel = True
                                            gCtl.Ctl(intPhaseId).ctl.ForeColor = Color.White
                                            gCtl.Ctl(intPhaseId).ctl.BackColor = Color.Black
                                            uCarica(intj).v = 1.0!
                                            gblnTraccianteModificabile = True
                                        Else
                                            uCarica(intj).sel = False
                                            gCtl.Ctl(intPhaseId).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPhaseId).ctl.BackColor = gColBackground
                                            uCarica(intj).v = -1
                                            gblnTraccianteModificabile = False
                                        End If
                                        Exit Sub

                                    End If
                                    ' Slot 6 is POE oil, so its button flips gblnPoeSelected,
                                    ' while slot 5, the first oil, clears it. This runs before the
                                    ' toggle below, so a press that deselects POE oil also flips
                                    ' the flag back.
                                    If intj = 6 Then
                                        If gblnPoeSelected Then
                                            gblnPoeSelected = False
                                        Else
                                            gblnPoeSelected = True
                                        End If
                                    ElseIf intj = 5 Then
                                        If gblnPoeSelected Then gblnPoeSelected = False
                                    End If


                                    ' When oil-in is off, or in LP mode, the oils are plain
                                    ' toggles like the dye case, with v = 1 as the selected value.
                                    If ((Not gblnOilInEnable Or uCarica(0).v = 1.0!) And (intTxt = CTL.TXTOILE Or intTxt = CTL.TXTOILEPOE)) Then

                                        If Not uCarica(intj).sel Then
                                            uCarica(intj).sel = True
                                            gCtl.Ctl(intPhaseId).ctl.ForeColor = Color.White
                                            gCtl.Ctl(intPhaseId).ctl.BackColor = Color.Black
                                            uCarica(intj).v = 1.0!
                                            gblnOlioModificabile = True
                                        Else
                                            uCarica(intj).sel = False
                                            gCtl.Ctl(intPhaseId).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intPhaseId).ctl.BackColor = gColBackground
                                            uCarica(intj).v = -1
                                            gblnOlioModificabile = False
                                        End If

                                        Exit Sub

                                    End If

                                    ' Refrigerant and vacuum always open their box, even when
                                    ' already selected. ESC is ignored for them, so only OK with a
                                    ' valid number closes the edit.
                                    If intPhaseId = CTL.BTN4 Or intPhaseId = CTL.BTN5 Then
                                        intEditOn = intTxt
                                        blnEditOn = True
                                        gCtl.Ctl(CTL.btnOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.btnESC).ctl.Visible = False
                                        gCtl.Ctl(intTxt).ctl.Focus()
                                        Exit Sub
                                    End If


                                    ' Other entries open their box when not selected and hide the
                                    ' soft keys while typing. Pressing an entry that is already
                                    ' selected clears it and restores its normal colors.
                                    If Not uCarica(intj).sel Then

                                        blnInput = True
                                        intEditOn = intTxt
                                        blnEditOn = True
                                        gCtl.Ctl(CTL.btnOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.btnESC).ctl.Visible = False
                                    Else
                                        intEditOn = -1
                                        blnEditOn = False
                                        blnInput = False
                                        uCarica(intj).sel = False
                                        gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.btnESC).ctl.Visible = True

                                    End If
                                    gCtl.Ctl(intTxt).ctl.Visible = blnInput
                                    gCtl.Ctl(intTxt + 1).ctl.Visible = blnInput
                                    If blnInput Then
                                        gCtl.Ctl(intTxt).ctl.Focus()
                                    Else : gCtl.Ctl(intPhaseId).ctl.ForeColor = Color.Black
                                        gCtl.Ctl(intPhaseId).ctl.BackColor = gColBackground
                                    End If
                                End If

                                ' --------------------------------------------------------------------------------------------------------------                                           
                            Case CTL.btnESC
                                'escape valore
                                If blnEditOn Then
                                    ' Refrigerant and vacuum edits cannot be cancelled with ESC.
                                    If intEditOn = CTL.TXTREF Then Exit Sub
                                    If intEditOn = CTL.TXTVUOTO Then Exit Sub

                                    ' Any other edit is cancelled: its slot is cleared and its
                                    ' button recolored. blnInput is still False in this call, so
                                    ' the box and its unit label are hidden. Cancelling POE oil
                                    ' also clears the POE choice.
                                    Select Case intEditOn
                                        Case CTL.TXTDYE
                                            intPos = CTL.BTN3
                                            intj = CTL.BTN1
                                        Case CTL.TXTOILE
                                            intPos = CTL.BTN6
                                            intj = CTL.BTN5
                                        Case CTL.TXTREF
                                            intPos = CTL.BTN4
                                            intj = CTL.BTN3
                                        Case CTL.TXTVUOTO
                                            intPos = CTL.BTN5
                                            intj = CTL.BTN4
                                        Case CTL.TXTOILEPOE
                                            intPos = CTL.BTN7
                                            intj = CTL.BTN6
                                            gblnPoeSelected = False
                                    End Select
                                    uCarica(intj).sel = False
                                    gCtl.Ctl(intPos).ctl.ForeColor = Color.Black
                                    gCtl.Ctl(intPos).ctl.BackColor = gColBackground
                                    gCtl.Ctl(intEditOn).ctl.Visible = blnInput
                                    gCtl.Ctl(intEditOn + 1).ctl.Visible = blnInput
                                    blnEditOn = False
                                    gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.btnESC).ctl.Visible = True
                                    intEditOn = -1
                                    gCtl.Ctl(CTL.btnESC).ctl.Focus()
                                Else
                                    ' ESC outside an edit answers the procedure with user code 2,
                                    ' the same code EWID_WAITUSER sends for ESC.
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITPHASE
                                End If
                                ' --------------------------------------------------------------------------------------------------------------
                            Case CTL.btnOK
                                ' Copies the POE choice before anything else, whatever this OK
                                ' goes on to do.
                                gblnOilSelected = gblnPoeSelected
                                If blnEditOn Then
                                    Select Case intEditOn
                                        Case CTL.TXTDYE
                                            intPos = CTL.BTN3
                                            intj = CTL.BTN1
                                        Case CTL.TXTOILE
                                            intPos = CTL.BTN6
                                            intj = CTL.BTN5
                                        Case CTL.TXTREF
                                            intPos = CTL.BTN4
                                            intj = CTL.BTN3
                                        Case CTL.TXTVUOTO
                                            intPos = CTL.BTN5
                                            intj = CTL.BTN4
                                        Case CTL.TXTOILEPOE
                                            intPos = CTL.BTN7
                                            intj = CTL.BTN6
                                    End Select

                                    ' Trailing padding spaces are removed. Text that is not
                                    ' numeric leaves the edit open and shows no message.
                                    str = gCtl.Ctl(intEditOn).ctl.Text.TrimEnd(" "c)
                                    '
                                    If app_IsNumericString(str) Then

                                        sng = CSng(str)
                                        ' English units are converted to metric for every slot
                                        ' except vacuum (4), whose value is in minutes.
                                        If intj <> 4 AndAlso gidMetrica = GMETRICA.EN Then
                                            sng = app_ValConvert(sng, DIMENSION.PESO, GMETRICA.EN, GMETRICA.EU)
                                        End If
                                        ' Upper limits come from gauDat 6 (refrigerant, scaled by
                                        ' 1000 like the first-entry default), 7 (oil) and 8 (dye).
                                        ' Without POE all three are checked; with POE only
                                        ' refrigerant is. A value above its limit shows a message
                                        ' and keeps the edit open.
                                        Select Case intEditOn
                                            Case CTL.TXTREF
                                                tSng = gauDat(6).s * 1000.0!
                                            Case CTL.TXTOILE
                                                tSng = gauDat(7).s
                                            Case CTL.TXTDYE
                                                tSng = gauDat(8).s
                                        End Select
                                        If Not gblnPoe Then
                                            If intEditOn = CTL.TXTREF Or intEditOn = CTL.TXTOILE Or intEditOn = CTL.TXTDYE Then
                                                If sng > tSng Then
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                                    Exit Sub
                                                End If
                                            End If
                                        Else
                                            If intEditOn = CTL.TXTREF Then
                                                If sng > tSng Then
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                                    Exit Sub
                                                End If
                                            End If
                                        End If
                                        ' An accepted value selects its slot, turns its button
                                        ' white on black and brings back the soft keys.
                                        uCarica(intj).v = sng
                                        uCarica(intj).sel = True
                                        gCtl.Ctl(intPos).ctl.ForeColor = Color.White
                                        gCtl.Ctl(intPos).ctl.BackColor = Color.Black
                                        gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.btnESC).ctl.Visible = True
                                        blnEditOn = False
                                        intEditOn = -1
                                        gCtl.Ctl(CTL.btnOK).ctl.Focus()

                                    End If

                                Else

                                    ' OK with no edit open starts the run. A mode must be chosen
                                    ' first; otherwise the message lists the three modes.
                                    If uCarica(0).sel Then
                                        ' Mode, refrigerant and vacuum go to gauDat 3, 0 and 4. A
                                        ' vacuum time below 1 minute, such as 0, stops here, with
                                        ' those three values already written.
                                        gauDat(3).s = uCarica(0).v
                                        gauDat(0).s = uCarica(IDVALAUTOMATICA.REF).v
                                        gauDat(4).s = uCarica(IDVALAUTOMATICA.VUO).v
                                        gsngTempoVuoto = gauDat(4).s
                                        If gsngTempoVuoto < 1 Then
                                            app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                            lng_Gets(IDS.Tempo_di_vuoto) & vbLf & _
                                                            lng_Gets(IDS.Il_valore_non_e_corretto), , False)
                                            Exit Sub

                                        End If

                                        ' With POE enabled, at least one of the two oils must be
                                        ' selected.
                                        If gblnPoe AndAlso Not _
                                            (uCarica(IDVALAUTOMATICA.OILE).sel Or uCarica(IDVALAUTOMATICA.OILEPOE).sel) Then
                                            app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                        lng_Gets(IDS.PAG) & " " & _
                                                        lng_Gets(IDS.o) & " " & _
                                                        lng_Gets(IDS.POE) & " " & _
                                                        lng_Gets(IDS.Olio) & " " & vbLf & _
                                                        lng_Gets(IDS.necessari), 2000)
                                            Exit Sub
                                        End If

                                        gauDat(9).a = 0
                                        ' Dye goes to gauDat(2), or -1 when it is not selected.
                                        gauDat(2).s = -1
                                        If uCarica(1).sel Then gauDat(2).s = uCarica(1).v
                                        ' With POE active, each selected oil quantity is raised by
                                        ' 0.1 before it is sent, for example 1.0 becomes 1.1. An
                                        ' unselected oil goes out as -1. Only the sent value is
                                        ' raised, and uCarica keeps the entered value.
                                        gauDat(1).s = -1

                                        If uCarica(5).sel Then gauDat(1).s = uCarica(5).v
                                        If gblnPoe And uCarica(5).sel Then gauDat(1).s += 0.1
                                        gauDat(5).s = -1

                                        If uCarica(6).sel Then gauDat(5).s = uCarica(6).v
                                        If gblnPoe And uCarica(6).sel Then gauDat(5).s += 0.1

                                        ' User code 1 tells the procedure to continue; the screen
                                        ' then waits for the next phase message.
                                        io_SetValue(IOTODLL.AD_USER, 1)
                                        intSts = STS.WAITPHASE

                                    Else
                                        app_MsgBox(True, MSGBOXTYP.ALARM, _
                                                          lng_Gets(IDS.LP) & " " & _
                                                          lng_Gets(IDS.o) & " " & _
                                                          lng_Gets(IDS.HP) & " " & _
                                                          lng_Gets(IDS.o) & " " & _
                                                          lng_Gets(IDS.LP) & "+" & _
                                                           lng_Gets(IDS.HP) & vbLf & _
                                                          lng_Gets(IDS.necessari), 2000)
                                    End If
                                End If
                                ' --------------------------------------------------------------------------------------------------------------
                        End Select
                    End If
                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.EWID_WAITUSER
                    ' --------------------------------------------------------------------------------------------------------------
                    If intPhaseId > -1 And intPhaseId < CTL.last Then
                        ' Answers a prompt raised by a warning. Only visible keys count, so a key
                        ' hidden by the warning's flags is ignored. Any message box is closed, OK
                        ' sends 1 and ESC sends 2.
                        If gCtl.Ctl(intPhaseId).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(, MSGBOXTYP.INFO)
                            Select Case intPhaseId
                                Case CTL.btnOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.btnESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If
                    ' --------------------------------------------------------------------------------------------------------------
                Case STS.LAYOUTFINALE
                    ' Final page: OK is offered only when vehicle data is selected, and ESC is
                    ' always shown.
                    intSts = STS.WAITFINALE

OUTPROCFIN: '*** procedura finita
                    ' nascondere bottone tasto chiusura fase
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.btnOK).ctl.Visible = False
                    End If
                    gCtl.Ctl(CTL.btnESC).ctl.Visible = True

                    ' --------------------------------------------------------------------------------------------------------------
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortProcId = 3 Then
                            str = lng_Gets(IDS.Procedura_automatica) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)

                        Else
                            If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                                ' caso interruzione dati veicolo con salvataggio parziale acceso
                                str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & _
                                            vbLf & _
                                            lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & _
                                             lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & _
                                             lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                            Else
                                ' caso interruzione dati veicolo con salvataggio parziale spento
                                str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                            End If
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        End If
                    Else

                        blnLoop = True : intSts = STS.done
                        ' The destination page comes from gPagp and is opened in done.
                        intPagDest = app_GotoPag(gPagp)

                    End If

                Case STS.WAITFINALE

                    ' Any key leaves this page. OK also clears both vehicle-data flags, the Yes
                    ' answer to the question shown before, when vehicle data is selected, the same
                    ' procedure flag is off and the abort was not high-pressure.
                    If intPhaseId > -1 Then

                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure And gblnAbortProcId <> 3 Then
                            Select Case intPhaseId
                                Case CTL.btnOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        ' uscita dalla procedura
                        blnLoop = True : intSts = STS.done
                        intPagDest = app_GotoPag(gPagp)
                    End If
                Case STS.done

                    ' --------------------------------------------------------------------------------------------------------------
                    If blnLoop Then io_DebugString("Aiuto: blnInterno settato!!")
                    ' Ends the loop after this pass. It hides the debug readings, closes any
                    ' message box and progress bar, returns the I/O layer to idle and opens the
                    ' destination page. An intSts of -1 matches no state, so until the next INIT
                    ' the loop does nothing.
                    blnLoop = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    io_GoProcedure(IOPROC.IDLE)
                    intSts = -1 : stsOld = -2
                    app_StartPag(gPag, , intPagDest)
                    ' --------------------------------------------------------------------------------------------------------------

            End Select

            If intMsgId = IOMSG._ERROR Or intMsgId = IOMSG._WARNING Then
                ' intMsgParam was already masked to its low 16 bits before the loop, so intRow keeps
                ' the key flags taken there. The warning cases below also show the keys each needs.
                intRow = intRow Or (intMsgParam And (Not &HFFFF))
                intMsgParam = intMsgParam And &HFFFF


                gCtl.Ctl(CTL.btnESC).ctl.Visible = (intRow And &H20000) <> 0
                gCtl.Ctl(CTL.btnOK).ctl.Visible = (intRow And &H10000) <> 0
            End If

            ' gestione messaggi
            Select Case intMsgId

                Case IOMSG._WARNING
                    Select Case intMsgParam

                        ' Warning codes 3, 14, 15 and 16 ask the user to act. Each shows a
                        ' message, sets blnErrInStartProc, switches to EWID_WAITUSER and jumps to
                        ' OUTEXT. Codes 15 and 16 set only OK visible.
                        Case 3
                            str = lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & lng_Gets(IDS.Olio_usato) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                            ' These are set after the flag masks were applied, so code 3 shows
                            ' both keys whatever the flags said.
                            gCtl.Ctl(CTL.btnESC).ctl.Visible = True
                            gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                            blnErrInStartProc = True
                            intSts = STS.EWID_WAITUSER
                            GoTo OUTEXT

                        Case 15
                            str = lng_Gets(IDS.Inserire_la_bottiglia) & _
                                       vbLf & lng_Gets(IDS.PAG) & " " & _
                                                lng_Gets(IDS.Olio) & _
                                                vbLf & lng_Gets(IDS.Nell_attacco_superiore_di_iniezione) & _
                                                vbLf & lng_Gets(IDS.e_premere_Ok)


                            app_MsgBox(True, MSGBOXTYP.INFO, str)

                            gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                            blnErrInStartProc = True
                            intSts = STS.EWID_WAITUSER

                            GoTo OUTEXT

                        Case 16
                            str = lng_Gets(IDS.Inserire_la_bottiglia) & _
                                          vbLf & lng_Gets(IDS.POE) & " " & _
                                                  lng_Gets(IDS.Olio) & _
                                                vbLf & lng_Gets(IDS.Nell_attacco_centrale_di_iniezione) & _
                                                vbLf & lng_Gets(IDS.e_premere_Ok)

                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                            blnErrInStartProc = True
                            intSts = STS.EWID_WAITUSER
                            GoTo OUTEXT

                        Case 14
                            ' The oil reading comes from the dye channel when POE is enabled and
                            ' POE oil is selected, otherwise from the oil-in channel.
                            If gblnPoe And uCarica(IDVALAUTOMATICA.OILEPOE).sel Then
                                strVal = Io_strConvert(ADCVAL.B4_TRACCIANTE, , True)
                            Else
                                strVal = Io_strConvert(ADCVAL.B2_OLIOIN, , True)
                            End If

                            str = lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & _
                                      lng_Gets(IDS.Start_per_continuare) & " " & vbLf & _
                                                lng_Gets(IDS.Olio) & " :" & strVal
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            gCtl.Ctl(CTL.btnOK).ctl.Visible = True
                            gCtl.Ctl(CTL.btnESC).ctl.Visible = True

                            blnErrInStartProc = True
                            intSts = STS.EWID_WAITUSER
                            GoTo OUTEXT

                        Case 12
GetF500:
                            ' Code 12 reports too little refrigerant and waits with ESC shown.
                            ' Unlike the other prompting codes, it leaves blnErrInStartProc
                            ' unchanged.
                            str = lng_Gets(IDS.Refrigerante_insuff)

                            app_MsgBox(True, MSGBOXTYP.INFO, str)


OUTFLLF:
                            gCtl.Ctl(CTL.btnESC).ctl.Visible = True
                            intSts = STS.EWID_WAITUSER

                        ' Other warning codes change nothing here.
                        Case Else : GoTo OUTEXT


                    End Select
                    ' --------------------------------------------------------------------------------------------------------------

            End Select
OUTEXT:
            ' --------------------------------------------------------------------------------------------------------------
            If Not blnLoop Then Exit Do
            ' The key code is used only in the first pass, so a chained state cannot act on the
            ' same press again.
            intPhaseId = -1
        Loop
    End Sub

End Module
