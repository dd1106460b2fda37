' Drives the refrigerant charge screen as a state machine that the application calls again and
' again with init, go-to-state, key and I/O-message events. CtlSetup builds the page's controls;
' wCarica_Automa first reacts to the I/O message (phase layouts, live values, errors, warnings,
' completion) and then runs a state loop, which chains internal states within one call while
' blnInterno is set and otherwise returns to wait for the next event. In the option state the user
' picks a side, a refrigerant amount and optional PAG oil, POE oil or dye. OK writes these into
' the shared gauDat slots and answers the procedure, which then reports its phases back through
' FASE_START messages. On completion the totals are copied to the public gsng fields and the page
' hands over to the next one.
Option Explicit On
Module wCarica
    ' The data slots of the charge entry phase (amounts in, limits from the library), as wAutomatica
    ' numbers them: 0 refrigerant, 1 PAG oil, 2 dye, 3 hose side, 5 POE oil, 6-8 limits, 9 POE on.
    Private Enum IOVAL
        GetPesoDaCaricare = DATVAL.VALORE1
        OilCaricatoInPeso = DATVAL.VALORE2
        DyeCaricatoInPeso = DATVAL.VALORE3
        GetPoe = DATVAL.VALORE4
        OilCaricatoInPesoPoe = DATVAL.VALORE6
        PesoDaCaricareKG = DATVAL.VALORE7
        OilCaricatoInPeso_Lim = DATVAL.VALORE8
        DyeCaricatoInPeso_Lim = DATVAL.VALORE9
        GetPoeEnable = DATVAL.VALORE10
    End Enum


    ''' <summary>
    ''' States of wCarica_Automa. init, LAYOUT and STARTPROCEDURE run back to back in one call.
    ''' RUNPROCEDURE, WAITPHASE, USEROPTION_WAITUSER, WAITUSER_MANUAL, EWID_WAITUSER and WAITFINALE
    ''' wait for later events. BEEP and LAYOUTFINALE act once and move on, and done ends the page.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER_MANUAL
        FASE_CARICA_REFRIGERANTE
        FASE_CARICA_OLIO
        FASE_CARICA_TRACCINATE
        USEROPTION_WAITUSER
        EWID_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        BEEP
        done
    End Enum

    ''' <summary>
    ''' Index of every control in gCtl.Ctl, and the order is relied on. PICn equals BTNn + 7, and
    ''' CtlSetup lays out each icon at ctlind + 7. Each text box is followed directly by its unit
    ''' label, so ctl1 + 1 shows or hides the pair. last (30) bounds the key checks.
    ''' </summary>
    Private Enum CTL As Integer
        BTN0 = 0
        BTN1
        BTN2
        BTN3
        BTN4
        BTN5
        BTN6
        PIC0
        PIC1
        PIC2
        PIC3
        PIC4
        PIC5
        PIC6
        TXTDYE
        LBLDYEUDM
        TXTOIL
        LBLOILUDM
        TXTREF
        LBLREFUDM
        TXTOILPOE
        LBLOILPOEUDM
        LBLTITLE
        LBLVAL
        LBLVALDES
        LBLVALUDM
        LBLMSGVAL
        BTNESC
        BTNOK
        BTMENU
        last
    End Enum

    Private Enum IDVALCARICA As Integer

        MODE
        DYE
        OIL
        REF
        OILPOE
        last
    End Enum

    ''' <summary>
    ''' Set by the current phase in the FASE_START handler. It decides how a DATVALUECHANGED message
    ''' formats gauDat(0): ON/OFF for manual injection, a weight for oil, dye and refrigerant, and
    ''' minutes:seconds for the pressure check.
    ''' </summary>
    Private Enum STSVALUE As Integer
        DATA_CHANGE_MANUAL = 0
        DATA_CHANGE_OIL
        DATA_CHANGE_DYE
        DATA_CHANGE_GAS
        DATA_CHANGE_TIME
    End Enum

    ''' <summary>
    ''' One entry of uCarica. v holds the side code (entry 0) or an amount, with -1 meaning not set,
    ''' and sel marks the entry as chosen. Only chosen entries are sent to the procedure when OK is
    ''' accepted.
    ''' </summary>
    Private Structure DATICARICA

        Dim v As Single
        Dim sel As Boolean
    End Structure

    Private KeySet(intNumVoci) As Integer
    ''' <summary>
    ''' Entries by index: 0 side (0 HP, 1 LP, 2 HP+LP), 1 dye, 2 PAG oil, 3 refrigerant, 4 POE oil.
    ''' The key handlers use the same index as ctlr, paired with BTN5, BTN3, BTN6 and BTN4 and their
    ''' text boxes.
    ''' </summary>
    Private uCarica(4) As DATICARICA
    Private blnOkInput As Boolean = Nothing
    Private blnEditOn As Boolean = Nothing
    ''' <summary>
    ''' While blnEditOn is True this holds the CTL index of the text box being typed into; otherwise
    ''' it is -1. OK and ESC read it to know which entry to store or cancel, and side and item
    ''' buttons are ignored until the edit ends.
    ''' </summary>
    Private intEditOn As Integer = -1
    ''' <summary>
    ''' Created in the BEEP state with a 15000 ms interval. Its Tick handler repeats the beep until
    ''' a visible key pressed in EWID_WAITUSER disables and disposes it.
    ''' </summary>
    Private WithEvents tmrHalfBeepEnd As Timer

    ''' <summary>
    ''' Totals reported by the procedure. The refrigerant figure is zeroed at STARTPROCEDURE and at
    ''' the cylinder-condition phase, updated live by gas value messages, and all three are taken
    ''' from gauDat(0), (1) and (2) on PROCEDURECOMPLETE.
    ''' </summary>
    Public gsngRefrigeranteCaricato As Single = 0
    Public gsngOlioCaricato As Single = 0
    Public gsngTraccianteCaricato As Single = 0
    Public gblnOlioModificabile As Boolean = False
    Public gblnTraccianteModificabile As Boolean = False
    ''' <summary>
    ''' Start argument given to the charge procedure instead of 0 when gblnPoeSelected is set on
    ''' entry; STARTPROCEDURE clears that flag as it uses it.
    ''' </summary>
    Public STS_CHARGE_BACK_IN As Integer = 6

    ''' <summary>
    ''' Kept across calls: intSts is the current state, and intStsValue stays as the latest phase
    ''' set it until another phase changes it.
    ''' </summary>
    Private intSts As STS
    Private intStsValue As STSVALUE

    Private intNumVoci As Int32
    Private sng, sng1 As Single
    ''' <summary>
    ''' Scratch values shared by the handlers. strVal also keeps the last formatted value between
    ''' messages, so a DATVALUECHANGED with no matching format case shows the previous text again.
    ''' </summary>
    Private str, strVal As String

    Private int As Int32
    Private intTimeVuotoDefault As Int32

    ''' <summary>
    ''' Builds this page's controls in gCtl.Ctl: it sets their texts, places each one, adds them to
    ''' fMain and leaves every one hidden so that each phase shows only what it needs. The row step
    ''' dY = (205 - 35) \ 7 = 24 fits seven rows. There is no Return, so the result is 0, which the
    ''' caller ignores.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Int32, c As Int32, ctlind As Int32
        Dim x0 As Int32, dX As Int32, dY As Int32
        Dim tBtnH As Int32, tBtnV As Int32
        Dim PP_PAGSTARTY As Int32
        Dim PP_BTNSDY As Int32
        Dim hbar As Int32

        PP_PAGSTARTY = 35
        PP_BTNSDY = 205
        dY = (PP_BTNSDY - PP_PAGSTARTY) \ 7
        dX = 20
        tBtnV = 120

        ' CTL.last - 1 is BTMENU (29), the highest index this page uses.
        app_InitCtls(CTL.last - 1)

        ' Seven option buttons, indexes 0 to 6; the layout loops below run 0 To intNumVoci
        ' inclusive.
        intNumVoci = 6

        tBtnH = 0
        x0 = 10
        tBtnV = 120
        hbar = 120

        ' With intNumVoci set to 6 just above, this branch is not taken. For fewer than five items
        ' it would widen the buttons to 240 and add an offset of 20, and for fewer than three it
        ' would raise x0 from 10 to 50.
        If intNumVoci < 5 Then
            hbar = 240
            tBtnH = 20
            If intNumVoci < 3 Then x0 = 50
        End If

        'buttons
        ctlind = CTL.BTN0
        'pag titolo
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.HP)

        ctlind += 1
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.LP)

        ctlind += 1
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.HP) & "+" & lng_Gets(IDS.LP)
        ctlind += 1
        ' On POE machines the oil button is labelled PAG oil, to tell it apart from the POE oil
        ' button that follows.
        gCtl.Ctl(ctlind).Text = IIf(gblnPoe, lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio), lng_Gets(IDS.Olio))
        ctlind += 1
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio)
        ctlind += 1
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.Tracciante)
        ctlind += 1
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.Refrigerante)
        ctlind = CTL.LBLTITLE
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.Carica)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        ctlind = CTL.LBLMSGVAL
        gCtl.Ctl(ctlind).Text = ""
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.MSG, 10, 90, -1, 40, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        ctlind = CTL.LBLVALDES
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        ctlind = CTL.LBLVAL
        gCtl.Ctl(ctlind).Text = "..."
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        ctlind = CTL.LBLVALUDM
        gCtl.Ctl(ctlind).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.UDM, 264, 147, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'pag - add fino alla fine

        'modo
        i = PP_PAGSTARTY + 5 + (3 * dY)
        ' Each input row starts at 35 + 5 + n*24, so oil (n=3) sits at 112, POE oil at 136, dye at
        ' 160 and refrigerant at 184. The option button in the same row starts at 10 + 35 + n*24
        ' (117 for BTN3), five units lower, so each box lines up with its button.
        ctlind = CTL.TXTOIL
        gCtl.Ctl(ctlind).Text = "0"
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.INPUTUSER, 170, i, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3)
        ' Each input box is switched to numeric entry; the cast requires the control behind the
        ' slot to be a clsTxtMobile.
        CType(gCtl.Ctl(ctlind).ctl, clsTxtMobile).IsNumeric = True
        ctlind += 1
        gCtl.Ctl(ctlind).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.UDM, 260, i + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'pag - add fino alla fine
        'modo oilpoe
        i = PP_PAGSTARTY + 5 + (4 * dY)
        ctlind = CTL.TXTOILPOE
        gCtl.Ctl(ctlind).Text = "0"
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.INPUTUSER, 170, i, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3)
        CType(gCtl.Ctl(ctlind).ctl, clsTxtMobile).IsNumeric = True
        ctlind += 1
        gCtl.Ctl(ctlind).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.UDM, 260, i + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'pag - add fino alla fine
        'modo dye
        i = PP_PAGSTARTY + 5 + (5 * dY)
        ctlind = CTL.TXTDYE
        ' These starting texts are replaced with the procedure's values when CARICA_START_IN_KG
        ' arrives.
        gCtl.Ctl(ctlind).Text = "7"
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.INPUTUSER, 170, i, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3)
        CType(gCtl.Ctl(ctlind).ctl, clsTxtMobile).IsNumeric = True
        ctlind += 1
        gCtl.Ctl(ctlind).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.UDM, 260, i + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'pag - add fino alla fine
        'modo ref
        i = PP_PAGSTARTY + 5 + (6 * dY)
        ctlind = CTL.TXTREF
        gCtl.Ctl(ctlind).Text = "0"
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.INPUTUSER, 170, i, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4)
        CType(gCtl.Ctl(ctlind).ctl, clsTxtMobile).IsNumeric = True
        ctlind += 1
        gCtl.Ctl(ctlind).Text = app_GetsUdm(DIMENSION.PESO)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.UDM, 260, i + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'pag msg add fino alla fine
        ctlind = CTL.BTNESC
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        ctlind = CTL.BTNOK
        gCtl.Ctl(ctlind).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)
        ctlind = CTL.BTMENU
        gCtl.Ctl(ctlind).Text = "MENU"
        app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H2, CODCOLOR.BLACK, -1)

        'buttons fine
        For ctlind = 0 To intNumVoci
            ' ctlind \ 7 is 0 for every index from 0 to 6, so all buttons share one column with c
            ' = 30 (icons at 5), and only the row changes. For BTN2, i = 35 + 2*24 = 83, placed at
            ' 10 + 83 = 93. Index 7 onward would start a second column 150 further across.
            c = 30 + ((30 + tBtnV) * (ctlind \ 7))
            i = PP_PAGSTARTY + (ctlind Mod 7) * dY
            app_LayoutAndSetCtl(ctlind, CTLLAYOUTTYPE.BTNV, tBtnH + c, x0 + i, hbar, dX, -1, CODCOLOR.BLACK, -1)
            c = 5 + ((30 + tBtnV) * (ctlind \ 7))
            ' The icon of option button n is PICn = n + 7, a 20x20 square laid out just left of
            ' the button.
            app_LayoutAndSetCtl(ctlind + 7, CTLLAYOUTTYPE.BTNVPICMINI, tBtnH + c, x0 + i, 20, 20, -1, CODCOLOR.BLACK, -1)
        Next
        ' Layout is suspended while the controls are added, and it is resumed with False, so fMain
        ' does not run a layout pass for each Add.
        fMain.SuspendLayout()
        ' Labels, text boxes and command buttons are added first, then the option buttons, then
        ' their icons.
        For ctlind = CTL.PIC6 To CTL.BTMENU
            fMain.Controls.Add(gCtl.Ctl(ctlind).ctl)
        Next
        For ctlind = 0 To intNumVoci
            fMain.Controls.Add(gCtl.Ctl(ctlind).ctl)
        Next
        For ctlind = CTL.PIC0 To CTL.PIC0 + intNumVoci
            fMain.Controls.Add(gCtl.Ctl(ctlind).ctl)
        Next

        ' Every gCtl control starts hidden; CARICA_START_IN_KG and the other phase handlers show
        ' only the controls they need.
        For ctlind = 0 To CTL.last - 1

            gCtl.Ctl(ctlind).ctl.Visible = False

        Next
        ' When gblnPelveBexProcedurePDF is set, a 24x24 logo picture from the application folder
        ' is added at the top left. It is not in gCtl, so the hide loops here and in the phase
        ' handlers do not touch it.
        If gblnPelveBexProcedurePDF Then
            Dim pbLogo As PictureBox


            pbLogo = New PictureBox()
            pbLogo.Width = 24
            pbLogo.Height = 24
            pbLogo.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            pbLogo.Left = 30
            pbLogo.Top = 10
            pbLogo.SizeMode = PictureBoxSizeMode.StretchImage
            pbLogo.Visible = True
            fMain.Controls.Add(pbLogo)
        End If
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Single entry point for every event on this page. INIT restarts at STS.init, GOTOSTS forces
    ''' the state in intParam, KEYPC passes a pressed key as a CTL index, and IOMESSAGE passes a
    ''' message code in intParam with its argument in intOption. The message part runs first and may
    ''' change intSts. The loop below then acts on the state with the key, if any, so one call can
    ''' both react to a message and move the state on.
    ''' </summary>
    Public Sub wCarica_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)




        ' Holds the last state written to the debug log, so each state is logged once when
        ' entered. done resets it to -2 so the next run logs its first state again.
        Static intIoMsgPrev As Int32 = -2
        Static intTimerVal As Int32 = 0

        Dim blnInterno As Boolean
        Dim blnOkInput As Boolean
        Dim fase As FSID
        Dim intGoPag As PAG = PAG.init
        Dim keyBtn As Int32 = -1
        Dim intIOMsg As IOMSG = CType(-1, IOMSG)
        Dim intIoParam As Int32 = -1
        Dim errBits As Int32
        Dim ctl1 As CTL, ctlr As CTL, ctlBtn As CTL
        ' Set by the BEEP state and cleared only in STS.init. While it is set, a key accepted in
        ' EWID_WAITUSER stops and disposes the beep timer.
        Static blnBeepEnd As Boolean = False


        If intMode = AUTOMA.INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA.GOTOSTS Then
            intSts = CType(intParam, STS)
        End If
        If intMode = AUTOMA.KEYPC Then
            'da layout di default : tasti pressi in app
            'usare e marcare il key da gestire in layout pagina
            keyBtn = intParam
        End If
        If intMode = AUTOMA.IOMESSAGE Then
            ' Messages are dropped before init has built the page and while the final message
            ' waits for a key, so phase, value and error messages do not alter the page in those
            ' states.
            If intSts = STS.init Or intSts = STS.WAITFINALE Then
                Exit Sub
            End If
            intIOMsg = CType(intParam, IOMSG)
            intIoParam = intOption
        End If

        'debug
        fMain.lblDbg.Text = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)
        ' Every message except the once-per-second clock is logged.
        If intIOMsg > -1 AndAlso intIOMsg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & intIOMsg.ToString, False)
        End If

        ' intIoParam carries the phase id. Every phase hides the progress bar, shows the library's
        ' message string in the debug label and resets the debug readouts. Most phases then call
        ' app_PageSign with a short page code, hide every control up to BTMENU and show only the
        ' title and the values the phase reports. Phases that set intStsValue also fix how later
        ' DATVALUECHANGED messages are formatted.
        If intIOMsg = IOMSG.FASE_START Then
            fase = CType(intIoParam, FSID)
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            io_DebugString("       *app PHA: " & fase.ToString, False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."
            Select Case fase

                ' Opens the option screen. It resets all five uCarica entries to v = -1 and not
                ' chosen, fills each text box from the value the procedure supplies, preselects
                ' refrigerant and shows the option buttons, their icons, OK and ESC. The state
                ' moves to USEROPTION_WAITUSER, so later key calls are handled by that case.
                Case FSID.CARICA_START_IN_KG
                    app_PageSign("C00")
                    intSts = STS.USEROPTION_WAITUSER
                    For i = 0 To uCarica.Length - 1
                        uCarica(i).v = -1
                        uCarica(i).sel = False
                    Next

                    'TEXTBOX MISURE
                    '-- PESO BOMBOLA
                    sng = gauDat(IOVAL.GetPesoDaCaricare).s * 1000
                    ' The refrigerant slot is scaled by 1000 for display and entry. The limit
                    ' checked on OK gets the same factor, so a supplied 0.75 becomes 750 and is
                    ' compared with its limit times 1000.
                    uCarica(3).v = sng

                    gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)
                    '-- PESO OLIO
                    sng = gauDat(IOVAL.OilCaricatoInPeso).s
                    uCarica(2).v = sng
                    gCtl.Ctl(CTL.TXTOIL).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)
                    sng = gauDat(IOVAL.DyeCaricatoInPeso).s
                    uCarica(1).v = sng
                    gCtl.Ctl(CTL.TXTDYE).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)
                    sng = gauDat(IOVAL.OilCaricatoInPesoPoe).s
                    uCarica(4).v = sng
                    gCtl.Ctl(CTL.TXTOILPOE).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)

                    uCarica(3).sel = True
                    blnEditOn = False
                    intEditOn = -1
                    ' Side and item buttons BTN0 to BTN5 are given normal colours; BTN6 is
                    ' highlighted below because refrigerant starts chosen.
                    For ctlr = CTL.BTN0 To CTL.BTN0 + intNumVoci
                        Select Case ctlr
                            Case CTL.BTN0 To CTL.BTN5
                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                        End Select
                        gCtl.Ctl(ctlr).ctl.Visible = True
                    Next
                    For ctlr = CTL.PIC0 To CTL.PIC0 + intNumVoci

                        gCtl.Ctl(ctlr).ctl.Visible = True

                    Next
                    gCtl.Ctl(CTL.BTN3).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC3).ctl.Visible = True
                    ' The POE oil button appears only when gblnPoe is set, while its icon is shown
                    ' either way.
                    gCtl.Ctl(CTL.BTN4).ctl.Visible = gblnPoe
                    gCtl.Ctl(CTL.PIC4).ctl.Visible = True

                    gCtl.Ctl(CTL.BTN6).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC6).ctl.Visible = True

                    ' With a vehicle selected from either database, a non-empty field 6 of
                    ' gastrCliente replaces the supplied refrigerant amount in both uCarica(3) and
                    ' the text box. It is used as it stands, without the factor of 1000.
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        If gastrCliente(6) <> "" Then

                            sng = CType(gastrCliente(6), Single)

                            uCarica(3).v = sng
                            gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False)

                        End If
                    End If

                    gCtl.Ctl(CTL.TXTREF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLREFUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN6).ctl.ForeColor = Color.White
                    gCtl.Ctl(CTL.BTN6).ctl.BackColor = Color.Black
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                Case FSID.CARICA_START_OLIO

                    app_PageSign("C01")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Iniezione_olio) & "." & vbCrLf & lng_Gets(IDS.Controllo_pressione)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                ' Manual injection phases wait in WAITUSER_MANUAL. MENU and OK stay visible, the
                ' value label starts at OFF, and later DATVALUECHANGED messages switch it between
                ' ON and OFF.
                Case FSID.CARICA_START_OLIO_CHARGE_MANUAL
                    app_PageSign("C12")
                    intSts = STS.WAITUSER_MANUAL
                    intStsValue = STSVALUE.DATA_CHANGE_MANUAL
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Iniezione_olio_manuale) & "..."
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.BTMENU).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Carica)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.OFF)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_MENU_per_aprire_e_chiudere) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                ' Oil and dye charge phases show the amount loaded so far in the value label, fed
                ' by DATVALUECHANGED.
                Case FSID.CARICA_START_OLIO_CHARGE


                    intStsValue = STSVALUE.DATA_CHANGE_OIL

                    app_PageSign("C02")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Iniezione_olio) & "..."
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.CAPACITA)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                Case FSID.CARICA_START_TRACCIANTE_CHARGE_MANUAL
                    app_PageSign("C13")
                    intSts = STS.WAITUSER_MANUAL
                    intStsValue = STSVALUE.DATA_CHANGE_MANUAL
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Iniezione_tracciante_manuale) & "..."
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.BTMENU).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Carica)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.OFF)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_MENU_per_aprire_e_chiudere) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                Case FSID.CARICA_START_TRACCIANTE
                    app_PageSign("C03")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Iniezione_tracciante) & "." & vbCrLf & lng_Gets(IDS.Controllo_pressione)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.CARICA_START_TRACCIANTE_CHARGE
                    intStsValue = STSVALUE.DATA_CHANGE_DYE

                    app_PageSign("C04")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Iniezione_tracciante) & "..."
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.CAPACITA)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                Case FSID.CARICA_AIRPURGE_START
                    app_PageSign("C05")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica_in_corso) & ":" & vbCrLf & lng_Gets(IDS.spurgo_aria)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case FSID.CARICA_ISV_CONDITION
                    app_PageSign("C06")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica_in_corso) & ":" & vbCrLf & lng_Gets(IDS.Condizione_bombola)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True


                    ' The charged refrigerant figure restarts from zero here, and gas value
                    ' messages then update it.
                    gsngRefrigeranteCaricato = 0.0
                Case FSID.CARICA_START_REFRIGERANTE
                    app_PageSign("C07")
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    ' The side chosen on the option screen comes back through the GetPoe slot
                    ' written on OK. 0 is shown as HP, 1 as LP and any other value as HP+LP.
                    uCarica(0).v = CType(gauDat(IOVAL.GetPoe).s, Int32)
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica_in_corso) & ":" & vbCrLf & lng_Gets(IDS.lato) & " " & _
                    IIf(uCarica(0).v = 0, lng_Gets(IDS.HP), IIf(uCarica(0).v = 1, lng_Gets(IDS.LP), lng_Gets(IDS.HP) & "+" & lng_Gets(IDS.LP)))
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True


                Case FSID.CARICA_PRESSURE_CHECK

                    app_PageSign("C11")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pre_Carica_Leak_Test)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    ' From this phase on, each value message is read as seconds and shown as
                    ' minutes:seconds.
                    intStsValue = STSVALUE.DATA_CHANGE_TIME


                Case FSID.CARICA_HOSE_COMP
                    app_PageSign("C08")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Compensazione_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    ' Value messages during hose compensation are read as refrigerant weight and
                    ' keep gsngRefrigeranteCaricato current, though the value label stays hidden.
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                Case FSID.CARICA_HOSE_EQUAL
                    app_PageSign("C09")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Equalizzazione_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case FSID.CARICA_HOSE_CLEAR
                    app_PageSign("C10")
                    For ctlr = 0 To CTL.BTMENU
                        gCtl.Ctl(ctlr).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case Else
                    ' An unknown phase still gets a page code: '?' plus the phase number padded
                    ' with '?' to three characters, so phase 7 gives '?7??'. The title shows the
                    ' enum name.
                    str = "?" & CStr(fase).PadRight(3, "?"c)
                    app_PageSign(str)

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = fase.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        ' intIoParam is the length of the coming timed step. It is kept as text in gstrTTime so
        ' each one-second message can show elapsed/total, and it is passed to the bar setup.
        If intIOMsg = IOMSG.INTERVALTIME Then 'setup messaggi
            gstrTTime = CStr(intIoParam) 'per aggiornare progressbar nel loop
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intIoParam)
        End If

        If intIOMsg = IOMSG.ORARIO1SEC Then  'passa tutto anche pagine comandate, si filtra qui

            ' Updated only while the bar is visible; with a total of 90 and a tick carrying 30,
            ' the debug label reads '30/90'.
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(intIoParam) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intIoParam, 100)
            End If
        End If

        ' gauDat(0) carries the current value. It is formatted according to the intStsValue left
        ' by the last phase and written to the value label.
        If intIOMsg = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue

                Case STSVALUE.DATA_CHANGE_OIL
                    strVal = app_ValVideo(DIMENSION.PESO, gauDat(0).s, False)

                Case STSVALUE.DATA_CHANGE_MANUAL
                    If gauDat(0).s > 0 Then
                        strVal = lng_Gets(IDS.ON_)
                    Else
                        strVal = lng_Gets(IDS.OFF)
                    End If

                Case STSVALUE.DATA_CHANGE_DYE
                    strVal = app_ValVideo(DIMENSION.PESO, gauDat(0).s, False)
                Case STSVALUE.DATA_CHANGE_GAS
                    gsngRefrigeranteCaricato = gauDat(0).s
                    strVal = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato, False)
                ' Seconds become minutes and two-digit seconds: 125 gives Floor(125/60) = 2 and
                ' 125 Mod 60 = 5, shown as '2:05'.
                Case STSVALUE.DATA_CHANGE_TIME
                    sng = gauDat(0).s
                    sng = sng
                    int = CType(Math.Floor(sng / 60), Int32)

                    strVal = CStr(int) & ":" & String.Format("{0,0:d2}", CType(sng Mod 60, Int32))
            End Select
            ' A failure while writing the label is logged and the message handling carries on.
            Try
                gCtl.Ctl(CTL.LBLVAL).ctl.Text = strVal

            Catch ex As Exception
                io_DebugString("------- IOMSG.DATVALUECHANGED [wCarica_Automa()]", False)
            End Try
        End If

        ' A completion code of 2 or 3 is stored in gblnAbortProcId and marks a program abort
        ' unless the user already aborted; code 3 later selects the high-pressure text. The state
        ' is set to LAYOUTFINALE, which the loop runs in this same call, after the totals are
        ' copied from gauDat(0), (1) and (2).
        If intIOMsg = IOMSG.PROCEDURECOMPLETE Then
            If intIoParam = 2 Or intIoParam = 3 Then
                gblnAbortProcId = intIoParam
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
            gsngRefrigeranteCaricato = gauDat(0).s
            gsngOlioCaricato = gauDat(1).s
            gsngTraccianteCaricato = gauDat(2).s
        End If

        If intIOMsg = IOMSG._ERROR Or intIOMsg = IOMSG._WARNING Then 'settaggio tasti attivi su msgbox in base a maschera user
            'bit 16,17 muste ok-esc
            errBits = intIoParam And &HFFFF0000

            ' The high 16 bits are button flags and the low 16 bits the message code. For &H30016,
            ' errBits is &H30000, so ESC (bit 17) and OK (bit 16) are both shown, and the code is
            ' &H16 = 22, the slow-charge error.
            intIoParam = intIoParam And &HFFFF

            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (errBits And 1 << 17) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (errBits And 1 << 16) <> 0
        End If

        ' Most listed codes open a message box and move to EWID_WAITUSER, where a visible OK or
        ' ESC sends the answer back; code 23 passes through BEEP first. Codes not listed here only
        ' change the OK/ESC visibility set above.
        Select Case intIOMsg ' mesaggi informativi anche da durante procedura
            Case IOMSG._ERROR
                Select Case intIoParam
                    Case 21
                        str = lng_Gets(IDS.Errore_pulizia_aria)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case 22
                        str = lng_Gets(IDS.Errore_carica_lenta) & vbLf & lng_Gets(IDS.Riprovare) & "?"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)

                        intSts = STS.EWID_WAITUSER
                End Select
            Case IOMSG._WARNING
                Select Case intIoParam
                    Case 54


                        ' gblnAbortUser is cleared on a pause; PROCEDURECOMPLETE and LAYOUTFINALE
                        ' read it later to decide how the run ended.
                        str = lng_Gets(IDS.Pausa_Carica)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        gCtl.Ctl(CTL.TXTREF).ctl.Text = strVal

                        intSts = STS.EWID_WAITUSER
                        gblnAbortUser = False



                    Case 12
                        str = lng_Gets(IDS.Refrigerante_insuff)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case 14
                        ' The bottle reading shown depends on the oil chosen: the B4 input when
                        ' POE support is on and POE oil is chosen, otherwise B2.
                        If gblnPoe And uCarica(4).sel Then ' poe selezionato
                            strVal = io_strConvert(ADCVAL.B4_TRACCIANTE, -999999, True)
                        Else
                            strVal = io_strConvert(ADCVAL.B2_OLIOIN, -999999, True)
                        End If

                        str = lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & lng_Gets(IDS.Start_per_continuare) & " " & vbLf & lng_Gets(IDS.Olio) & " :" & strVal
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 13
                        ' Shows the LP reading that is too high for oil injection; code 17 does
                        ' the same for dye.
                        strVal = io_strConvert(ADCVAL.P1_LP, -999999, False)
                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & lng_Gets(IDS.per_inserire_olio) & ":" & vbLf & strVal
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case 18
                        If gblnPoe And uCarica(4).sel Then ' poe selezionato
                            strVal = io_strConvert(ADCVAL.B4_TRACCIANTE, -999999, True)
                        Else
                            strVal = io_strConvert(ADCVAL.B2_OLIOIN, -999999, True)
                        End If

                        str = lng_Gets(IDS.Controllo_tracciante_boccetto) & vbLf & lng_Gets(IDS.Start_per_continuare) & " " & vbLf & lng_Gets(IDS.Tracciante) & " :" & strVal
                        app_MsgBox(True, MSGBOXTYP.INFO, str)

                        intSts = STS.EWID_WAITUSER

                    Case 17
                        strVal = io_strConvert(ADCVAL.P1_LP, -999999, False)
                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & lng_Gets(IDS.per_inserire_tracciante) & ":" & vbLf & strVal
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 23
                        ' The text offers ESC as an answer, so ESC is forced visible, and BEEP
                        ' starts the repeating beep before the wait in EWID_WAITUSER.
                        str = lng_Gets(IDS.Equalizzazione_tubi) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare) & " " & lng_Gets(IDS.o) & vbLf & lng_Gets(IDS.Premere_ESC) & " " & lng_Gets(IDS.se_una_porta_e_connessa)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        intSts = STS.BEEP
                    Case 24

                        str = lng_Gets(IDS.Chiudere_tubo_HP) & vbLf & lng_Gets(IDS.Aprire_tubo_LP) & vbLf & lng_Gets(IDS.Accendere_l_impianto_AC_al_massimo)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 25
                        str = lng_Gets(IDS.Chiudere_tubo_LP) & vbLf & lng_Gets(IDS.Spegnere_l_impianto_AC) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 26
                        str = lng_Gets(IDS.Chiudere_tubi_HP_LP)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 27
                        str = lng_Gets(IDS.Scollegare_tubi_HP_LP)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 15
                        ' Codes 15 and 16 ask for the PAG or POE oil bottle, and 19 and 20 for the
                        ' dye bottle, each at the port the string names.
                        str = lng_Gets(IDS.Inserire_la_bottiglia) & vbLf & lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio) & vbLf & lng_Gets(IDS.Nell_attacco_superiore_di_iniezione) & vbLf & lng_Gets(IDS.e_premere_Ok)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)

                        intSts = STS.EWID_WAITUSER
                    Case 16
                        str = lng_Gets(IDS.Inserire_la_bottiglia) & vbLf & lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio) & vbLf & lng_Gets(IDS.Nell_attacco_centrale_di_iniezione) & vbLf & lng_Gets(IDS.e_premere_Ok)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 19
                        str = lng_Gets(IDS.Inserire_la_bottiglia) & vbLf & lng_Gets(IDS.Tracciante) & vbLf & lng_Gets(IDS.Nell_attacco_superiore_di_iniezione) & vbLf & lng_Gets(IDS.e_premere_Ok)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 20

                        str = lng_Gets(IDS.Inserire_la_bottiglia) & vbLf & lng_Gets(IDS.Tracciante) & vbLf & lng_Gets(IDS.Nell_attacco_centrale_di_iniezione) & vbLf & lng_Gets(IDS.e_premere_Ok)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 3

                        str = lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & lng_Gets(IDS.Olio_usato) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True 'msgboxtyp=alarm non visualiza anche menu esc
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        intSts = STS.EWID_WAITUSER
                End Select
        End Select

