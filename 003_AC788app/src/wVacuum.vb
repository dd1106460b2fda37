''' <summary>
''' Drives the screens of a vacuum procedure that an external I/O library runs. wVacuum_Automa is
''' called in four cases: at start (AUTOMA.INIT), to force a state (GOTOSTS), for each button press
''' (KEYPC) and for each library message (IOMESSAGE). FASE_START messages pick the layout and jump
''' straight to the matching state, while progress and error messages update the screen; the state
''' machine in the While loop then reacts to keys and messages and answers the library through
''' io_SetValue. The current state is kept in module fields between calls, and a pause prompt saves
''' the interrupted state in intOldSts so it can be resumed. CtlSetup builds every control once,
''' hidden, in the LAYOUT state, results leave through gsngTempoVuoto, gblnExecLeakTest and
''' gblnEsitoLeakTest, and the run ends through LAYOUTFINALE, WAITFINALE and done, which hand over
''' to another page.
''' </summary>
Module wVacuum
    ' The data slot the library fills (time default, times, pressure, leak result).
    Private Enum TDAT
        ''' <summary>
        ''' Indexes the single slot gauDat(TDAT.DAT1), whose .s value means something different in
        ''' each state: the default shown with the minutes unit at VUOTO_TIME_REQUESTE, milliseconds
        ''' in CHANGEOIL, seconds during vacuum and leak test, a pressure on pressure errors, and a
        ''' pass/fail value in LAYOUTFINALE.
        ''' </summary>
        DAT1 = DATVAL.VALORE1
    End Enum

    ''' <summary>
    ''' Members are both indexes into gCtl.Ctl and the key codes that arrive as intKeyPC, so
    ''' CTL.BTNOK and CTL.BTNESC name the button pressed; last is a count sentinel, and any new
    ''' control must be added before it.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLTIME
        LBLTIMEDES
        LBLTIMEUDM
        TXTVAL
        LBLVALUDM
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' States of wVacuum_Automa; init must stay 0 because EWID_WAITUSER reads intOldSts &gt; 0 as
    ''' "a state was saved" and resets it to STS.init to mean none.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        'interni Checklist
        CHECKOIL_PHASE
        CHANGEOIL
        CLEARUNIT
        DRAINOLDOIL
        CHECKLEAK
        CHECKLEAK_MSGBOX_WAITUSER
        CHECKPRESSIONI_PHASE
        VACUUMTIMEINPUT_VALUE_WAITUSER
        VUOTO_PHASE
        VUOTO_PAUSE
        VUOTO_ABORT
        LEAKTEST_PHASE
        'fine procedure startcoins
        EWID_WAITUSER
        LAYOUTFINALE
        WAITFINALE 'attesa termine procedura asanet
        done
    End Enum
    ''' <summary>
    ''' intSts persists between calls and is the state the While loop dispatches on. intOldSts holds
    ''' the state interrupted by a pause warning (BUTTONPRESSAGAIN54) so that EWID_WAITUSER can
    ''' return to it.
    ''' </summary>
    Private intSts, intOldSts As STS
    ''' <summary>
    ''' Last vacuum time accepted at the input prompt, in the unit shown there (IDS.min); it is set
    ''' only when the entry parses and is greater than zero, at the same moment it is sent as
    ''' AD_FLOATVALUE1.
    ''' </summary>
    Public gsngTempoVuoto As Single = 0
    ''' <summary>
    ''' Scratch values reused by many states; sng holds whatever gauDat or io_GetData last returned,
    ''' so it means nothing from one call to the next.
    ''' </summary>
    Private sng, sng1 As Single
    Private str As String
    ''' <summary>
    ''' intTimeVuotoDefault is loaded from the data slot when the time request phase starts, and it
    ''' pre-fills the input box.
    ''' </summary>
    Private int, intTimeVuotoDefault As Integer
    ''' <summary>
    ''' Set only after a positive numeric time has been entered; it is reset at each OK press,
    ''' before validation.
    ''' </summary>
    Private blnOkInput As Boolean = False
    ''' <summary>
    ''' Set at normal completion to whether the data slot is greater than zero; an abort leaves it
    ''' unchanged.
    ''' </summary>
    Public gblnEsitoLeakTest As Boolean = False
    ''' <summary>
    ''' Cleared when a run starts; set when the library asks for a leak test (ASKFORLEAK_TEST8,
    ''' before the user answers) or starts one (VUOTO_LEAK_START).
    ''' </summary>
    Public gblnExecLeakTest As Boolean = False

    ''' <summary>
    ''' Builds every control of the page once, in the LAYOUT state, and adds them to fMain hidden;
    ''' the phase handlers in wVacuum_Automa later set their texts and visibility. The caller
    ''' ignores the returned value.
    ''' </summary>
    Private Function CtlSetup() As Integer
        ' Receives the highest index (CTL.last - 1), which matches the 0 To CTL.last - 1 loop
        ' below.
        app_InitCtls(CTL.last - 1)
        Dim ret As Integer
        Dim i As Integer = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Procedura_vuoto)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, , , , CODCOLOR.BLACK)
        i = CTL.TXTVAL
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 170, 150, 90, , , , 3)
        ' The cast needs the TXT layout type to have created a clsTxtMobile; any other control
        ' type makes CType throw InvalidCastException. Numeric-only input matches the parsing done
        ' on OK in VACUUMTIMEINPUT_VALUE_WAITUSER.
        CType(gCtl.Ctl(i).ctl, clsTxtMobile).IsNumeric = True
        i = CTL.LBLVALUDM
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 157)

        'inizializzo DESCR e Val e UDM TEMPO SCARICO OLIO
        i = CTL.LBLTIMEDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110)
        i = CTL.LBLTIME
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140)
        i = CTL.LBLTIMEUDM
        gCtl.Ctl(i).Text = "hh:mm"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 147)

        'inizializzo msgbox uso msg.visible controllo acquisizione ok o nad
        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, , 40, , CODCOLOR.BLUE)
        'boz scritta esc x usare fiori in verticale a sx
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        'boz scritta ok x usare fiori in verticale asx
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' Layout is suspended while the controls are added and resumed with False, so no layout
        ' pass is forced until the form next lays itself out.
        fMain.SuspendLayout()
        ' disegno i txt
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i
        ' The optional picture box is added straight to fMain and is never entered in gCtl, so the
        ' show/hide logic of the phases does not touch it.
        If gblnPelveBexProcedurePDF Then
            Dim PictureBoxObj1 As New PictureBox
            PictureBoxObj1.Width = 24
            PictureBoxObj1.Height = 24
            PictureBoxObj1.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            PictureBoxObj1.Left = 30
            PictureBoxObj1.Top = 10
            PictureBoxObj1.SizeMode = PictureBoxSizeMode.StretchImage
            PictureBoxObj1.Visible = True
            fMain.Controls.Add(PictureBoxObj1)
        End If
        fMain.ResumeLayout(False)
        Return ret
    End Function

    ''' <summary>
    ''' Single entry point. intMode says why the routine is called, intParam carries the key code,
    ''' target state or message id, and intOption carries the message payload: phase id, duration or
    ''' elapsed seconds, error id with button flags, or a selector that must be 0 for
    ''' DATVALUECHANGED to update the time label. Each call runs at least one pass of the state
    ''' machine.
    ''' </summary>
    Public Sub wVacuum_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, _
                            Optional ByVal intParam As Integer = -1, _
                            Optional ByVal intOption As Integer = INVALIDO)

        Dim i As Integer
        Dim blnInterno As Boolean
        ' PAGSIGN gets a real value only from app_GotoPag in LAYOUTFINALE or WAITFINALE. done uses
        ' it in the same call, because both of those states reach done by an internal pass; if
        ' done is reached through GOTOSTS, PAGSIGN still holds PAG.init.
        Dim PAGSIGN As PAG = PAG.init
        Dim FASEID As FSID
        ' Last state written to the debug log; -2 matches no state, so the first pass of a run is
        ' always logged, and done resets it for the next run.
        Static intLastMsg As Integer = -2
        Dim intKeyPC As Integer = -1
        Dim intIOMsg As IOMSG = -1
        Dim intFaseId As Integer = -1
        Dim intDetail As Integer = -1
        Dim strVal As String = ""
        ' Kept across calls. It is True while the prompt from LEAK_TEST_ENABLED9 is waiting, so
        ' ESC there is not counted as a user abort; it is cleared at VUOTO_START and after any
        ' handled key in EWID_WAITUSER.
        Static blnEWID As Boolean = False


        'GPRS TEST
        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then intKeyPC = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            ' Library messages are dropped before the page is built and while the final abort
            ' prompt waits, so a late message cannot overwrite that screen or its state.
            If intSts = STS.init Or intSts = STS.WAITFINALE Then Return
            intIOMsg = intParam
            intFaseId = intOption
        End If

        If intIOMsg > -1 Then
            ' The once-per-second clock message is not logged, which keeps the log readable during
            ' long phases.
            If IOMSG.ORARIO1SEC <> intIOMsg Then io_DebugString("     !app wVacuum MSG: " & intIOMsg.ToString, 0)
        End If

        ' A phase start from the library sets intSts directly, whatever the current state, and
        ' rebuilds the visible part of the screen before the state machine runs.
        If intIOMsg = IOMSG.FASE_START Then
            FASEID = intFaseId
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP)
            End If
            io_DebugString("       *app wVacuum PHA: " & DirectCast(FASEID, FSID).ToString, 0)
            io_GetString(0, gstrMsgFromDll) 'lettura stringa dal nc se presente
            fMain.lblDbgString.Text = gstrMsgFromDll
            ' The debug labels are reset so that values from the previous phase do not stay on
            ' screen.
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."
            Select Case DirectCast(FASEID, FSID)
                Case FSID.VUOTO_CHECKOIL
                    'msg1 msg2: Controllo olio
                    app_PageSign("V01")
                    intSts = STS.CHECKOIL_PHASE
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Controllo_olio)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case FSID.VUOTO_CHANGE_OIL_INIT
                    'cambio olio
                    app_PageSign("V02")
                    intSts = STS.CHANGEOIL
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Cambio_olio)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    ' riempio campo val new olio
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.Rimanente)
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = lng_Gets(IDS.sec) & "."
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True
                Case FSID.VUOTO_OILCLEARUNIT
                    'step 2.5: eliminazione aria
                    app_PageSign("V03")
                    intSts = STS.CLEARUNIT
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia_unita)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    'preparo msg
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Attendere) & vbLf & lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Height = 80
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                Case FSID.VUOTO_DRAINOLDOIL
                    'scarico olio: avviso
                    app_PageSign("V04")
                    intSts = STS.DRAINOLDOIL
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Scarico_olio_usato)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False
                Case FSID.VUOTO_DRAINOLDOIL_ORSTOP
                    'scarico olio: avviso step1
                    app_PageSign("V05")
                    ' This phase goes straight to EWID_WAITUSER with both buttons shown; the OK or
                    ' ESC press is answered there with AD_USER 1 or 2.
                    intSts = STS.EWID_WAITUSER
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Scaricare_con_OK_e_ESC)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case FSID.VUOTO_CHECK_PRESSURE
                    'avvio test pressioni
                    app_PageSign("V05")
                    intSts = STS.CHECKPRESSIONI_PHASE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Controllo_pressioni) & "..."
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case FSID.VUOTO_TIME_REQUESTE
                    app_PageSign("V06")
                    ' The Single is narrowed to Integer with rounding to even, so a slot value of
                    ' 30.5 becomes 30 and 31.5 becomes 32.
                    intTimeVuotoDefault = gauDat(TDAT.DAT1).s
                    intSts = STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    'setto esc ok visible
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    ' setto titolo
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Inserire_il_tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    ' setto la text con default value
                    gCtl.Ctl(CTL.TXTVAL).ctl.Text = CStr(intTimeVuotoDefault).PadRight(3, " "c)
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    ' Focus moves to the box so that typing edits the value straight away.
                    gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                Case FSID.VUOTO_START 'avvio vuoto tempo vuoto imp ks
                    app_PageSign("V07")
                    intSts = STS.VUOTO_PHASE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    blnEWID = False
                Case FSID.VUOTO_PAUSE ' vuoto pausa ?
                    app_PageSign("V08")
                    intSts = STS.VUOTO_PAUSE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pausa_Vuoto)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                ' ESC stays visible so the leak test can be stopped, because LAYOUTFINALE is not
                ' involved here and LEAKTEST_PHASE honours only keys whose control is visible.
                Case FSID.VUOTO_LEAK_START  'avvio test tenuta tempo test t88 tempo vuoto min
                    app_PageSign("V09")
                    intSts = STS.LEAKTEST_PHASE
                    gblnExecLeakTest = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                Case FSID.VUOTO_ABORT 'uscita per time over o abort
                    app_PageSign("V10")
                    intSts = STS.VUOTO_ABORT
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto_cancellata) & "!"
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False
                Case Else
                    ' Unknown phases get a page sign of "?" plus the id padded with "?" to three
                    ' characters: id 7 gives "?7??" and id 123 gives "?123". The title shows the
                    ' enum name so the phase can still be identified.
                    str = "?" & CStr(CInt(FASEID)).PadRight(3, "?"c) 'pagina speciale ?xxx
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = FASEID.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        If intIOMsg = IOMSG.INTERVALTIME Then
            ' For INTERVALTIME, intOption is the total length of the phase; it is kept in
            ' gstrTTime and used as the progress bar range.
            gstrTTime = intFaseId
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intFaseId)
        End If
        If intIOMsg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                ' Shows elapsed over total, for example "40/300", and moves the bar to the elapsed
                ' value; nothing happens if the bar was never set up.
                fMain.lblDbg2.Text = CStr(intFaseId) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intFaseId)
            End If
        End If
        If intIOMsg = IOMSG.PROCEDURECOMPLETE Then
            ' Completion codes 2 and 3 are kept in gblnAbortProcId and raise gblnAbortProc unless
            ' the user already aborted, so LAYOUTFINALE reports the cancel as caused by the
            ' program. Any other code leaves the abort flags as they are.
            If intFaseId = 2 Or intFaseId = 3 Then
                gblnAbortProcId = intFaseId
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If

        If intIOMsg = IOMSG._ERROR Or intIOMsg = IOMSG._WARNING Then
            ' Errors and warnings pack the id in the low 16 bits and the button flags in the high
            ' 16 bits. For example, &H3000B gives id &HB with both &H20000 (ESC) and &H10000 (OK)
            ' set, so both buttons show; a nonzero And result converts to True.
            intDetail = intFaseId And &HFFFF0000
            intFaseId = intFaseId And &HFFFF
            ' This visibility is set before the state machine runs, so a state can still override
            ' it: VUOTOTIMEOVER11 forces OK visible, and LEAK_TEST_FAILED11 forces both buttons.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = intDetail And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = intDetail And &H10000
        End If

        ' Each iteration is one pass of the state machine. A state that sets blnInterno asks for
        ' another pass at once with its new state; otherwise the call returns and waits for the
        ' next key or message.
        While True
            blnInterno = False
            ' Lets pending window messages, such as painting, run between passes.
            Application.DoEvents()
            If intSts <> intLastMsg Then
                intLastMsg = intSts
                io_DebugString("   #app Vacuum STS: " & intSts.ToString, 0)
            End If

            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls before CtlSetup adds the controls of
                    ' this page.
                    app_TogliControlli(fMain)
                    'setto title e bodypag
                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE
                Case STS.STARTPROCEDURE
                    ' Cleared at every start so that a leak test flag from an earlier run is not
                    ' reported.
                    gblnExecLeakTest = False
                    intSts = STS.RUNPROCEDURE
                    ' No internal pass follows: the call returns, and RUNPROCEDURE waits for
                    ' PROCEDURESTART in a later call.
                    io_GoProcedure(IOPROC.VACUUM)
                Case STS.RUNPROCEDURE
                    ' Only PROCEDURESTART moves on, but a FASE_START message can still jump to a
                    ' phase state before this point, because it sets intSts above.
                    If intIOMsg = IOMSG.PROCEDURESTART Then intSts = STS.WAITPHASE
                Case STS.WAITPHASE
                    'parte generica waitphase
                    Select Case intIOMsg
                        Case IOMSG._WARNING
                            Select Case intFaseId
                                ' Pause pattern, repeated in most states: the interrupted state is
                                ' saved in intOldSts, so the key that closes the prompt in
                                ' EWID_WAITUSER returns to it instead of WAITPHASE and also clears
                                ' gblnAbortUser.
                                Case EWID.BUTTONPRESSAGAIN54
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intOldSts = intSts
                                    intSts = STS.EWID_WAITUSER
                                ' The next pass runs EWID_WAITUSER at once; that state ignores the
                                ' warning that is still set and only waits for a key.
                                Case EWID.LEAK_TEST_ENABLED9
                                    blnInterno = True
                                    intSts = STS.EWID_WAITUSER
                                    ' The text tells the user that OK means 5 minutes and ESC 10
                                    ' minutes; the choice is sent only as AD_USER 1 or 2, from
                                    ' EWID_WAITUSER.
                                    str = lng_Gets(IDS.Tempo_test_tenuta) & vbLf & _
                                        lng_Gets(IDS.Ok) & " 5 " & lng_Gets(IDS.minuti) & vbLf & _
                                        lng_Gets(IDS.Esc) & " 10 " & lng_Gets(IDS.minuti)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    blnEWID = True
                            End Select
                    End Select
                Case STS.CHECKOIL_PHASE
                    Select Case intIOMsg
                        Case IOMSG._WARNING
                            Select Case intFaseId
                                Case EWID.OILUNDERLEVEL5
                                    ' A value of 150 from io_GetData gives 150 / 60 = 2.5, which
                                    ' CInt rounds to even, so 2 is shown with the hours label; 210
                                    ' gives 3.5 and shows 4.
                                    io_GetData(TYPEDATA.AD_INT, 2, sng, i)
                                    i = CInt(sng / 60)
                                    str = lng_Gets(IDS.Olio_fuori_limite) & vbLf & i & " " & lng_Gets(IDS.ore) _
                                    & vbLf & lng_Gets(IDS.Premere_OK_per_continuare) _
                                    & vbLf & lng_Gets(IDS.Premere_ESC_per_terminare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    blnInterno = True
                                    intSts = STS.EWID_WAITUSER
                                Case EWID.BUTTONPRESSAGAIN54
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intOldSts = intSts
                                    intSts = STS.EWID_WAITUSER
                            End Select
                    End Select
                Case STS.CHANGEOIL
                    ' Any key code confirms with AD_USER 1, even though both buttons are hidden in
                    ' this phase.
                    If intKeyPC > INVALIDO Then
                        io_SetValue(IOTODLL.AD_USER, 1) 'ok changeoil
                    End If
                    If intIOMsg > INVALIDO Then
                        Select Case intIOMsg
                            Case IOMSG.DATVALUECHANGED
                                sng = gauDat(TDAT.DAT1).s
                                ' The slot is divided by 1000 to get the remaining seconds: 12500
                                ' gives 12.5, which shows as 12 because CInt rounds to even.
                                sng = sng / 1000  ' tempo in sec
                                i = CInt(sng)
                                strVal = CStr(i)
                                Try
                                    ' Only payload 0 updates the label; a failure while writing it
                                    ' is logged and the run continues.
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](a)")
                                End Try
                        End Select
                    End If
                Case STS.DRAINOLDOIL
                    Select Case intIOMsg
                        Case IOMSG._WARNING
                            Select Case intFaseId
                                Case EWID.OILUNDERLEVEL6
                                    ' The 140 gr amount is fixed in the text and is not read from
                                    ' the library.
                                    str = lng_Gets(IDS.Scarico_vecchio_olio) & vbLf & _
                                    lng_Gets(IDS.Aggiungere) & " " & 140 & " gr " & _
                                    lng_Gets(IDS.di_olio)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    blnInterno = True
                                    intSts = STS.EWID_WAITUSER
                                Case EWID.BUTTONPRESSAGAIN54
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intOldSts = intSts
                                    intSts = STS.EWID_WAITUSER
                            End Select
                    End Select
                Case STS.CHECKPRESSIONI_PHASE
                    Select Case intIOMsg
                        Case IOMSG._ERROR
                            Select Case intFaseId
                                ' In this phase high pressure arrives as an error. The slot holds
                                ' the pressure, app_ValVideo converts it for display with two
                                ' decimals, and the unit follows gidMetrica; no internal pass is
                                ' taken, so the wait starts with the next key.
                                Case EWID.HIGHPRESSURE7
                                    sng = gauDat(TDAT.DAT1).s
                                    If gidMetrica = GMETRICA.EN _
                                    Then str = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS) _
                                    Else str = app_GetsUdm(DIMENSION.PRESSIONE)
                                    str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                                       String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng)) & " " & str & _
                                       vbLf & lng_Gets(IDS.Controllare_collegamenti) & "."
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER
                            End Select
                        Case IOMSG._WARNING
                            Select Case intFaseId
                                Case EWID.BUTTONPRESSAGAIN54
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intOldSts = intSts
                                    intSts = STS.EWID_WAITUSER
                            End Select
                    End Select
                Case STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    If intKeyPC > INVALIDO Then
                        ' With a message box open, a key only closes it and puts focus back in the
                        ' input. Return leaves the routine without another pass, so the same key
                        ' is not also taken as OK or ESC.
                        If gblnMsgBoxView Then
                            app_MsgBox(False)
                            gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                            Return
                        End If
                        Select Case intKeyPC
                            Case CTL.BTNESC
                                ' ESC skips the time entry: AD_USER 2 is sent, and the state falls
                                ' back to WAITPHASE to wait for the next phase start.
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 2) 'uscita forzata ok su change retract
                            Case CTL.BTNOK
                                ' Trailing padding is removed and a comma is turned into a dot, so
                                ' both decimal separators pass app_IsNumericString: "2,5 " becomes
                                ' "2.5". Empty, non-numeric, zero or negative input shows the
                                ' alarm and stays in this state.
                                str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)
                                str = str.Replace(","c, "."c)
                                blnOkInput = False
                                If str <> "" Then
                                    If app_IsNumericString(str) Then
                                        sng = CSng(str)
                                        If sng > 0 Then
                                            blnOkInput = True
                                            ' The value is sent to the library first and then
                                            ' stored in gsngTempoVuoto; both happen only for valid
                                            ' input.
                                            io_SetValue(IOTODLL.AD_FLOATVALUE1, sng)
                                            gsngTempoVuoto = sng
                                        End If
                                    End If
                                End If
                                If Not blnOkInput Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto))
                                    Return
                                End If

                                If blnOkInput Then
                                    ' Acceptance is confirmed with AD_USER 1, and the next phase
                                    ' messages are expected in CHECKLEAK.
                                    io_SetValue(IOTODLL.AD_USER, 1) 'sanetpause sonda remove
                                    intSts = STS.CHECKLEAK
                                    'setto esc funz
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                End If
                        End Select
                    End If
                Case STS.CHECKLEAK
                    'parte generica waitphase
                    Select Case intIOMsg
                        Case IOMSG._WARNING
                            Select Case intFaseId
                                ' The leak test flag is set as soon as the question appears,
                                ' before the user answers; the answer goes out as AD_USER 1 or 2
                                ' from EWID_WAITUSER.
                                Case EWID.ASKFORLEAK_TEST8
                                    gblnExecLeakTest = True
                                    blnInterno = True
                                    intSts = STS.EWID_WAITUSER
                                    str = lng_Gets(IDS.Test_tenuta) & "?"
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                Case EWID.BUTTONPRESSAGAIN54
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intOldSts = intSts
                                    intSts = STS.EWID_WAITUSER
                            End Select
                    End Select
                Case STS.VUOTO_PHASE
                    If intIOMsg > INVALIDO Then
                        Select Case intIOMsg
                            Case IOMSG._WARNING
                                Select Case intFaseId
                                    ' Here high pressure is a warning, unlike CHECKPRESSIONI_PHASE
                                    ' where it arrives as an error; the message and the choice of
                                    ' unit are the same.
                                    Case EWID.HIGHPRESSURE7
                                        sng = gauDat(TDAT.DAT1).s
                                        If gidMetrica = GMETRICA.EN _
                                        Then str = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS) _
                                        Else str = app_GetsUdm(DIMENSION.PRESSIONE)
                                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                                           String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng)) & " " & str & _
                                           vbLf & lng_Gets(IDS.Controllare_collegamenti) & "."
                                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                        intSts = STS.EWID_WAITUSER
                                    Case EWID.BUTTONPRESSAGAIN54
                                        str = lng_Gets(IDS.Pausa_Vuoto)
                                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                                        intOldSts = intSts
                                        intSts = STS.EWID_WAITUSER
                                End Select
                            Case IOMSG._ERROR
                                ' The time-over error reuses the pressure-too-high text without a
                                ' value, and OK is forced visible so the user can acknowledge it.
                                If intFaseId = EWID.VUOTOTIMEOVER11 Then
                                    str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                                          lng_Gets(IDS.Controllare_collegamenti) & "."
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                ElseIf intFaseId = EWID.VACUUMPRESSNOTREACHED10 Then
                                    ' The slot holds the current pressure, shown with two decimals
                                    ' in the unit chosen by gidMetrica.
                                    sng = gauDat(TDAT.DAT1).s
                                    If gidMetrica = GMETRICA.EN _
                                    Then str = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS) _
                                    Else str = app_GetsUdm(DIMENSION.PRESSIONE)

                                    str = lng_Gets(IDS.Vacuum_pressure_not_reached) & vbLf _
                                    & lng_Gets(IDS.Pressione_attuale) & ": " _
                                    & String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng)) & " " & str & vbLf & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER
                                End If
                            Case IOMSG.DATVALUECHANGED
                                sng = gauDat(TDAT.DAT1).s
                                sng = sng 'tempo in sec
                                ' The slot is in seconds and is shown as m:ss: 125 gives Floor(125
                                ' / 60) = 2 and 125 Mod 60 = 5, which the d2 format writes as
                                ' "2:05".
                                i = CInt(Math.Floor(sng / 60))
                                strVal = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(sng Mod 60))
                                Try
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("--- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)")
                                End Try
                        End Select
                    End If
                ' OK sends AD_USER 1 and ESC sends AD_USER 2. Any key code, even one without a
                ' case, returns the state to WAITPHASE to wait for the next phase start.
                Case STS.VUOTO_PAUSE
                    'loop bottoni ok va avanti esc asanet end
                    If intKeyPC > INVALIDO Then
                        'ok e esc
                        Select Case intKeyPC
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2) 'uscita forzata ok su change retract
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1) 'uscita forzata ok su change retract
                        End Select
                        'faccio partire fuori
                        intSts = STS.WAITPHASE
                    End If
                Case STS.LEAKTEST_PHASE
                    ' Keys are checked against CTL.last before gCtl is indexed, and only keys for
                    ' visible controls count. ESC sends AD_USER 2, and any accepted key returns
                    ' the state to WAITPHASE.
                    If intKeyPC > INVALIDO And _
                        intKeyPC < CTL.last Then
                        If gCtl.Ctl(intKeyPC).ctl.Visible Then
                            Select Case intKeyPC
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2) 'uscita forzata ok su change retract
                            End Select
                            'faccio partire fuori
                            intSts = STS.WAITPHASE
                        End If
                    End If
                    If intIOMsg > INVALIDO Then
                        Select Case intIOMsg
                            Case IOMSG._ERROR
                                ' A failed leak test asks whether to continue and shows both
                                ' buttons; EWID_WAITUSER sends the answer.
                                If intFaseId = EWID.LEAK_TEST_FAILED11 Then
                                    str = lng_Gets(IDS.Test_tenuta_fallito) & vbLf _
                                    & lng_Gets(IDS.Occorre_riparazione) & vbLf _
                                    & lng_Gets(IDS.Continuare_comunque) & "?"
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str, , True)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    intSts = STS.EWID_WAITUSER
                                End If
                            Case IOMSG._WARNING
                                Select Case intFaseId
                                    Case EWID.BUTTONPRESSAGAIN54
                                        str = lng_Gets(IDS.Pausa_Vuoto)
                                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                                        intOldSts = intSts
                                        intSts = STS.EWID_WAITUSER
                                End Select
                            Case IOMSG.DATVALUECHANGED
                                ' Same m:ss display as in VUOTO_PHASE, here counting the leak test
                                ' time.
                                sng = gauDat(TDAT.DAT1).s
                                sng = sng 'tempo in sec
                                i = CInt(Math.Floor(sng / 60))
                                strVal = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(sng Mod 60))
                                Try
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("----- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)")
                                End Try
                        End Select
                    End If
                ' The key must belong to a visible control, so buttons hidden by the phase or by
                ' the error flags cannot answer. No internal pass is taken, so the wait lasts
                ' across calls.
                Case STS.EWID_WAITUSER
                    'attendo input utente per fine EWID
                    ' faccio partire interno con  ok
                    If intKeyPC > INVALIDO And _
                        intKeyPC < CTL.last Then
                        'parte comune a tutti gli id anche traccia (bottoni visible)
                        If gCtl.Ctl(intKeyPC).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False)
                            Select Case intKeyPC
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1) 'sanetpause sonda remove
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2) 'uscita forzata ok su change retract
                                    ' ESC counts as a user abort unless blnEWID is set. The run
                                    ' itself ends through PROCEDURECOMPLETE, which leads to
                                    ' LAYOUTFINALE, where gblnAbortUser is read.
                                    If Not blnEWID Then gblnAbortUser = True
                                    intSts = STS.LAYOUTFINALE
                            End Select
                            blnEWID = False
                            ' After any visible key, the machine waits for the next phase in
                            ' WAITPHASE, unless a pause had saved a state.
                            intSts = STS.WAITPHASE
                            'temination
                            If intOldSts > 0 Then
                                intSts = intOldSts
                                intOldSts = STS.init
                                gblnAbortUser = False
                            End If
                        End If
                    End If
                Case STS.LAYOUTFINALE
                    ' Either abort flag leads to the cancel prompt. With vehicle data selected
                    ' (gblnDbAutoSelected or gblnDbPersonalSelected), OK is shown as well, and
                    ' outside gblnAsanetProcedure the prompt also asks whether to delete that
                    ' data.
                    If gblnAbortUser Or gblnAbortProc Then
                        intSts = STS.WAITFINALE
                        If gblnDbAutoSelected Or gblnDbPersonalSelected _
                        Then gCtl.Ctl(CTL.BTNOK).ctl.Visible = True _
                        Else gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) _
                        And Not gblnAsanetProcedure Then
                            ' IIf names the cause as the user when gblnAbortUser is set, and as
                            ' the program otherwise.
                            str = lng_Gets(IDS.Vuoto_annullato) & vbLf & "(" & _
                            IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & _
                            vbLf & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & _
                            lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & _
                            lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Vuoto_annullato) & vbLf & "(" & _
                            IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        End If
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        'termination message
                    Else
                        intSts = STS.done
                        sng = gauDat(TDAT.DAT1).s
                        ' A slot value of 1 gives True, and 0 or less gives False. This line is
                        ' reached only on a normal end, so an aborted run keeps the previous
                        ' result.
                        gblnEsitoLeakTest = IIf(sng > 0, True, False) ' esito ultimo leak test flag ok nok
                        ' The internal pass makes done run in this same call, where PAGSIGN still
                        ' holds the page returned by app_GotoPag.
                        blnInterno = True
                        PAGSIGN = app_GotoPag(gPagp)
                    End If
                Case STS.WAITFINALE
                    'attendo input utente per fine Procedura cascata
                    ' faccio partire interno con  ok
                    If intKeyPC > INVALIDO Then
                        ' OK clears both vehicle data selections only when the prompt asked about
                        ' them; every other case keeps them. Any key ends the run.
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) _
                        And Not gblnAsanetProcedure Then
                            Select Case intKeyPC
                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        blnInterno = True
                        intSts = STS.done
                        PAGSIGN = app_GotoPag(gPagp)
                    End If
                Case STS.done
                    If blnInterno Then
                        io_DebugString("wVacuum_Automa: blnInterno settato!!")
                    End If
                    ' Leaving blnInterno False makes this the last pass of the call.
                    blnInterno = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    ' Any open message box and progress bar are closed before the library is
                    ' switched to IDLE.
                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    'termination messages
                    io_GoProcedure(IOPROC.IDLE)

                    'fine tutto
                    intSts = INVALIDO
                    ' The state is parked at INVALIDO and the log tracker is reset, so the first
                    ' state of the next run is logged again.
                    intLastMsg = -2
                    ' Starts the page in gPag with the page sign returned in LAYOUTFINALE or
                    ' WAITFINALE.
                    app_StartPag(gPag, INVALIDO, PAGSIGN)
            End Select

            ' The call ends unless the state just handled asked for an internal pass.
            If Not blnInterno Then Exit While
            ' The key is cleared so an internal pass never handles it twice. intIOMsg is kept, so
            ' the next pass still sees the same message.
            intKeyPC = INVALIDO
        End While

    End Sub


End Module
