' Runs a page that repeats the compressor high-pressure cycle test a number of times the user
' chooses, and keeps a count of completed cycles in data value 34 and in an INI file.
' wCompressorHpCycleTest_Automa is a state machine that is entered once per event. The caller's
' mode says whether the call is a restart, a forced state, a pressed control id or an io message.
' Message handling runs first and may change intSts, then a loop runs states until one leaves
' blnInterno False. Between cycles a 15-second timer sets the shared appFlag, and
' WAITSTARTPROCEDURE and WAITPHASE poll that flag to start the next cycle. The test ends through
' WAITFINALE or LAYOUTFINALE into done, which sets the io procedure to IDLE and starts the next
' page.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Threading

Module wCompressorHpCycleTest
    ' The user's answers sent to the library: yes/no (AD_USER_OK/ESC), and after an abort the order to
    ' switch the compressor off (the code after the AD_USER_* ones).
    Private Enum AD_UserOPT
        YES = AD_USER_OK
        NO = AD_USER_ESC
        ''' <summary>
        ''' DISABLECOMP is sent only from WAITFINALE, while YES and NO are sent only from
        ''' PAUSE_MSGBOX_WAITUSER.
        ''' </summary>
        DISABLECOMP = AD_USER_KEY_3 + 1
    End Enum


    '#######################################################################################
    '#  MODULE constants#
    '#######################################################################################
    Private appFlag As Boolean = False
    ''' <summary>
    ''' A one-shot 15000 ms timer, created anew in WAITUSERRESET and WAITRESTARTPROCEDURE. Its Tick
    ''' disables it, aborts the io procedure and sets appFlag, which the states read and clear.
    ''' Because it is a Windows Forms timer, Tick runs on the UI thread, so it can fire only while
    ''' messages are pumped, for example by the Application.DoEvents call in the state loop.
    ''' </summary>
    Dim WithEvents tmrReset As System.Windows.Forms.Timer

    '#######################################################################################
    '#  MODULE TYPES
    '#######################################################################################

    '#######################################################################################
    '#  MODULE ENUMs
    '#######################################################################################
    Private Enum CTL
        ''' <summary>
        ''' Indexes into gCtl.Ctl. The same values come back as intDatId when a control is pressed
        ''' (mode 3). Loops run from 0 to last - 1, so last must stay the final member.
        ''' </summary>
        LBLRF
        LBLRFDES
        LBLRFUDM
        LBLTIME
        LBLTIMEDES
        LBLTIMEUDM
        LBLBOTTLEPRESS
        LBLBOTTLEPRESSDES
        LBLBOTTLEPRESSUDM
        LBLMSG0
        LBLMSG1
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Normal order: init, LAYOUT, INITSTARTPROCEDURE, WAITINPUTCYCLE, INITSTARTPROCEDURE_2,
    ''' WAITUSERRESET, WAITSTARTPROCEDURE, STARTPROCEDURE, RUNPROCEDURE, then WAITPHASE once
    ''' FASE_START arrives. After PROCEDURECOMPLETE the order is WAITRESTARTPROCEDURE, WAITPHASE,
    ''' then STARTPROCEDURE again. init must stay 0, because intOldSts &gt; 0 is the test for a
    ''' saved state.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT

        INITSTARTPROCEDURE
        INITSTARTPROCEDURE_2

        WAITSTARTPROCEDURE
        STARTPROCEDURE
        RUNPROCEDURE

        WAITPHASE
        WAITUSERRESET
        WAITINPUTCYCLE

        WAITRESTARTPROCEDURE

        CLEARING_PHASE
        RECOVERY_PHASE
        VUOTO_PHASE
        PULIZIA_FINALE_PHASE
        RUN_AIRPURGE
        PAUSE_MSGBOX_WAITUSER

        LAYOUTFINALE
        WAITFINALE
        done
    End Enum


    '#######################################################################################
    '#  MODULE VARIABLEs
    '#######################################################################################
    Private intSts As STS
    ''' <summary>
    ''' Set only by warning 54, before a pause. PAUSE_MSGBOX_WAITUSER restores it after the user
    ''' answers and then resets it to init.
    ''' </summary>
    Private intOldSts As STS

    Private sngRecuperabile As Single
    Private sngDaRecuperare As Single


    ''' <summary>
    ''' This value and the three pressures below hold the latest samples stored in WAITPHASE from
    ''' gauDat entries 0 to 3.
    ''' </summary>
    Public gsngRefrigeranteSpinto As Single = 0


    Public gsngPressioneSeparatore As Single = 0

    Public gsngPressioneTestBottle As Single = 0

    Public gsngPressioneBombola As Single = 0

    Dim iomReplaceFilter As modIo.IOMSG
    Dim sngRefFiltered As Single
    Private sng As Single
    Private sng1 As Single
    ''' <summary>
    ''' Scratch text for message boxes and the page sign. Each state that uses it assigns it first.
    ''' </summary>
    Private str As String

    '#######################################################################################
    '#  MODULE ROUTINEs
    '#######################################################################################


    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------
    Private Function CtlSetup() As Integer

        ' Creates every page control, lays it out and adds it hidden to fMain. The FASE_START,
        ' LAYOUT and later states then only toggle visibility and text. It must run before any
        ' gCtl.Ctl(CTL...) access, which is why LAYOUT calls it before the input prompt.
        Dim ctlIndex As Integer


        ' The four debug labels of fMain show the cycle count, remaining cycles and separator and
        ' tank pressures while the test runs; done hides them.
        fMain.lblDbg.Size = New Size(150, 12)
        fMain.lblCount.Size = New Size(150, 12)
        fMain.lblDbg1.Size = New Size(150, 12)
        fMain.lblDbg1.Location = New Point(170, 74)
        fMain.lblDbg2.Size = New Size(150, 12)
        fMain.lblDbg2.Location = New Point(170, 88)

        ' The argument is the highest index, CTL.last - 1, not the number of controls.
        app_InitCtls(CTL.last - 1)

        ctlIndex = CTL.LBLMSG0
        gCtl.Ctl(ctlIndex).Text = "CHP Test"
        ' The title takes BTNHORMAP.last, whereas the two buttons below pass BTNHORMAP.ESC and
        ' BTNHORMAP.OK to pick their slot in the horizontal button row.
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.TITLE, 10, 42, , , BTNHORMAP.last)
        '
        ctlIndex = CTL.LBLMSG1
        gCtl.Ctl(ctlIndex).Text = "..."
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.MSG, 10, 100, , 48)

        'Tempo
        ctlIndex = CTL.LBLTIME
        gCtl.Ctl(ctlIndex).Text = ""
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.VAL, 20, 125)
        '
        ctlIndex = CTL.LBLTIMEUDM
        gCtl.Ctl(ctlIndex).Text = "mm:ss"
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.UDM, 120, 132, 50)
        '
        ctlIndex = CTL.LBLTIMEDES
        gCtl.Ctl(ctlIndex).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.DES, 180, 125, 110)

        'Refrigerant
        ctlIndex = CTL.LBLRF
        gCtl.Ctl(ctlIndex).Text = ""
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.VAL, 20, 155)
        '
        ctlIndex = CTL.LBLRFUDM
        gCtl.Ctl(ctlIndex).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.UDM, 120, 162, 50)
        '
        ctlIndex = CTL.LBLRFDES
        gCtl.Ctl(ctlIndex).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.DES, 180, 155, 110)

        'Pressione Cilindro Carica
        ctlIndex = CTL.LBLBOTTLEPRESS
        gCtl.Ctl(ctlIndex).Text = ""
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.VAL, 20, 185)
        '
        ctlIndex = CTL.LBLBOTTLEPRESSUDM
        gCtl.Ctl(ctlIndex).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.UDM, 120, 192, 50)
        '
        ctlIndex = CTL.LBLBOTTLEPRESSDES
        gCtl.Ctl(ctlIndex).Text = lng_Gets(IDS.Test_Bottle)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.DES, 180, 185, 110)

        '-----------------------------------
        ctlIndex = CTL.BTNESC
        gCtl.Ctl(ctlIndex).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ctlIndex = CTL.BTNOK
        gCtl.Ctl(ctlIndex).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ctlIndex, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)


        'Disattivo tutti i controlli
        fMain.SuspendLayout()
        ' Every control is hidden before being added. SuspendLayout and ResumeLayout(False) batch
        ' the adds without forcing a layout pass at the end.
        For ctlIndex = 0 To CTL.last - 1
            gCtl.Ctl(ctlIndex).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(ctlIndex).ctl)
        Next ctlIndex
        fMain.ResumeLayout(False)


    End Function


    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------
    Private blnModeRecupero As Boolean

    '################################################################
    ' ----------------------------------------------------------------------------
    ' Esempio per ogni cosa
    ' ----------------------------------------------------------------------------
    Public Sub wCompressorHpCycleTest_Automa(ByVal Optional intMode As Integer = 0, ByVal Optional intParam As Integer = -1, ByVal Optional intOption As Integer = -1)

        ' -2 matches no state and is not the -1 that done parks intSts at, so the first pass after
        ' a start always logs the state.
        Static LastSTS As Integer = -2

        Dim blnInterno As Boolean

        Dim procnew As PAG = PAG.init

        Dim intDatId As Integer = -1                     ' new data received (id)
        Dim intIoMsg As IOMSG = -1                       ' new msg received (IOMSG)
        Dim intIoMsgP1 As Integer = -1                   ' new msg received, int val
        Dim intIoMsgP1Err As Integer = -1                   ' new msg received, int val Err

        Dim ctlIndex As Integer

        Dim strDmd As String

        ' Static, so the remaining cycle count survives between event calls. It is set in
        ' WAITINPUTCYCLE and decremented in STARTPROCEDURE.
        Static numCycle As Integer = 0

        ' Holds the completed-cycle counter (data value 34) as a Single. It is written to the INI
        ' with two decimals, so 8 becomes "8.00".
        Dim intRecovery As Single = 0

        'Set State Machine
        If intMode = 1 Then intSts = STS.init
        ' Mode 1 restarts at init, mode 2 forces the state given in intParam, mode 3 delivers a
        ' pressed control id, and mode 4 delivers an io message whose numeric parameter comes in
        ' intOption. With mode 0 the current state simply runs again.
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intDatId = intParam      'Dato Ricevuto (intParam)
        If intMode = 4 Then intIoMsg = intParam      'Messaggio Ricevuto (intParam), opzione (intOption)
        If intMode = 4 Then intIoMsgP1 = intOption   'Messaggio Ricevuto, Parametro Numerico

        '------------------------------------------------------------------------
        '   --------- Gestioni transversali degli eventi
        '   -- Gestione ricezione messaggi (solo informativa)
        '   -- Gestione ricezione dati (solo informativa)
        '------------------------------------------------------------------------
        If intIoMsg = IOMSG.FASE_START Then
            ' FASE_START carries the phase id in its parameter. The library's text for the phase
            ' is fetched into gstrMsgFromDll and shown on the debug string label.
            Dim fsidCode As FSID = intIoMsgP1
            'NOTITLE: dobbiamo chiamare True per unset title.
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            Select Case fsidCode
                Case FSID.CHPTEST_START
                    ' The test phase has started. The value labels are shown, both buttons are
                    ' hidden and the state moves to WAITPHASE. This happens before the loop, so
                    ' WAITPHASE runs in this same call.
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLBOTTLEPRESS).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLBOTTLEPRESSUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLBOTTLEPRESSDES).ctl.Visible = True
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = "Cycle In Progress..."

                    intSts = STS.WAITPHASE

                Case Else

                    ' An unexpected phase id is signed on the page as "?" plus the id padded to
                    ' three characters with "?". Id 7 gives "?7??". The title shows the enum name.
                    str = "?" & CStr(CInt(fsidCode)).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = fsidCode.ToString
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
            End Select
        End If

        '----------------------------------------------------------------------------
        If intIoMsg = IOMSG.INTERVALTIME Then
        End If

        '----------------------------------------------------------------------------
        'Timer di Fase, espresso in secondi
        If intIoMsg = IOMSG.ORARIO1SEC Then
            ' The parameter is in seconds. Only the minutes and seconds parts are shown, so 125
            ' gives "02:05" and any hours are not shown.
            Dim ts As System.TimeSpan = System.TimeSpan.FromSeconds(intIoMsgP1)
            gCtl.Ctl(CTL.LBLTIME).ctl.Text = (String.Format("{0:00}:{1:00}", ts.Minutes, ts.Seconds))
        End If

        '----------------------------------------------------------------------------
        ' GESTIONE MESSAGGI DI ERRORE/PRESSIONE (fine fase error)
        ' per ogni code di errore/pressione IOMSG provenga dalla pagina del
        ' flusso che sta andando in errore ed agisca in modo uniforme.
        ' .Co = uI16Msg	Codice di errore uscita fase oppure Pressione raggiunta
        ' .uI16Par =	Parametro di errore uscita fase oppure Pressione raggiunta
        ' Parametro numerico opzionale
        ' 0 = non presente (default).
        ' regola generale: uI16Msg = visualizza codice di errore centrale come fatto sin'ora,
        ' uI16Par = se =0 visualizza solo codice centrale/msg/pressione, altrimenti anche il parametro numerico
        ' uI32Par =	Opzioni extra
        ' bit16-31	Bit di abilitazione uso Display indotto per tasti
        ' bit0 = us settinggato display tasto Ok
        ' bit1 = us settinggato display tasto Esc
        ' Si analizzino i flussi, si captino errori/pressione di pertinenza di questa
        ' pagina, si mettano in pausa (se opportuno) oppure si blocchino
        ' direttamente da qui e si NON INVII mai il codice "IOMSG.PROCEDURECOMPLETE"
        '-------------------------------------------------------------------------------
        If intIoMsg = IOMSG._ERROR Or intIoMsg = IOMSG._WARNING Then
            'Opzioni Extra pulsanti
            intIoMsgP1Err = intIoMsgP1 And &HFFFF0000
            ' The upper 16 bits carry the button flags and the lower 16 bits the code. &H3003B
            ' gives flags &H30000 with code 59, so both buttons are shown and the high-pressure
            ' case runs.
            intIoMsgP1 = intIoMsgP1 And &HFFFF&
            ' &H20000 shows ESC and &H10000 shows OK. With Option Strict Off, a nonzero And result
            ' converts to True.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = intIoMsgP1Err And &H20000                ' se =1 lo diplay   
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = intIoMsgP1Err And &H10000                 ' dei tasti e` on.
        End If

        Select Case intIoMsg
            Case IOMSG._ERROR
                Select Case intIoMsgP1
                    '***************************************************
                    '***** codici di errore desunti da AC150
                    '***************************************************
                    Case 46
                        'errore bombola piena
                        str = lng_Gets(IDS.Errore_Bombola_Piena)
                        'HI:"Attenzione bombola piena;Differenza pressione inferiore a;Test Bottle ful"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        ' intOldSts is not saved here, so after the answer the pause goes to
                        ' WAITPHASE unless an earlier saved state is still pending.
                        intSts = STS.PAUSE_MSGBOX_WAITUSER

                    Case 59
                        'errore alta pressione
                        str = lng_Gets(IDS.Errore_Alta_Pressione)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        ' For codes 59 and 60 the io flow is stopped and only the final OK/ESC
                        ' handling in WAITFINALE is left.
                        io_IoUtility(IOUTILITY.ABORTIOPROC)        ' ferma il flusso io
                        intSts = STS.WAITFINALE

                    Case 60
                        'allagamento in eliminatore olio => abort
                        str = lng_Gets(IDS.Errore_carica_lenta)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        io_IoUtility(IOUTILITY.ABORTIOPROC)        ' ferma il flusso io
                        intSts = STS.WAITFINALE
                    ' Codes 47 to 58 are listed but need no action, so the state is left
                    ' unchanged.
                    Case 47, 48, 49, 50, 51, 52, 53, 54, 55, 56, 57, 58
                End Select

            Case IOMSG._WARNING
                Select Case intIoMsgP1
                    'Non ci sono warnings sull'OS
                    Case 54
                        'pressione di fondo non raggiunta
                        str = lng_Gets(IDS.Chp_Test_Pause)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        ' The current state is saved so that PAUSE_MSGBOX_WAITUSER can return to
                        ' it once the user answers.
                        intOldSts = intSts
                        intSts = STS.PAUSE_MSGBOX_WAITUSER
                End Select

        End Select


        '----------------------------------------------------------------------------
        ' GESTIONE MESSAGGI DI USCITA PROCEDURA  (fine programma)
        If intIoMsg = IOMSG.PROCEDURECOMPLETE Then
            ' Parameter 2 ends the test as an abort. gblnAbortProc is set only if the user did not
            ' already abort, so LAYOUTFINALE reports the right cause.
            If intIoMsgP1 = 2 Then
                gblnAbortProcId = intIoMsgP1
                If Not gblnAbortUser Then gblnAbortProc = True
                intSts = STS.LAYOUTFINALE
            Else
                ' Any other completion is a finished cycle, which leads to the wait before the
                ' next one.
                intSts = STS.WAITRESTARTPROCEDURE
            End If
        End If

        ' Each pass runs one state. A state that sets blnInterno makes the loop run again at once
        ' with the new state. Otherwise the call returns and waits for the next event. DoEvents
        ' keeps the UI and tmrReset alive during repeated passes.
        Do

            ' default reset block flags
            blnInterno = False

            'DoEvents: fondamentale per continuare le gestioni
            Application.DoEvents()

            ' debug STS
            If LastSTS <> intSts Then
                LastSTS = intSts
                ' Each state change is logged once, through the io debug channel.
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            '------------------------------------------------------------------------
            ' ------------------- State Machine dello script -------------------
            Select Case intSts
                Case STS.init
                    ' Existing page controls are removed before LAYOUT builds this page's
                    ' controls.
                    app_TogliControlli(fMain, False)

                    blnInterno = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    ' gblnOnChangePag is cleared once the layout is in place.
                    CtlSetup()
                    gblnOnChangePag = False

                    blnInterno = True
                    intSts = STS.INITSTARTPROCEDURE
                    fMain.lblDbg.Visible = True
                    fMain.lblCount.Visible = True
                    fMain.lblDbg1.Visible = True
                    fMain.lblDbg2.Visible = True
                    fMain.lblDbg.Text = "..."
                    fMain.lblCount.Text = "..."
                    fMain.lblDbg1.Text = "..."
                    fMain.lblDbg2.Text = "..."

                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True

                Case STS.INITSTARTPROCEDURE

                    ' Any leftover message box is closed before the cycle-count input is opened.
                    ' Only ESC is shown at first.
                    app_MsgBox(False, MSGBOXTYP.INFO)

                    str = "Number of cycles: "
                    app_InputBox(True, INPUTBOXTYP.NUMERIC, str)

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    intSts = STS.WAITINPUTCYCLE
                Case STS.INITSTARTPROCEDURE_2

                    ' After a valid count, the user chooses whether the stored completed-cycle
                    ' counter starts again from zero.
                    app_MsgBox(False, MSGBOXTYP.INFO)

                    str = "Reset Counter of Cycles Completed?" & vbLf _
                    & "Press OK to RESET" & vbLf & "or" & vbLf & "Press ESC to PRESERVE"

                    app_MsgBox(True, MSGBOXTYP.ALARM, str)

                    intSts = STS.WAITUSERRESET
                Case STS.WAITINPUTCYCLE
                    ' Only a pressed control (mode 3) is acted on here. Other events leave the
                    ' input open.
                    If intDatId > -1 Then
                        Select Case intDatId

                            Case CTL.BTNESC
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)

                                blnInterno = True
                                intSts = STS.done
                                ' ESC closes the input and leaves the page through done, towards
                                ' the page in gPagp.
                                procnew = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                If txtMobInput.Text <> "" Then
                                    ' The text is parsed as a Single, clamped to -1..5000 and
                                    ' stored in an Integer. "12.5" becomes 12 under banker's
                                    ' rounding, and "7000" becomes 5000, which the check below
                                    ' rejects. Empty text is ignored.
                                    numCycle = Math.Max(-1.0F, Math.Min(5000.0F, CSng(txtMobInput.Text)))
                                    app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                    ' Only 1 to 4999 cycles are accepted. Any other value shows
                                    ' "Wrong Value" for 2000 ms and asks again.
                                    If numCycle > 0 And numCycle < 5000 Then
                                        intSts = STS.INITSTARTPROCEDURE_2
                                    Else
                                        app_MsgBox(True, MSGBOXTYP.ALARM, "Wrong Value", 2000)
                                        numCycle = 0
                                        intSts = STS.INITSTARTPROCEDURE

                                    End If

                                    ' blnInterno makes the next prompt appear in this same call.
                                    blnInterno = True

                                End If
                        End Select
                    End If
                Case STS.WAITUSERRESET
                    If intDatId > -1 Then
                        Select Case intDatId

                            Case CTL.BTNESC
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                ' ESC keeps the stored counter. Both answers close the box, arm
                                ' the 15 s timer, clear appFlag and go to WAITSTARTPROCEDURE.
                                tmrReset = New System.Windows.Forms.Timer
                                tmrReset.Interval = 15000
                                tmrReset.Enabled = True
                                appFlag = False
                                blnInterno = True
                                intSts = STS.WAITSTARTPROCEDURE
                            Case CTL.BTNOK
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                ' OK writes zero to data value 34 and to the INI key named after
                                ' fCompressorHpCycleTestCounter, so both stores stay in step.
                                intRecovery = 0
                                io_SetData(TYPEDATA.VALUE, 34, intRecovery)
                                io_IniWriteValueString("AC788lib_values.ini", Nothing, IOSETUPVAL.fCompressorHpCycleTestCounter.ToString, String.Format("{0:F2}", intRecovery))
                                tmrReset = New System.Windows.Forms.Timer
                                tmrReset.Interval = 15000
                                tmrReset.Enabled = True
                                appFlag = False
                                blnInterno = True
                                intSts = STS.WAITSTARTPROCEDURE

                        End Select
                    End If

                Case STS.WAITSTARTPROCEDURE
                    ' This state always sets blnInterno, so the loop spins here, aborting the io
                    ' procedure and calling DoEvents on each pass, until the timer tick sets
                    ' appFlag.
                    io_IoUtility(IOUTILITY.ABORTIOPROC)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = "Start Cycle: Waiting..."
                    If appFlag Then
                        appFlag = False
                        intSts = STS.STARTPROCEDURE
                    End If
                    blnInterno = True

                Case STS.STARTPROCEDURE

                    ' Data value 34 holds the completed-cycle counter, which is shown and
                    ' incremented here.
                    Dim Recovery As Integer = 34       'Serbatoio Recovery

                    ' The label shows the count before this cycle is added.
                    io_GetData(TYPEDATA.VALUE, Recovery, intRecovery, ctlIndex)
                    fMain.lblDbg1.Text = "Cycle Performed = " & intRecovery.ToString

                    If numCycle > 0 Then
                        ' Example: with counter 7 and numCycle 3, the labels read 7 and 2, and 8
                        ' is written to the data value and the INI before the procedure starts.
                        numCycle -= 1
                        fMain.lblCount.Text = "Remaining Cycle = " & numCycle.ToString
                        gCtl.Ctl(CTL.LBLMSG1).ctl.Text = "Starting Cycle"
                        intRecovery += 1
                        io_SetData(TYPEDATA.VALUE, 34, intRecovery)
                        io_IniWriteValueString("AC788lib_values.ini", Nothing, IOSETUPVAL.fCompressorHpCycleTestCounter.ToString, String.Format("{0:F2}", intRecovery))
                        ' The first cycle arrives from WAITSTARTPROCEDURE with appFlag cleared and
                        ' starts the CHPTEST procedure. Later cycles arrive from WAITPHASE with
                        ' appFlag still set and send AD_USER value 6 instead.
                        If appFlag = False Then
                            io_GoProcedure(IOPROC.CHPTEST)
                        Else

                            io_SetValue(IOTODLL.AD_USER, 6)
                        End If

                        appFlag = False
                        intSts = STS.RUNPROCEDURE
                    Else
                        ' Once numCycle reaches 0, the io flow is stopped and OK then leaves
                        ' through WAITFINALE.
                        app_MsgBox(True, MSGBOXTYP.INFO, "Test Finished!" & vbLf & "Press OK to Exit")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        io_IoUtility(IOUTILITY.ABORTIOPROC)
                        intSts = STS.WAITFINALE
                    End If
                    blnInterno = True                              ' GOGO immediato allo stato successivo


                Case STS.RUNPROCEDURE
                    ' Nothing more happens here. The FASE_START message moves the state to
                    ' WAITPHASE.
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = "Wait Starting..."

                Case STS.WAITPHASE

                    ' Value updates from the library arrive as DATVALUECHANGED messages, and
                    ' intOption selects which gauDat entry changed.
                    If intIoMsg > -1 Then
                        Select Case intIoMsg
                            Case IOMSG.DATVALUECHANGED

                                Try
                                    ' Entries 0 and 1 go to the page labels. Entries 2 and 3 go to
                                    ' the debug labels with a " Bar" suffix.
                                    Select Case intOption
                                        Case 0
                                            gsngRefrigeranteSpinto = gauDat(0).s
                                            strDmd = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteSpinto)
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = strDmd
                                        Case 1
                                            gsngPressioneTestBottle = gauDat(1).s
                                            strDmd = app_ValVideo(DIMENSION.PESOK05, gsngPressioneTestBottle)
                                            gCtl.Ctl(CTL.LBLBOTTLEPRESS).ctl.Text = strDmd
                                        Case 2
                                            gsngPressioneSeparatore = gauDat(2).s
                                            strDmd = app_ValVideo(DIMENSION.PESOK05, gsngPressioneSeparatore)
                                            fMain.lblDbg.Text = "P2 = " & strDmd & " Bar"
                                        Case 3
                                            gsngPressioneBombola = gauDat(3).s
                                            strDmd = app_ValVideo(DIMENSION.PESOK05, gsngPressioneBombola)
                                            fMain.lblDbg2.Text = "PTank = " & strDmd & " Bar"
                                    End Select
                                Catch e As Exception
                                    ' A failed read is only logged, so one bad sample does not
                                    ' stop the state machine.
                                    io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](a)")
                                End Try

                            Case IOMSG.EASYSTACK
                        End Select
                    End If

                    ' The timer has fired after a completed cycle. A 500 ms pause comes before the
                    ' next cycle starts, with appFlag left set for STARTPROCEDURE.
                    If appFlag Then
                        Thread.Sleep(500)
                        intSts = STS.STARTPROCEDURE
                        blnInterno = True

                    End If

                Case STS.WAITRESTARTPROCEDURE

                    ' After each completed cycle the io procedure is aborted and a new 15 s timer
                    ' is armed. The state then returns without blnInterno, so the next cycle waits
                    ' for the tick.
                    io_IoUtility(IOUTILITY.ABORTIOPROC)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = "Restart Cycle: Waiting..."
                    tmrReset = New System.Windows.Forms.Timer
                    tmrReset.Interval = 15000
                    tmrReset.Enabled = True
                    appFlag = False
                    intSts = STS.WAITPHASE


                Case STS.PAUSE_MSGBOX_WAITUSER

                    ' Waiting msg! appena torna si riparte
                    If intDatId > -1 And intDatId < CTL.last Then
                        ' Only a pressed control that is currently visible counts, which in
                        ' practice means the OK or ESC shown by the error or warning flags.
                        If gCtl.Ctl(intDatId).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intDatId
                                Case CTL.BTNESC
                                    intSts = STS.WAITPHASE
                                    ' The user's answer is passed to the library as AD_USER, and
                                    ' the page goes back to waiting for messages.
                                    io_SetValue(IOTODLL.AD_USER, AD_UserOPT.NO)  ' Compri dell'errore
                                Case CTL.BTNOK
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, AD_UserOPT.YES)  ' Compri dell'errore
                            End Select

                            ' A state saved by warning 54 overrides WAITPHASE, and any user-abort
                            ' mark is cleared.
                            If intOldSts > 0 Then
                                intSts = intOldSts
                                intOldSts = STS.init
                                gblnAbortUser = False
                            End If

                        End If
                    End If

                Case STS.LAYOUTFINALE
                    ' OK is offered only when vehicle data is selected, so it can answer the
                    ' "delete vehicle data" question. ESC is always offered.
                    intSts = STS.WAITFINALE

                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    End If
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    ' When the test was aborted, a reason is shown and the page waits in
                    ' WAITFINALE. Otherwise it goes straight to done.
                    If gblnAbortUser Or gblnAbortProc Then
                        ' An abort id of 3 gets the high-pressure text and no vehicle-data
                        ' question.
                        If gblnAbortProcId = 3 Then
                            'garanzia flusso
                            str = lng_Gets(IDS.Chp_Test_Deleted) & vbLf _
                                & lng_Gets(IDS.Errore_Alta_Pressione)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        Else
                            ' The vehicle-data question is asked only when data is selected and
                            ' gblnAsanetProcedure is off, matching the condition under which
                            ' WAITFINALE clears the selection on OK.
                            If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                                str = lng_Gets(IDS.Chp_Test_Deleted) & vbLf _
                                & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & vbLf _
                                & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " _
                                & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " _
                                & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                            Else
                                str = lng_Gets(IDS.Chp_Test_Deleted) & vbLf _
                                & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                            End If

                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        End If
                        ' The io flow is stopped while the final message waits for the user.
                        io_IoUtility(IOUTILITY.ABORTIOPROC)        ' ferma il flusso io
                    Else
                        ' The page changes to gPagp through done.
                        blnInterno = True
                        intSts = STS.done
                        procnew = app_GotoPag(gPagp)
                    End If

                Case STS.WAITFINALE

                    ' Any visible control ends the test. OK where the end asked about the vehicle
                    ' data also clears that selection. The page change is requested first, then
                    ' the io flow is stopped in the result state and AD_USER gets DISABLECOMP.
                    If intDatId > -1 And intDatId < CTL.last Then
                        If gCtl.Ctl(intDatId).ctl.Visible Then
                            If intDatId = CTL.BTNOK And gblnAbortProcId <> 3 And Not gblnAsanetProcedure Then
                                gblnDbAutoSelected = False
                                gblnDbPersonalSelected = False
                            End If
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            blnInterno = True
                            intSts = STS.done
                            procnew = app_GotoPag(gPagp)
                            io_IoUtility(IOUTILITY.ABORTIOPROC, , 1, 0)   ' Attiva lo stato RISULTATO con radio status = 0
                            io_SetValue(IOTODLL.AD_USER, AD_UserOPT.DISABLECOMP)       ' Test teminato con abort disattivare comp
                        End If
                    End If

                Case STS.done
                    If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!")
                    blnInterno = False                          ' debug only
                    ' A timer that is still armed is stopped so a late tick cannot set appFlag
                    ' after the page is left.
                    If tmrReset IsNot Nothing Then tmrReset.Enabled = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    ' The io procedure goes back to IDLE before the next page starts.
                    io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no Select case, so later calls do nothing until mode 1 or 2 sets
                    ' a state again.
                    intSts = -1                                 ' lo script fa quello che vuole.
                    LastSTS = -2                                ' e il loop ricomincia serenamente

                    ' The next page starts with the target taken from app_GotoPag, or PAG.init if
                    ' no earlier state set one.
                    app_StartPag(gPag, , procnew)


            End Select

            ' States that wait for an event leave blnInterno False and end the call here.
            If blnInterno = False Then Exit Do
            ' The pressed control belongs only to the state that received it, so a state reached
            ' in the same call cannot act on it again.
            intDatId = -1                                       ' reset intDatId per (blnInterno = True)

        Loop

        ' ----------------------------------------------------------------------------

    End Sub
    ''' <summary>
    ''' Runs once per armed timer, 15 s after it was started.
    ''' </summary>
    Private Sub tmrReset_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrReset.Tick
        ' Disabling the timer first makes it one-shot. A new timer is created for each wait.
        tmrReset.Enabled = False
        ' The io procedure is aborted with the same arguments WAITFINALE uses for its result
        ' state.
        io_IoUtility(IOUTILITY.ABORTIOPROC, , 1, 0)

        ' WAITSTARTPROCEDURE or WAITPHASE picks up this flag on its next run to start the next
        ' cycle.
        appFlag = True
    End Sub
End Module