WaitFaseEnd:
        ' Runs one state per pass. A state that sets blnInterno makes the loop run again at once
        ' with the new state and keyBtn cleared, so a key is used by one state only. Otherwise the
        ' call returns and the state waits for the next event. DoEvents lets the form handle
        ' pending input and painting on each pass.
        Do
            blnInterno = False
            Application.DoEvents()

            If intSts <> intIoMsgPrev Then
                intIoMsgPrev = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If
            Select Case intSts
                Case STS.init
                    ' The page is reset and the beep flag cleared, then LAYOUT and STARTPROCEDURE
                    ' follow in this same call.
                    app_TogliControlli(fMain, False)
                    blnInterno = True
                    blnBeepEnd = False
                    intSts = STS.LAYOUT
                Case STS.LAYOUT

                    CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE

                Case STS.STARTPROCEDURE
                    ' Starts the charge procedure without setting blnInterno, so the call returns
                    ' and RUNPROCEDURE waits for PROCEDURESTART. gblnPoeSelected is used up here:
                    ' when set, it is cleared and the procedure starts with STS_CHARGE_BACK_IN (6)
                    ' instead of 0.
                    gsngRefrigeranteCaricato = 0

                    intSts = STS.RUNPROCEDURE
                    If gblnPoeSelected Then
                        gblnPoeSelected = False
                        io_GoProcedure(IOPROC.CHARGE, STS_CHARGE_BACK_IN)
                    Else
                        io_GoProcedure(IOPROC.CHARGE, 0)
                    End If

                Case STS.RUNPROCEDURE

                    ' Only PROCEDURESTART moves on. In WAITPHASE nothing happens, and the message
                    ' handlers above change intSts when the procedure needs the user.
                    If intIOMsg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                Case STS.WAITPHASE

                Case STS.USEROPTION_WAITUSER
                    ' A key counts only when it is a control index. While a message box is up, a
                    ' press only closes it, so the user must press again to act.
                    If keyBtn > -1 And keyBtn < CTL.last Then
                        If gblnMsgBoxView Then

                            app_MsgBox(False, MSGBOXTYP.INFO, "")
                        Else

                            Select Case keyBtn
                                Case CTL.BTN0 To CTL.BTN2
                                    ' Choosing a side marks uCarica(0) chosen and highlights the
                                    ' pressed button; this is ignored while a text box is being
                                    ' edited. gblnPoeSelected survives only if POE oil is chosen
                                    ' on a POE machine.
                                    If Not blnEditOn Then

                                        uCarica(0).sel = True
                                        gCtl.Ctl(keyBtn).ctl.ForeColor = Color.White
                                        gCtl.Ctl(keyBtn).ctl.BackColor = Color.Black
                                        If Not uCarica(4).sel Or Not gblnPoe Then
                                            gblnPoeSelected = False
                                        End If
                                        Select Case keyBtn 'disabilita altri tranne selezionato
                                            Case 0
                                                uCarica(0).v = 0
                                                ctlr = CTL.BTN1
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                ctlr = CTL.BTN2
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                            Case 1
                                                ' LP clears the highlight of BTN3 to BTN5, drops any
                                                ' PAG oil, dye and POE oil choice together with
                                                ' gblnPoeSelected, and hides their boxes and unit
                                                ' labels. Refrigerant stays chosen. The checks
                                                ' further down then refuse dye under LP, and refuse
                                                ' PAG oil unless POE support is on.
                                                uCarica(0).v = 1
                                                ctlr = CTL.BTN0
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                ctlr = CTL.BTN2
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                ctlr = CTL.BTN3
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                ctlr = CTL.BTN4
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                ctlr = CTL.BTN5
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                uCarica(2).sel = False
                                                uCarica(1).sel = False
                                                uCarica(4).sel = False
                                                gblnPoeSelected = False

                                                ctl1 = CTL.TXTOIL
                                                gCtl.Ctl(ctl1).ctl.Visible = False
                                                gCtl.Ctl(ctl1 + 1).ctl.Visible = False
                                                ctl1 = CTL.TXTDYE
                                                gCtl.Ctl(ctl1).ctl.Visible = False
                                                gCtl.Ctl(ctl1 + 1).ctl.Visible = False

                                                ctl1 = CTL.TXTOILPOE
                                                gCtl.Ctl(ctl1).ctl.Visible = False
                                                gCtl.Ctl(ctl1 + 1).ctl.Visible = False
                                            Case 2
                                                uCarica(0).v = 2
                                                ctlr = CTL.BTN0
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                                ctlr = CTL.BTN1
                                                gCtl.Ctl(ctlr).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlr).ctl.BackColor = gColBackground
                                        End Select
                                    End If


                                Case CTL.BTN3 To CTL.BTN6
                                    If Not blnEditOn Then

                                        ' Item buttons map to a text box and a uCarica index: BTN6
                                        ' refrigerant (3), BTN3 PAG oil (2), BTN5 dye (1), BTN4
                                        ' POE oil (4). A POE press without POE support is dropped.
                                        Select Case keyBtn
                                            Case CTL.BTN6
                                                ctl1 = CTL.TXTREF : ctlr = 3
                                            Case CTL.BTN3
                                                ctl1 = CTL.TXTOIL : ctlr = 2
                                            Case CTL.BTN5
                                                ctl1 = CTL.TXTDYE : ctlr = 1
                                            Case CTL.BTN4
                                                ctl1 = CTL.TXTOILPOE : ctlr = 4
                                        End Select
                                        If Not gblnPoe And ctl1 = CTL.TXTOILPOE Then Exit Sub


                                        ' Each refusal below shows an alarm and ends the call with
                                        ' the selection unchanged.
                                        If uCarica(0).v = 1 Then 'LP
                                            If ctl1 = CTL.TXTDYE Then
                                                str = lng_Gets(IDS.LP_selezionato) & vbLf & lng_Gets(IDS.Olio) & ", " & lng_Gets(IDS.Tracciante_non_abilitato)

                                                app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                                Exit Sub
                                            End If
                                            If ctl1 = CTL.TXTOIL And gblnPoe = False Then
                                                str = lng_Gets(IDS.LP_selezionato) & vbLf & lng_Gets(IDS.Olio_extra) & " " & lng_Gets(IDS.disabilitato)
                                                app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                                Exit Sub
                                            End If
                                        End If
                                        ' PAG and POE oil exclude each other: while one is chosen,
                                        ' the other's button is refused.
                                        If uCarica(2).sel AndAlso ctl1 = CTL.TXTOILPOE Then
                                            str = lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.selezionato) & vbLf & lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.disabilitato)
                                            app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                            Exit Sub
                                        End If
                                        If uCarica(4).sel AndAlso ctl1 = CTL.TXTOIL Then
                                            str = lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.selezionato) & vbLf & lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.disabilitato)
                                            app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                            Exit Sub
                                        End If

                                        'cambio stato poeselected:
                                        If ctlr = 4 Then
                                            ' A POE press toggles gblnPoeSelected and a PAG press
                                            ' clears it. On OK the flag is copied to
                                            ' gblnOilSelected and sent through the GetPoeEnable
                                            ' slot.
                                            If gblnPoeSelected Then
                                                gblnPoeSelected = False
                                            Else
                                                gblnPoeSelected = True
                                            End If
                                        ElseIf ctlr = 2 Then
                                            If gblnPoeSelected Then
                                                gblnPoeSelected = False
                                            End If
                                        End If
                                        'sposto sel fuori ingresso olio

                                        If Not gblnOilInEnable Or uCarica(0).v = 1 Then 'eseguito ingresso olio o LP
                                            ' When gblnOilInEnable is off or the side is LP, oil,
                                            ' POE oil and dye are plain on/off choices with no
                                            ' amount. A press toggles sel and the highlight,
                                            ' setting v to 1 when chosen and -1 when dropped, and
                                            ' the call ends here.
                                            Select Case ctl1
                                                Case CTL.TXTDYE, CTL.TXTOIL, CTL.TXTOILPOE
                                                    If Not uCarica(ctlr).sel Then
                                                        uCarica(ctlr).sel = True
                                                        gCtl.Ctl(keyBtn).ctl.ForeColor = Color.White
                                                        gCtl.Ctl(keyBtn).ctl.BackColor = Color.Black

                                                        uCarica(ctlr).v = 1
                                                    Else
                                                        uCarica(ctlr).sel = False
                                                        gCtl.Ctl(keyBtn).ctl.ForeColor = Color.Black
                                                        gCtl.Ctl(keyBtn).ctl.BackColor = gColBackground
                                                        uCarica(ctlr).v = -1
                                                    End If
                                                    Exit Sub
                                            End Select
                                        End If

                                        If keyBtn = CTL.BTN6 Then 'ref abilita input e messaggio per confermare no in edit

                                            ' Refrigerant always opens its box for editing, even
                                            ' though it starts chosen. OK and ESC are hidden, and
                                            ' the ESC case below ignores ESC during this edit.
                                            intEditOn = ctl1
                                            blnEditOn = True

                                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                            gCtl.Ctl(ctl1).ctl.Focus()
                                        Else

                                            ' Other items toggle. An unchosen item opens its box
                                            ' for an amount (blnOkInput True), while a chosen one
                                            ' is dropped, its box hidden and its button restored.
                                            ' An item becomes chosen only once OK accepts the
                                            ' typed amount.
                                            If Not uCarica(ctlr).sel Then
                                                blnOkInput = True
                                                intEditOn = ctl1
                                                blnEditOn = True
                                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                            Else

                                                intEditOn = -1
                                                blnEditOn = False
                                                blnOkInput = False
                                                uCarica(ctlr).sel = False
                                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                            End If
                                            gCtl.Ctl(ctl1).ctl.Visible = blnOkInput
                                            gCtl.Ctl(ctl1 + 1).ctl.Visible = blnOkInput
                                            If blnOkInput Then
                                                gCtl.Ctl(ctl1).ctl.Focus()

                                            Else
                                                gCtl.Ctl(keyBtn).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(keyBtn).ctl.BackColor = gColBackground


                                            End If
                                        End If
                                    End If
                                Case CTL.BTNESC
                                    'al cambio modo o esc esce da editabilita e click su icona attuale
                                    If blnEditOn Then
                                        ' ESC is ignored during a refrigerant edit. For another
                                        ' item it cancels the edit: the item is dropped and its
                                        ' button restored. The local blnOkInput is False on this
                                        ' call, so the box and its unit label are hidden. Dropping
                                        ' POE also clears gblnPoeSelected.
                                        If intEditOn = CTL.TXTREF Then Exit Sub
                                        ctl1 = intEditOn
                                        Select Case intEditOn
                                            Case CTL.TXTDYE
                                                ctlBtn = CTL.BTN5
                                                ctlr = 1
                                            Case CTL.TXTOIL
                                                ctlBtn = CTL.BTN3
                                                ctlr = 2
                                            Case CTL.TXTOILPOE
                                                ctlBtn = CTL.BTN4
                                                ctlr = 4
                                            Case CTL.TXTREF
                                                ctlBtn = CTL.BTN6
                                                ctlr = 3

                                        End Select

                                        Select Case intEditOn
                                            Case CTL.TXTREF

                                            Case Else

                                                uCarica(ctlr).sel = False
                                                If ctlr = 4 Then gblnPoeSelected = False
                                                gCtl.Ctl(ctlBtn).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(ctlBtn).ctl.BackColor = gColBackground
                                                gCtl.Ctl(ctl1).ctl.Visible = blnOkInput
                                                gCtl.Ctl(ctl1 + 1).ctl.Visible = blnOkInput
                                        End Select
                                        blnEditOn = False
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                        intEditOn = -1
                                        gCtl.Ctl(keyBtn).ctl.Focus()
                                    Else
                                        ' Outside an edit, ESC answers the procedure with 2 and
                                        ' the page waits for the next phase.
                                        io_SetValue(IOTODLL.AD_USER, 2)
                                        intSts = STS.WAITPHASE

                                    End If
                                Case CTL.BTNOK
                                    ' Copied on every OK press, before any check can return.
                                    gblnOilSelected = gblnPoeSelected
                                    If blnEditOn Then
                                        ctl1 = intEditOn
                                        Select Case intEditOn
                                            Case CTL.TXTDYE
                                                ctlBtn = CTL.BTN5
                                                ctlr = 1
                                            Case CTL.TXTOIL
                                                ctlBtn = CTL.BTN3
                                                ctlr = 2
                                            Case CTL.TXTOILPOE
                                                ctlBtn = CTL.BTN4
                                                ctlr = 4
                                            Case CTL.TXTREF
                                                ctlBtn = CTL.BTN6
                                                ctlr = 3

                                        End Select
                                        ' Trailing spaces are trimmed. Text that is not numeric
                                        ' leaves the edit open with nothing stored.
                                        str = gCtl.Ctl(intEditOn).ctl.Text.TrimEnd(" "c)
                                        If app_IsNumericString(str) Then
                                            'verificare validità limite massimo inserito - ok spec
                                            sng = CType(str, Single)
                                            ' An entry in EN units is converted to EU before the
                                            ' limit check and is stored in EU.
                                            If gidMetrica = GMETRICA.EN Then sng = app_ValConvert(sng, DIMENSION.PESO, GMETRICA.EN, GMETRICA.EU)

                                            ' Limits come from the procedure's slots, the
                                            ' refrigerant one scaled by 1000 like its amount. With
                                            ' a limit slot of 1.2, 1200 is accepted, while 1250 is
                                            ' refused with a notice and the edit stays open.
                                            ' Without POE support all three limits are checked;
                                            ' with it only refrigerant is, and POE oil never is.
                                            Select Case intEditOn
                                                Case CTL.TXTREF
                                                    sng1 = gauDat(IOVAL.PesoDaCaricareKG).s * 1000
                                                Case CTL.TXTOIL
                                                    sng1 = gauDat(IOVAL.OilCaricatoInPeso_Lim).s
                                                Case CTL.TXTDYE
                                                    sng1 = gauDat(IOVAL.DyeCaricatoInPeso_Lim).s
                                            End Select
                                            If Not gblnPoe Then
                                                If intEditOn = CTL.TXTREF Or intEditOn = CTL.TXTOIL Or intEditOn = CTL.TXTDYE Then
                                                    If sng > sng1 Then
                                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                                        Exit Sub
                                                    End If
                                                End If
                                            Else
                                                If intEditOn = CTL.TXTREF Then
                                                    If sng > sng1 Then
                                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                            ' An accepted amount marks the entry chosen,
                                            ' highlights its button, brings back OK and ESC and
                                            ' ends the edit.
                                            uCarica(ctlr).v = sng
                                            uCarica(ctlr).sel = True
                                            gCtl.Ctl(ctlBtn).ctl.ForeColor = Color.White
                                            gCtl.Ctl(ctlBtn).ctl.BackColor = Color.Black
                                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                            blnEditOn = False
                                            intEditOn = -1

                                            gCtl.Ctl(keyBtn).ctl.Focus()
                                        End If
                                    ElseIf uCarica(0).sel Then 'esce se almeno un valore settati


                                        ' With a side chosen, the side and refrigerant amount are
                                        ' written first; the PAG-or-POE requirement on POE
                                        ' machines can still refuse this OK afterwards.
                                        gauDat(IOVAL.GetPoe).s = uCarica(0).v
                                        gauDat(IOVAL.GetPesoDaCaricare).s = uCarica(3).v

                                        If gblnPoe AndAlso Not (uCarica(2).sel Or uCarica(4).sel) Then
                                            str = lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.o) & " " & lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio) & " " & vbLf & lng_Gets(IDS.necessari)
                                            app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                            Exit Sub
                                        End If
                                        ' On POE machines 0.1 is added to a chosen oil amount
                                        ' before it is sent, so 20 goes out as 20.1. An accepted
                                        ' OK leaves this state, so this happens once per
                                        ' confirmation.
                                        If gblnPoe And uCarica(2).sel Then
                                            uCarica(2).v += 0.1
                                        End If
                                        ' Items not chosen are sent as -1.
                                        gauDat(IOVAL.OilCaricatoInPeso).s = -1

                                        If uCarica(2).sel Then gauDat(IOVAL.OilCaricatoInPeso).s = uCarica(2).v

                                        gauDat(IOVAL.DyeCaricatoInPeso).s = -1
                                        If uCarica(1).sel Then gauDat(IOVAL.DyeCaricatoInPeso).s = uCarica(1).v
                                        If gblnPoe And uCarica(4).sel Then
                                            uCarica(4).v += 0.1
                                        End If

                                        gauDat(IOVAL.OilCaricatoInPesoPoe).s = -1
                                        If uCarica(4).sel Then gauDat(IOVAL.OilCaricatoInPesoPoe).s = uCarica(4).v
                                        ' The POE flag goes into the .a field of its slot, as 1 or
                                        ' 0.
                                        If gblnPoeSelected Then
                                            gauDat(IOVAL.GetPoeEnable).a = 1
                                        Else
                                            gauDat(IOVAL.GetPoeEnable).a = 0
                                        End If

                                        ' 1 confirms the options to the procedure, and the page
                                        ' then waits for the next phase.
                                        io_SetValue(IOTODLL.AD_USER, 1)
                                        intSts = STS.WAITPHASE
                                    Else
                                        ' Without a side chosen, OK only shows which sides are
                                        ' required.
                                        str = lng_Gets(IDS.LP) & " " & lng_Gets(IDS.o) & " " & lng_Gets(IDS.HP) & " " & lng_Gets(IDS.o) & " " & lng_Gets(IDS.LP) & "+" & lng_Gets(IDS.HP) & vbLf & lng_Gets(IDS.necessari)
                                        app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                    End If

                            End Select
                        End If

                    End If

                Case STS.BEEP
                    ' Sounds the beep once and starts a 15000 ms timer whose ticks repeat it;
                    ' blnInterno carries the loop on to EWID_WAITUSER in the same call.
                    io_ProcHalfEndBeep()
                    tmrHalfBeepEnd = New Timer
                    tmrHalfBeepEnd.Enabled = False
                    tmrHalfBeepEnd.Interval = 15000
                    tmrHalfBeepEnd.Enabled = True
                    blnBeepEnd = True
                    blnInterno = True

                    intSts = STS.EWID_WAITUSER
                Case STS.EWID_WAITUSER
                    If keyBtn > -1 And keyBtn < CTL.last Then

                        ' Only keys whose control is visible count, so the OK/ESC flags of the
                        ' error or warning decide which answers are possible. OK sends 1 and ESC
                        ' sends 2. Any visible key closes an open message box, stops the beep
                        ' timer once one has been started, and returns to WAITPHASE.
                        If gCtl.Ctl(keyBtn).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                            End If
                            Select Case keyBtn
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)

                            End Select
                            If blnBeepEnd Then

                                tmrHalfBeepEnd.Enabled = False
                                tmrHalfBeepEnd.Dispose()
                            End If

                            intSts = STS.WAITPHASE
                        End If

                    End If
                Case STS.WAITUSER_MANUAL
                    ' Key code CTL.last + 88 (118) is taken as a MENU press. MENU sends 6 and OK
                    ' sends 1, and the state stays here until the next phase message changes it.
                    If keyBtn = CTL.last + 88 Then keyBtn = CTL.BTMENU
                    If keyBtn > -1 And keyBtn < CTL.last Then
                        Select Case keyBtn
                            Case CTL.BTMENU
                                io_SetValue(IOTODLL.AD_USER, 6)
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                    End If
                Case STS.LAYOUTFINALE

                    ' Reached from PROCEDURECOMPLETE. OK is offered only with a vehicle from
                    ' either database, and ESC always. After an abort the cause is shown and
                    ' WAITFINALE waits for a key; otherwise the page ends at once through done,
                    ' with the page returned by app_GotoPag(gPagp).
                    intSts = STS.WAITFINALE ' wait autocalibrate e attesa libero
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    End If
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortProcId = 3 Then
                            str = lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)

                        Else

                            ' The question about deleting the vehicle data is added only with a
                            ' database vehicle and outside gblnAsanetProcedure. The reason line
                            ' reads user when gblnAbortUser is set, and program otherwise.
                            If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                                str = lng_Gets(IDS.Carica_annullata) & vbLf & "(" & _
                                        IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & _
                                        ")" & vbLf & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                            Else
                                str = lng_Gets(IDS.Carica_annullata) & vbLf & "(" & _
                                        IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & _
                                        ")"
                            End If
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)

                        End If

                    Else
                        blnInterno = True
                        intSts = STS.done
                        intGoPag = app_GotoPag(gPagp)
                    End If


                Case STS.WAITFINALE
                    ' Any key ends the page. Under the same conditions as the delete question, and
                    ' unless the abort was code 3, OK answers yes by clearing both database
                    ' selection flags, while ESC keeps them.
                    If keyBtn > -1 Then
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure And gblnAbortProcId <> 3 Then

                            Select Case keyBtn
                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False

                            End Select
                        End If
                        blnInterno = True
                        intSts = STS.done
                        intGoPag = app_GotoPag(gPagp)
                    End If

                Case STS.done
                    If blnInterno Then
                        io_DebugString("Aiuto: blnInterno settato!!", False)
                    End If

                    blnInterno = False

                    ' Tears the page down: debug labels, message box and progress bar are hidden
                    ' and the I/O side returns to IDLE. intSts becomes -1, which matches no case,
                    ' so later calls do nothing in the loop until INIT. app_StartPag then opens
                    ' the page chosen earlier.
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                    End If
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE)
                    intSts = CType(-1, STS)
                    intIoMsgPrev = -2
                    app_StartPag(CInt(gPag), -1, intGoPag)
            End Select
            If Not blnInterno Then Exit Do

            keyBtn = -1

        Loop While blnInterno

I_Exit:
        Exit Sub

    End Sub

    Private Sub tmrHalfBeepEnd_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrHalfBeepEnd.Tick
        ' Each tick repeats the beep, every 15 s, until EWID_WAITUSER disables the timer.
        io_ProcHalfEndBeep()
    End Sub
End Module
