' Drives the tank refill page as a state machine. It builds the page controls, starts the
' TANKREFILL procedure on the IO side, then reacts to that procedure's messages phase by phase
' until the user leaves for the next page. wTankRefill_Automa is the single entry point: each call
' first decodes its mode (init, forced state, button press or IO message), updates the page for
' phase starts, progress, value changes, completion, errors and warnings, and then runs the
' current state. CtlSetup is called once from the LAYOUT state to create every control hidden;
' each phase start then shows only the controls it needs. Module fields keep the state, the limit
' for the request, the title fonts and the refilled amount across calls, and
' gsngRefrigeranteRefillato is public so the amount is readable outside the module.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Module wTankRefill
    ' The data slot of the amount (limit in, request out, refilled amount back), the warnings and the
    ' abort results this page reads under these names.
    Private Enum ADC
        INPUT_RECUPERO_CONDENSA = DATVAL.VALORE1
    End Enum
    Private Enum WARNINGS
        ''' <summary>
        ''' Both warning codes put the page in EWID_WAITUSER with their own message text.
        ''' </summary>
        ATTENZIONE_BASSA_PRESSIONE = EWID.TANKNOPRESSURE
        ATTENZIONE_ALTA_PRESSIONE = EWID.HP
    End Enum
    ''' <summary>
    ''' Abort results reported with PROCEDURECOMPLETE; abortProc3 gets its own high-pressure text in
    ''' LAYOUTFINALE, while abortProc2 gets the generic cancelled text.
    ''' </summary>
    Private Enum PROCESSFINISH
        abortProc2 = PCID.ABORT
        abortProc3 = PCID.ABORT_HP
    End Enum

    ''' <summary>
    ''' Indexes into gCtl.Ctl; last is only a count marker, so loops run from 0 to last - 1 and
    ''' button codes at or above last are ignored.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLRFRECDES
        TXTRFREC
        LBLRF
        LBLRFDES
        LBLRFUDM
        LBLMAXRECDES
        LBLMAXREC
        LBLMAXRECUDM
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Normal order is init, LAYOUT, STARTPROCEDURE, RUNPROCEDURE, WAITPHASE. Phase and IO messages
    ''' then move the page to INPUT_WAITUSER or EWID_WAITUSER, and each returns to WAITPHASE after a
    ''' valid press. PROCEDURECOMPLETE leads through LAYOUTFINALE and WAITFINALE to done.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        INPUT_WAITUSER
        EWID_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' FontLabel1 keeps the title's own font while FontLabel2, a bold font created in the input
    ''' phase, is shown; the font is put back before FontLabel2 is disposed.
    ''' </summary>
    Private FontLabel1, FontLabel2 As Font

    ''' <summary>
    ''' Persists between calls; it is set to -1 in done, which matches no Case, so the page does
    ''' nothing until INIT or SETAUTOMA sets it again.
    ''' </summary>
    Private intSts As STS

    ' The names this page gives the AUTOMA modes.
    Private Enum MODE
        DOEVENT = AUTOMA.none
        INIT = AUTOMA.INIT
        SETAUTOMA = AUTOMA.GOTOSTS
        INTBTN = AUTOMA.KEYPC
        MSGFROMIO = AUTOMA.IOMESSAGE
    End Enum

    ''' <summary>
    ''' Shared scratch text for messages, page signs and the value read from the entry box.
    ''' </summary>
    Private str As String

    ''' <summary>
    ''' Module-level counter used by the loops in wTankRefill_Automa; CtlSetup declares its own.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' Upper limit for the request, read from the data slot when the input phase starts. It must be
    ''' kept here because OK later writes the request into the same slot.
    ''' </summary>
    Private sngLimRef As Single
    Dim sng As Single

    ' trasferisce in pressure test lo stato del valore misurato immesso in ingresso
    Public gsngRefrigeranteRefillato As Single = 0
    '
    '-------------------------------------------------------- === ---------------------------------------
    '          SETUP SELECTION - CTL LAYOUT
    '-------------------------------------------------------- === ---------------------------------------
    Private Function CtlSetup() As Integer
        Dim i As Integer

        app_InitCtls(CTL.last - 1)
        '------------------------------------------------------------------- === ----------------------
        '          TITLE
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Riempimento_bombola)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, , , BTNHORMAP.last, CODCOLOR.BLACK)
        '------------------------------------------------------------------- === ----------------------
        '          Quantità max recuperabile
        i = CTL.LBLMAXRECDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Quantita_max_recuperabile)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 60, 78, 200, 20, BTNHORMAP.last, CODCOLOR.BLACK)
        '
        i = CTL.LBLMAXREC
        gCtl.Ctl(i).Text = "..."
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 140, 100, 70, , BTNHORMAP.last, CODCOLOR.BLACK)
        '
        i = CTL.LBLMAXRECUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 220, 107, , , BTNHORMAP.last, CODCOLOR.BLACK)
        '------------------------------------------------------------------- === ----------------------
        '          Quantità da recuperare
        i = CTL.LBLRFRECDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Quantita_da_recuperare)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 60, 138, 200, 20, BTNHORMAP.last, CODCOLOR.BLACK)
        '
        i = CTL.TXTRFREC
        ' The preset text has five digits in EU metric and three otherwise, giving the box an
        ' initial width of content per unit system.
        gCtl.Ctl(i).Text = IIf(gidMetrica = GMETRICA.EU, "00000", "000")
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 140, 160, 65, , BTNHORMAP.last, CODCOLOR.BLACK, 5)
        ' Marks the box as numeric; OK still checks the text with app_IsNumericString before
        ' converting it.
        DirectCast(gCtl.Ctl(i).ctl, clsTxtMobile).IsNumeric = True
        '------------------------------------------------------------------- === ----------------------
        '          Quantità già recuperata
        i = CTL.LBLRFDES
        ' The text stays empty here and is set to the recovered label only in the run phase.
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 10, 140, 130, , BTNHORMAP.last, CODCOLOR.BLACK)
        '
        i = CTL.LBLRF
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 150, 140, 70, , BTNHORMAP.last, CODCOLOR.BLACK)
        '
        i = CTL.LBLRFUDM
        ' Starts with the PESO unit beside the entry box; the run phase switches it to PESOK and
        ' moves it up to line up with LBLRF.
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESO)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 240, 167, , , BTNHORMAP.last, CODCOLOR.BLACK)
        '------------------------------------------------------------------- === ----------------------
        '          ESC
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)
        '------------------------------------------------------------------- === ----------------------
        '          OK
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)
        '------------------------------------------------------------------- === ----------------------
        '          ctl - Operazioni
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i
        fMain.ResumeLayout(False)

    End Function
    '
    '
    '-------------------------------------------------------- === ---------------------------------------
    '          AUTOMA
    '-------------------------------------------------------- === ---------------------------------------
    Public Sub wTankRefill_Automa(Optional ByVal intMode As Integer = MODE.DOEVENT, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Dim nextPag As PAG
        Dim boo As Boolean

        Dim phase As FSID
        Dim btn As Integer
        Dim msg As IOMSG
        Dim par, opt, id As Integer
        ' Static, so it survives between calls; -2 matches no state, so the first pass always
        ' records the state, and done resets it to -2 for the next visit.
        Static lastSts As Integer = -2

        nextPag = PAG.init
        '
        '
        btn = -1
        msg = -1
        par = -1
        opt = -1
        '
        '------------------------------------------------------------------------------------------------ === -
        '   0 - INIT
        If intMode = MODE.INIT Then
            intSts = STS.init
        End If
        '
        '------------------------------------------------------------------------------------------------ === -
        '   1 - Set Status
        If intMode = MODE.SETAUTOMA Then
            intSts = intParam
        End If
        '
        '------------------------------------------------------------------------------------------------ === -
        '   2 - ritorno PULSANTE premuto
        If intMode = MODE.INTBTN Then
            btn = intParam
        End If
        '
        '------------------------------------------------------------------------------------------------ === -
        '   3 - ritorno MESSAGGIO da IO
        If intMode = MODE.MSGFROMIO Then
            msg = intParam
            par = intOption
        End If
        '
        ' 8888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888 O
        '
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)
        '
        If msg > -1 AndAlso msg <> IOMSG.ORARIO1SEC Then
        End If
        '
        ' 888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888888
        If msg = IOMSG.FASE_START Then
            phase = par
            ' Each new phase hides the progress bar; a later INTERVALTIME message opens it again
            ' with that phase's total.
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0)
            io_DebugString("       *app PHA: " & phase.ToString, False)

            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."
            '
            Select Case phase
                ' Every phase case first hides all controls and then shows only its own, so no
                ' control from an earlier phase stays on screen.
                Case FSID.TREFILL_INPUT
                    ' INPUT - Set Ctl
                    app_PageSign("TR0")
                    ' Example: if the slot holds 3.0 here, the page shows 3.0 as the maximum and
                    ' later rejects any request that scales above 3.0.
                    sngLimRef = gauDat(ADC.INPUT_RECUPERO_CONDENSA).s
                    '
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    '    
                    ' Predispongo font1 per ...1 
                    ' Predispongo font2 per ...2 e tengo conto del font per .. 0
                    If FontLabel2 IsNot Nothing AndAlso gCtl.Ctl(CTL.LBLTITLE).ctl.Font Is FontLabel2 Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Font = FontLabel1
                        FontLabel2.Dispose()
                    End If
                    FontLabel2 = New Font("Arial", 11, FontStyle.Bold)
                    FontLabel1 = gCtl.Ctl(CTL.LBLTITLE).ctl.Font
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Font = FontLabel2
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Inserire_quantita_di_gas_da_recuperare)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    '
                    gCtl.Ctl(CTL.TXTRFREC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMAXRECDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMAXREC).ctl.Text = app_ValVideo(DIMENSION.PESOK, sngLimRef)
                    gCtl.Ctl(CTL.LBLMAXREC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMAXRECUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLRFRECDES).ctl.Visible = True

                    ' Focus goes to the entry box so the amount can be typed at once.
                    gCtl.Ctl(CTL.TXTRFREC).ctl.Focus()

                    intSts = STS.INPUT_WAITUSER
                    '
                Case FSID.TREFILL_TEST_PRESSURE
                    ' The title goes back to its saved font and the bold font is released when the
                    ' pressure check starts.
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Font = FontLabel1
                    FontLabel2.Dispose()
                    '
                    app_PageSign("TR1")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Controllo_pressioni)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.TREFILL_RUN

                    'PRELIEVO - Set Ctl. 
                    app_PageSign("TR2")
                    '
                    ' controlli numerici
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' Preset testi (se specifici da gestire e disegnare)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Riempimento_bombola_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    ' disegna Quantita già recuperata
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Text = lng_Gets(IDS.recuperato)
                    ' During the run the unit is PESOK and the label moves to top 147, beside
                    ' LBLRF, instead of the top 167 used beside the entry box.
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Top = 147
                    '
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                    '
                Case FSID.TREFILL_CLEARING
                    'PRELIEVO - Set Ctl. 
                    app_PageSign("TR3")
                    '
                    ' controlli numerici
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' Preset testi (se specifici da gestire e disegnare)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Svuotamento_tubi_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case Else
                    ' Gestione e settaggio controlli utente in varie MAP
                    str = "?" & CStr(CInt(phase)).PadRight(3, "?"c)
                    app_PageSign(str)
                    ' tutto finito setta default CLEARED
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = phase.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If
        '
        ' VISUALIZZA ... e TEMPO COMPLESSIVO FASE IN CORSO
        If msg = IOMSG.INTERVALTIME Then
            ' The total time is kept so each later one-second tick can show elapsed over total,
            ' such as 12/60, and the bar is reopened with this total.
            gstrTTime = CStr(par)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, CInt(par))
        End If
        '
        If msg = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = CInt(par) & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, CInt(par))
        End If
        '
        ' 44444444444444444444444444444444444444444444444444444444444444444444 I
        ' DAT VALUE CHANGED
        If msg = IOMSG.DATVALUECHANGED Then
            ' The slot now carries the refilled amount; it is copied to the public field and shown
            ' zero-padded to six characters, so 1.25 would appear as 001.25.
            gsngRefrigeranteRefillato = gauDat(ADC.INPUT_RECUPERO_CONDENSA).s
            str = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRefillato)
            gCtl.Ctl(CTL.LBLRF).ctl.Text = str.PadLeft(6, "0"c)

            ' GESTIONE CHANGE VALORE

            ' di fatto la gestione avviene ovunque senza previsioni
            ' infatti all'arrivo di questo mssg io lo cablo al Ctl
        End If
        '
        ' 44444444444444444444444444444444444444444444444444444444444444444444 I
        ' PROC COMPLETE
        If msg = IOMSG.PROCEDURECOMPLETE Then
            ' Only the two abort codes are checked; any other result is treated as completed. An
            ' abort by the user leaves gblnAbortProc unset, so only aborts raised by the procedure
            ' are flagged.
            If par = PROCESSFINISH.abortProc2 Or par = PROCESSFINISH.abortProc3 Then
                ' se non è esc dal'utere segnalo ad AIR CONTROL
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                    gblnAbortProcId = par
                End If

            End If

            ' Any completion message moves the page to the final layout, whatever state it was in.
            intSts = STS.LAYOUTFINALE
        End If
        '
        ' 44444444444444444444444444444444444444444444444444444444444444444444 I
        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Then

            ' The high 16 bits carry display flags and the low 16 bits the code. For example,
            ' &H30005 gives flags &H30000, so both ESC and OK are shown, and code 5.
            id = par And &HFFFF0000
            par = par And &HFFFF
            '
            ' gestione RIsolleciti funzione bit10 e bit 11
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = id And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = id And &H10000


        End If
        '
        Select Case msg
            Case IOMSG._ERROR
                Select Case par
                    ' Only this error code is handled; other error codes keep the current state
                    ' and any buttons shown by their flags.
                    Case ERRORS.CAMERA_VACUM
                        ' Pompa di recupero in blocco per vacuum

                        str = lng_Gets(IDS.Bombola_vuota) & vbLf & lng_Gets(IDS.Premere_ESC)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)

                        ' Waiting here means only a button made visible by the flags can move the
                        ' page back to WAITPHASE.
                        intSts = STS.EWID_WAITUSER
                End Select

            Case IOMSG._WARNING

                Select Case par

                    Case WARNINGS.ATTENZIONE_ALTA_PRESSIONE
                        str = lng_Gets(IDS.Chiudere_il_rubinetto_bombola) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        '
                        intSts = STS.EWID_WAITUSER

                    Case WARNINGS.ATTENZIONE_BASSA_PRESSIONE
                        ' Sorgente serbatoio vuoto
                        ' Riprovare
                        str = lng_Gets(IDS.Sorgente_serbatoio_vuoto) & vbLf & lng_Gets(IDS.Riprovare)
                        ' The low-pressure warning passes an extra True argument that the
                        ' high-pressure warning does not use.
                        app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                        '
                        intSts = STS.EWID_WAITUSER

                End Select
        End Select
        '
        ' VERIFICA STATO E ASSEGNA AZIONI
entrypoint:
        ' The loop stops unless a state sets boo again, so each call runs one state step by
        ' default.
        boo = False '1 giro
        '
        ' processo normale
        Application.DoEvents()
        '
        If intSts <> lastSts Then
            lastSts = intSts
        End If
        '
        Select Case intSts
                '
                ' i n i t
            Case STS.init
                app_TogliControlli(fMain)
                '
                boo = True
                ' init and LAYOUT set boo, so one INIT call runs through init, LAYOUT and
                ' STARTPROCEDURE in a row.
                intSts = STS.LAYOUT
                '
                ' p a s s a g g i o   a   L A Y O U T
            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False
                '
                ' start valori di LAYOUT
                boo = True
                intSts = STS.STARTPROCEDURE
                '
                ' p a s s a g g i o   a   S T A R T   P R O C E D U R E
            Case STS.STARTPROCEDURE
                ' The state is set before the procedure is started, so a PROCEDURESTART handled in
                ' a later call finds the page already in RUNPROCEDURE.
                intSts = STS.RUNPROCEDURE
                io_GoProcedure(IOPROC.TANKREFILL)
                '
                ' p a s s a g g i o   a   R U N   P R O C E D U R E
                ' giro x START  procedura
            Case STS.RUNPROCEDURE
                ' Any other message is ignored here, so the page waits in RUNPROCEDURE until the
                ' start is confirmed.
                If msg = IOMSG.PROCEDURESTART Then
                    '
                    'Modifica AC7889.011
                    ' bTrasferisce volume recuperato in pressure test (lo pone uguale alla cifra in ingresso
                    gsngRefrigeranteRefillato = 0
                    '
                    intSts = STS.WAITPHASE
                End If
                '
                ' giro X FASE
                ' esce in PHASE START 
            Case STS.WAITPHASE
            Case STS.INPUT_WAITUSER
                '
                ' PALPA PRESSIONE PULSANTE
                If btn > -1 And btn < CTL.last Then
                    '
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                    ' Any message box is closed and both buttons are hidden before the key is
                    ' handled.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    '
                    ' tasti ok-delete premuti
                    Select Case btn
                        Case CTL.BTNOK
                            ' controllo se in Range Max
                            ' devo trasformare con precisione desiderata
                            str = gCtl.Ctl(CTL.TXTRFREC).ctl.Text
                            If app_IsNumericString(str) Then
                                ' Implicit conversion of the text to Single, allowed by Option
                                ' Strict Off.
                                sng = str
                                ' Se guoco in EN trasformo in EU
                                If gidMetrica = GMETRICA.EN Then
                                    ' EN input is converted to EU first so the comparison always
                                    ' uses EU units.
                                    sng = app_ValConvert(sng, DIMENSION.PESO, GMETRICA.EN, GMETRICA.EU)
                                End If
                                ' The entered figure is scaled by 1/1000 to the scale of
                                ' sngLimRef. For example, 2500 becomes 2.5, which is accepted
                                ' against a limit of 3.0, while 3500 becomes 3.5 and is refused.
                                sng = sng / 1000

                                ' A value equal to the limit is accepted; only a larger one is
                                ' refused, and the page stays in INPUT_WAITUSER for another entry.
                                If sng > sngLimRef Then
                                    ' se eccede il max lo segnalo e basta
                                    str = lng_Gets(IDS.Carica_troppo_alta) & vbLf &
                                    lng_Gets(IDS.max) & ": " & app_ValVideo(DIMENSION.PESOK, sngLimRef)

                                    app_MsgBox(True, MSGBOXTYP.INFO, str, 2000)
                                    '
                                    gCtl.Ctl(CTL.TXTRFREC).ctl.Focus()
                                Else
                                    ' operazioni OK
                                    gauDat(ADC.INPUT_RECUPERO_CONDENSA).s = sng
                                    ' The request is written to the slot before the OK code (1) is
                                    ' sent to the IO side, so the slot already holds the new value
                                    ' when the code arrives.
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    intSts = STS.WAITPHASE
                                End If
                            Else
                                ' prevdere eventuali altre azioni per numero errato
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati), 2000)
                                gCtl.Ctl(CTL.TXTRFREC).ctl.Focus()
                            End If

                        Case CTL.BTNESC
                            ' ESC sends code 2 but leaves the state unchanged; later IO messages
                            ' decide what follows.
                            io_SetValue(IOTODLL.AD_USER, 2)

                    End Select
                End If
                '
                ' Gestione Errori spegnimento bottoni compresi ESC 
            Case STS.EWID_WAITUSER
                If btn > -1 And btn < CTL.last Then
                    ' A press is passed to the IO side only if that button was made visible by the
                    ' message flags. The state returns to WAITPHASE only after such a press.
                    If gCtl.Ctl(btn).ctl.Visible Then
                        ' The box is closed and both buttons hidden before the code is sent.
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case btn
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select
                        intSts = STS.WAITPHASE
                    End If
                End If
                '
                ' s t a m p a   d i   s o l i t o   L A Y O U T
            Case STS.LAYOUTFINALE
                ' The state moves on first, so the message and buttons below are prepared only
                ' once.
                intSts = STS.WAITFINALE

                ' ESC is the exit button on abort; on success it is swapped for OK below.
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                If gblnAbortUser Or gblnAbortProc Then
                    ' A high-pressure abort gets its own text; every other abort names the user or
                    ' the program as the cause.
                    If gblnAbortProcId = PROCESSFINISH.abortProc3 Then
                        str = lng_Gets(IDS.Carica_annullata) & vbLf & _
                              lng_Gets(IDS.Errore_Alta_Pressione)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    Else
                        str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    End If
                Else
                    ' ti auguro BUON PRESSURE TEST
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    str = lng_Gets(IDS.Riempimento_bombola_completato) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                End If

                '
            Case STS.WAITFINALE
                If btn > -1 And btn < CTL.last Then
                    ' Only a visible button ends the page, so on abort only ESC and on success
                    ' only OK is accepted.
                    If gCtl.Ctl(btn).ctl.Visible Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                        '
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        '
                        boo = True
                        intSts = STS.done
                        ' The next page is taken from gPagp, and boo makes done run in this same
                        ' call.
                        nextPag = app_GotoPag(gPagp)

                    End If

                End If
                '
                ' F I N I S H
            Case STS.done
                ' done ends the loop, so the switch is not run again after the next page is
                ' started.
                boo = False
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0)
                ' The title font is restored and the bold font disposed only if it is still
                ' applied, so repeated cleanup does no harm.
                If FontLabel2 IsNot Nothing AndAlso gCtl.Ctl(CTL.LBLTITLE).ctl.Font Is FontLabel2 Then
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Font = FontLabel1
                    FontLabel2.Dispose()
                End If

                ' The IO side is set back to IDLE before the next page is started.
                io_GoProcedure(IOPROC.IDLE)
                ' -1 matches no state, so calls arriving after the page is left run no state step
                ' until INIT or SETAUTOMA.
                intSts = -1
                lastSts = -2
                app_StartPag(gPag, -1, nextPag)

        End Select
        '
        ' FINE GESTIONE PER X MESSAGGI
        ' VERIFICA STATO
        If boo Then
            ' The button is cleared before looping, so one press is not handled again by the next
            ' state.
            btn = -1
            GoTo entrypoint
        End If
        '
    End Sub


End Module
