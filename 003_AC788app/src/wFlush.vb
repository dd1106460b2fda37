''' <summary>
''' Runs the flushing screen as a state machine, with wFlush_Automa as the single entry point for
''' both I/O-layer messages and key presses. An INIT call clears the form, builds the controls with
''' CtlSetup and starts the FLUSH procedure, all in one call. After that, IOMESSAGE calls bring
''' phase starts, live values, errors, warnings and completion, and KEYPC calls bring the index of
''' the pressed control. Each phase start sets which controls are visible and sets intStsValue,
''' which then decides how later value updates are shown. The user's answers go back through
''' io_SetValue, and the module-level state carries the machine from one call to the next.
''' </summary>
Module wFlush

#Region "Declarations"

    ''' <summary>
    ''' Indices into gCtl.Ctl. The order here is the slot each control takes, and key presses arrive
    ''' as these same numbers.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLVAL
        LBLVALDES
        LBLVALUDM
        TXTVAL
        LBLTIMEDES
        LBLTIME
        LBLTIMEUDM
        LBLMSGVAL
        BTNESC
        BTNOK
        ''' <summary>
        ''' Count of real controls, used as the exclusive upper bound of every show/hide loop. It is
        ''' not a control itself.
        ''' </summary>
        last
    End Enum

    '****************************************************
    Private Enum STS
        ''' <summary>
        ''' States of wFlush_Automa. init must stay 0 because an INIT call sets it and IOMESSAGE
        ''' calls are ignored while the machine is in it.
        ''' </summary>
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        USEROPTION_WAITUSER
        EWID_WAITUSER
        VACUUMTIMEINPUT_VALUE_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Selects how a DATVALUECHANGED message is rendered. Each phase-start case sets it to match
    ''' the controls it shows.
    ''' </summary>
    Private Enum STSVALUE
        DATA_TIME
        DATA_CHANGE_GAS
        DATA_CHANGE_RECOVER_GAS_TIME
    End Enum

    ''' <summary>
    ''' Current machine state, kept between calls. It is set to -1 once the screen is finished.
    ''' </summary>
    Dim intSts As STS
    Dim intNumVoci As Integer
    Dim intStsValue As STSVALUE
    ''' <summary>
    ''' Set only after the vacuum-time entry passes every check. It decides between sending the
    ''' value and showing the generic invalid-value box.
    ''' </summary>
    Dim blnOkInput As Boolean = False
    ''' <summary>
    ''' Edit-mode flag used by the USEROPTION_WAITUSER branch. Together with intEditOn it picks
    ''' which control the Esc and Ok keys act on.
    ''' </summary>
    Dim blnEditOn As Boolean = False
    ''' <summary>
    ''' Index of the control being edited, or -1 when no edit is active.
    ''' </summary>
    Dim intEditOn As Int32 = -1
    '****************************************************

    '****************************************************
    Dim sng, sng1 As Single
    Dim str, strVal As String
    Dim int As Integer
    Dim intTimeVuotoDefault As Int32
    Dim fontLabel, fontLabel2 As Font

    ''' <summary>
    ''' Filled by io_GetData when a filter error or warning arrives, then shown in the message box
    ''' text.
    ''' </summary>
    Dim sngRefFiltered As Single
    ''' <summary>
    ''' Next free slot in gsngRefrigeranteCaricatoFlush. It is reset to 0 both at layout time and
    ''' when the vacuum phase starts.
    ''' </summary>
    Dim intIdCaricato As Int32 = 0

    Private Structure DATICARICA
        Dim v As Single
        Dim sel As Boolean
    End Structure
    ''' <summary>
    ''' Three slots, indices 0 to 2. Each RECUPERO_CHKFILTER phase start stores one value and moves
    ''' intIdCaricato forward.
    ''' </summary>
    Public gsngRefrigeranteCaricatoFlush(2) As Single

#End Region

#Region "help"


#End Region

#Region "Setup"
    ''' <summary>
    ''' Sets the text and layout of every control in CTL, then adds the ones that exist to fMain
    ''' while they are still hidden. The phase-start cases in wFlush_Automa later choose which to
    ''' show.
    ''' </summary>
    Private Function CtlSetup() As Integer

        'buttons
        Dim i, rTop, rLeft, rWidth, rHeight As Integer
        Dim cYpos, cXpos, cHeight, cSep, cSpLeft, cPrec, cSz1 As Integer

        rLeft = 35
        rWidth = 205
        '*************************************************
        cSep = (rWidth - rLeft) \ 6
        cHeight = 20
        cSz1 = 120
        '*************************************************

        Call app_InitCtls(10)

        ' \\\\\\\\\\\\\\ 000 TITLE
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Flushing)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, h:=45)

        '****************************************************
        intNumVoci = 5
        cSpLeft = 0
        cPrec = 10
        cSz1 = 120
        rWidth = 120
        If intNumVoci < 5 Then
            cSz1 = 240
            cSpLeft = 20
            If intNumVoci < 3 Then
                cPrec = 50
            End If

        End If
        ' \\\\\\\\\\\\\\ 01 - obj val
        i = CTL.LBLVAL
        gCtl.Ctl(i).Text = "..."
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140)

        ' \\\\\\\\\\\\\\ 1 - des
        i = CTL.LBLVALDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Caricato)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110)

        ' \\\\\\\\\\\\\\ 000 val
        i = CTL.TXTVAL
        gCtl.Ctl(i).Text = ""
        ' editmaxlen 3 matches the PadRight(3) used when the default vacuum time is written into
        ' this field.
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 170, 150, 90, editmaxlen:=3)
        ' The cast requires this control to be a clsTxtMobile; any other type throws
        ' InvalidCastException.
        CType(gCtl.Ctl(i).ctl, clsTxtMobile).IsNumeric = True

        ' \\\\\\\\\\\\\\ 000 udm
        i = CTL.LBLVALUDM
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 157)


        '****************************************************

        ' \\\\\\\\\\\\\\ 000 des time
        i = CTL.LBLTIMEDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110)

        ' \\\\\\\\\\\\\\ 000 time
        i = CTL.LBLTIME
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140)


        ' \\\\\\\\\\\\\\ 000 udm
        i = CTL.LBLTIMEUDM
        gCtl.Ctl(i).Text = "hh:mm"
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 147)

        ' \\\\\\\\\\\\\\ 000 message
        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 85, h:=115)


        ' \\\\\\\\\\\\\\ 02 - esc
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, btnmap:=BTNHORMAP.ESC)

        ' \\\\\\\\\\\\\\ 03 - start
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, btnmap:=BTNHORMAP.OK)

        ' Suspending layout lets all the controls be added in one batch. ResumeLayout(False) then
        ' restores layout without forcing an immediate pass.
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            If Not IsNothing(gCtl.Ctl(i).ctl) Then
                fMain.Controls.Add(gCtl.Ctl(i).ctl)
                ' Controls start hidden, and each phase-start case makes its own set visible.
                gCtl.Ctl(i).ctl.Visible = False
            End If
        Next
        ' When this global flag is set, a 24x24 stretched logo picture is added at the top left of
        ' the form.
        If gblnPelveBexProcedurePDF Then
            Dim pict As New PictureBox
            pict.Width = 24
            pict.Height = 24
            pict.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            pict.Left = 30
            pict.Top = 10
            pict.SizeMode = PictureBoxSizeMode.StretchImage
            pict.Visible = True
            fMain.Controls.Add(pict)
        End If
        fMain.ResumeLayout(False)

    End Function
#End Region


    ''' <summary>
    ''' intMode picks the input kind: INIT restarts the machine, GOTOSTS forces a state, KEYPC
    ''' delivers a control index, and IOMESSAGE delivers a message id in intParam and its data in
    ''' intOption. After the message handling, the Do loop runs the current state.
    ''' </summary>
    Sub wFlush_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Static, so it holds the last state that was logged from one call to the next. This way a
        ' state is logged only when it changes.
        Static hf As Int32 = -2
        Dim blnInterno As Boolean = False
        Dim pagNext As PAG = PAG.init
        Dim intUserOption As Integer = -1
        Dim result As DialogResult
        Dim io_msg As IOMSG = -1
        ' Local copy of the message data. The error/warning block later splits it into flags and a
        ' code.
        Dim int As Integer = -1
        Dim int1, int2 As Integer
        Dim i As Integer
        Dim strUdm As String
        Dim intstsgo As Integer

        '------------------------------------------------------------------------------------------------------------
        '------------------------------------------------------------------------------------------------------------
        If intMode = AUTOMA.INIT Then intSts = STS.init
        ' intParam is taken as an STS value and is not range-checked.
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then
            intUserOption = intParam
        End If
        If intMode = AUTOMA.IOMESSAGE Then
            ' Messages are dropped before the machine has started and while the final abort box is
            ' waiting, so they cannot move the state at those times.
            If intSts = STS.init Or intSts = STS.WAITFINALE Then Exit Sub
            io_msg = intParam
            int = intOption
        End If
        '------------------------------------------------------------------------------------------------------------
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)
        '------------------------------------------------------------------------------------------------------------
        If io_msg > -1 Then
            ' The once-per-second tick is left out of the debug log, so only the other messages
            ' are logged.
            If io_msg <> IOMSG.ORARIO1SEC Then
                io_DebugString("     !app MSG: " & io_msg.ToString)
            End If
        End If
        '------------------------------------------------------------------------------------------------------------
        If io_msg = IOMSG.FASE_START Then
            ' For FASE_START, the message data is the id of the phase that is starting.
            Dim ftype As FSID = int
            If gblnPrgBarView Then
                Call app_ProgressBar(False, PROGRESSTYP.SETUP)
            End If
            io_DebugString("       *app PHA: " & ftype.ToString)
            ' Reads the text from the I/O layer into gstrMsgFromDll and shows it on the debug
            ' label.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."

            Select Case ftype
                ' First phase: the help text is shown in a bold italic font, and only Ok is
                ' offered. The Ok press is handled by EWID_WAITUSER.
                Case FSID.FLUSH_START_HELP
                    Call app_PageSign("F00")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Prima_di_procedere_leggere_il_manuale_d_uso_del_flushing_attentamente) _
                            & vbLf & lng_Gets(IDS.Svuotare_la_bottiglia_di_scarico_olio) _
                            & vbLf & lng_Gets(IDS.Collegare_il_tubo_HP_ed_il_flushing_al_sistema_AC_e_il_tubo_LP_al_filtro_del_flushing) _
                            & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)

                    ' Keeps the label's original font so that FLUSH_START_CHECK_PRESSURE can put
                    ' it back.
                    fontLabel = gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font
                    fontLabel2 = New Font("Arial", 10, FontStyle.Bold Or FontStyle.Italic)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font = fontLabel2
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    intSts = STS.EWID_WAITUSER
                Case FSID.FLUSH_START_CHECK_PRESSURE
                    Call app_PageSign("F01")
                    ' The original font is restored before the temporary one is disposed, so the
                    ' label never holds a disposed font. This relies on FLUSH_START_HELP having
                    ' run earlier in the same run.
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font = fontLabel
                    fontLabel2.Dispose()

                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Controllo_pressione)
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.VUOTO_TIME_REQUESTE
                    Call app_PageSign("V06")
                    ' The suggested vacuum time comes from gauDat(0) and is converted to a whole
                    ' number. For example, 15 is shown as "15 ", padded to the 3-character edit
                    ' length.
                    intTimeVuotoDefault = gauDat(0).s
                    ' Key presses in this phase go to the vacuum-time validation in the Do loop.
                    intSts = STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    'imposta msg
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Inserire_il_tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Text = CStr(intTimeVuotoDefault).PadRight(3)
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    ' Gives the entry field focus so the value can be typed at once.
                    gCtl.Ctl(CTL.TXTVAL).ctl.Focus()

                Case FSID.VUOTO_START
                    Call app_PageSign("V07")
                    intSts = STS.WAITPHASE
                    ' From here on, DATVALUECHANGED updates the countdown label, but only when the
                    ' message data is 0.
                    intStsValue = STSVALUE.DATA_TIME
                    'imposta msg
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    ' Clears the slot counter so this run's recovered quantities start at index 0.
                    intIdCaricato = 0

                Case FSID.VUOTO_LEAK_START
                    Call app_PageSign("V09")
                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_TIME
                    ' Records that a leak test ran in this flush. STARTPROCEDURE clears the flag.
                    gblnExecLeakTest = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True


                Case FSID.CARICA_AIRPURGE_START
                    Call app_PageSign("C05")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica_in_corso) & ":" & vbCrLf & lng_Gets(IDS.spurgo_aria)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True


                Case FSID.CARICA_START_REFRIGERANTE
                    Call app_PageSign("C07")
                    ' Value updates now show the charged weight on LBLVAL.
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica_in_corso) & ":" & vbCrLf & lng_Gets(IDS.lato) & " HP"
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Caricato)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    'set just vacuum leak esito
                    sng = gauDat(0).s
                    ' gauDat(0) at this phase start holds the leak result: any positive value
                    ' counts as passed, and zero or a negative value as failed.
                    gblnEsitoLeakTest = IIf(sng > 0, True, False)

                Case FSID.RECUPERO_CHKFILTER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' filtri
                    Call app_PageSign("R01")
                    intSts = STS.WAITPHASE

                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_filtri)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    ' Stores gauDat(0) in the next of the three slots and moves the counter on.
                    ' Slots fill in the order the filter checks arrive.
                    gsngRefrigeranteCaricatoFlush(intIdCaricato) = gauDat(0).s
                    intIdCaricato += 1

                Case FSID.RECUPERO_CHKPRESSURE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    Call app_PageSign("R02")
                    intSts = STS.WAITPHASE

                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.RECUPERO_CLEARING
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    Call app_PageSign("R03")
                    intSts = STS.WAITPHASE

                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Autopulizia)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    Call app_PageSign("R04")
                    ' Value updates during recovery show the recovered weight through the same
                    ' DATA_CHANGE_GAS path as charging, but under the "recuperato" caption.
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_VUOTO
                    Call app_PageSign("R05")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' Value updates now read gauDat(1) as seconds and show them as m:ss on
                    ' LBLTIME.
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_FINAL_CLEARING
                    Call app_PageSign("R06")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.DRAIN_OIL, FSID.DRAIN_OIL_CHKBOTT
                    Call app_PageSign("D01")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gblnPrgBarView Then
                        ' The progress bar is shown again for oil draining if the progress-bar
                        ' flag is set. Phase start hid it at the top of this block.
                        Call app_ProgressBar(True, PROGRESSTYP.SETUP)
                    End If
                    'imposta msg
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Scarico_olio) & "..."
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case Else
                    ' Unknown phase id: the page sign is "?" plus the id padded with "?" to three
                    ' characters. For example, 7 gives "?7??".
                    str = "?" & CStr(ftype).PadRight(3, "?"c)
                    Call app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = ftype.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If
        '------------------------------------------------------------------------------------------------------------
        If io_msg = IOMSG.INTERVALTIME Then
            ' The total is kept as text so each one-second tick can show "elapsed/total". It is
            ' also passed with 0 to app_ProgressBar.
            gstrTTime = CStr(int)
            fMain.lblDbg2.Text = gstrTTime
            Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, int)
        End If
        '------------------------------------------------------------------------------------------------------------
        If io_msg = IOMSG.ORARIO1SEC Then
            ' Ticks update the label and bar only while the progress bar is shown.
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(int) & "/" & gstrTTime
                Call app_ProgressBar(True, PROGRESSTYP.VALUE, int)
            End If
        End If
        '------------------------------------------------------------------------------------------------------------
        If io_msg = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_GAS
                    ' The live weight is also written to wCarica's shared field, so that module
                    ' can read the same value.
                    wCarica.gsngRefrigeranteCaricato = gauDat(0).s
                    strVal = app_ValVideo(DIMENSION.PESOK05, wCarica.gsngRefrigeranteCaricato)
                    Try
                        gCtl.Ctl(CTL.LBLVAL).ctl.Text = strVal
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()]")
                    End Try
                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    sng = gauDat(1).s
                    sng /= 1
                    ' Seconds are split into minutes and seconds. For example, 125 gives 2 and 5,
                    ' shown as "2:05" because of the two-digit format.
                    Dim min As Integer = Math.Floor(sng / 60)
                    Dim sec As Integer = sng Mod 60
                    strVal = min & ":" & String.Format("{0,0:d2}", sec)
                    Try
                        gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try

                Case STSVALUE.DATA_TIME ' gestione countdown visualizzazione
                    sng = gauDat(0).s
                    sng /= 1
                    Dim min As Integer = Math.Floor(sng / 60)
                    Dim sec As Integer = sng Mod 60
                    strVal = min & ":" & String.Format("{0,0:d2}", sec)
                    Try

                        ' Only data with option 0 updates the countdown. Any other option value
                        ' leaves the label unchanged.
                        Select Case intOption
                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                            Case Else
                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try
            End Select

        End If
        '------------------------------------------------------------------------------------------------------------
        If io_msg = IOMSG.PROCEDURECOMPLETE Then
            ' Codes 2 and 3 mark an abort. gblnAbortProc is set only if the user had not already
            ' aborted, so the final message names the user or the program correctly.
            If int = 2 Or int = 3 Then
                gblnAbortProcId = int
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If
            ' The Do loop below handles LAYOUTFINALE in this same call.
            intSts = STS.LAYOUTFINALE
            'salva tempo vuoto realizzato e leak test
            wVacuum.gsngTempoVuoto = gauDat(0).s
            'salva olio recuperato
            wScaricoOlio.gsngOlioRecuperato = gauDat(1).s

        End If
        '------------------------------------------------------------------------------------------------------------
        If io_msg = IOMSG._ERROR Or io_msg = IOMSG._WARNING Then
            ' The upper 16 bits carry button flags and the lower 16 bits the code. For example,
            ' &H3000B shows both Esc (&H20000) and Ok (&H10000) and leaves code 11.
            int2 = int And &HFFFF0000
            int = int And &HFFFF
            ' A nonzero masked value converts to True, so each flag shows its button directly.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (int2 And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (int2 And &H10000)

        End If
        If io_msg = IOMSG._ERROR Then
            Select Case int
                Case 4  'calibrazione
                    str = lng_Gets(IDS.Errore_scarico_olio_2)
                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.EWID_WAITUSER
                Case 1  'filtri
                    ' Reads the filtered quantity to include in the message. int1 is then
                    ' overwritten with 2, and that number is passed as the box type.
                    Call io_GetData(TYPEDATA.DEFAULT3, ADCVAL.P3_BOMBOLA, sngRefFiltered, int1)
                    int1 = 2
                    str = app_ValVideo(DIMENSION.PESOK, sngRefFiltered) & " " & app_GetsUdm(DIMENSION.PESOK) & " " & lng_Gets(IDS.Filtrato) _
                        & vbLf & lng_Gets(IDS.Cambio_filtro) & " " & lng_Gets(IDS.necessario)
                    Call app_MsgBox(True, int1, str)
                    intSts = STS.EWID_WAITUSER
                Case 11 '11 leak test fallito
                    str = lng_Gets(IDS.Leak_Test_Fallito)
                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.EWID_WAITUSER
                Case 21 'clearing non andato a buon fine 
                    str = lng_Gets(IDS.Errore_pulizia_aria)
                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.EWID_WAITUSER
                Case 22 'errore carica variabile (decremento peso)
                    str = lng_Gets(IDS.Errore_carica_lenta) & vbLf & lng_Gets(IDS.Riprovare) & "?"
                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.EWID_WAITUSER
                ' These codes, and any code not listed, change only the button visibility set
                ' above. The state is left as it is.
                Case 2 'pressione stabile bassa durante recupero
                Case 3 'pressione stabile alta durante recupero
                Case 5
                Case 6
                Case 7
                Case 8
                Case 9
                Case 10
                Case 12
                Case 13
                Case 14
                Case 15
                Case 16
                Case 17
                Case 18
                Case 19
                Case 20
                Case Else
            End Select
        End If
        '--------------------------------------------------------------------------------
        If io_msg = IOMSG._WARNING Then
            Select Case int
                Case 2
                    str = lng_Gets(IDS.Pressione_di_recupero_bassa) & vbLf & lng_Gets(IDS.Controllare_le_connessioni) _
                            & vbLf & lng_Gets(IDS.Recuperare_ugualmente) & "?"
                    ' The Esc/Ok help line is shown only for this warning.
                    Call app_MsgBox(True, MSGBOXTYP.INFO, str, blnHelp:=True)
                    intSts = STS.EWID_WAITUSER
                Case 1
                    ' Same message as error 1, but with box type 1 and a question instead of a
                    ' statement.
                    Call io_GetData(TYPEDATA.DEFAULT3, ADCVAL.P3_BOMBOLA, sngRefFiltered, int1)
                    int1 = 1
                    str = app_ValVideo(DIMENSION.PESOK, sngRefFiltered) & " " & app_GetsUdm(DIMENSION.PESOK) & " " & lng_Gets(IDS.Filtrato) _
                        & vbLf & lng_Gets(IDS.Cambiare_il_filtro) & "?"
                    Call app_MsgBox(True, int1, str)
                    intSts = STS.EWID_WAITUSER
                Case 7
                    ' Pressure units depend on the metric setting, while the value itself is
                    ' always formatted with DIMENSION.PRESSIONE.
                    If gidMetrica = GMETRICA.EN Then
                        strUdm = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    Else
                        strUdm = app_GetsUdm(DIMENSION.PRESSIONE)
                    End If
                    sng = gauDat(0).s
                    str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & app_ValVideo(DIMENSION.PRESSIONE, sng) & " " _
                        & strUdm & vbLf & lng_Gets(IDS.Controllare_collegamenti) & "."
                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.EWID_WAITUSER
                Case 28 'impianto pieno
                    str = lng_Gets(IDS.Impianto_pieno) & vbLf & lng_Gets(IDS.effettuare_recupero)
                    Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.EWID_WAITUSER

                Case 29 'refrigerante insufficiente
                    ' gauDat(0) is shown as the available quantity and gauDat(1) as the minimum
                    ' needed.
                    strVal = app_ValVideo(DIMENSION.PESOK, gauDat(0).s)
                    str = lng_Gets(IDS.Refrigerante_insuff) & vbLf & ":" & strVal & vbLf & lng_Gets(IDS.min) & ":" & app_ValVideo(DIMENSION.PESOK, gauDat(1).s)
                    Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.EWID_WAITUSER

                Case 18
                    strVal = Io_strConvert(ADCVAL.B4_TRACCIANTE)
                    str = lng_Gets(IDS.Controllo_tracciante_boccetto) & vbLf & lng_Gets(IDS.Start_per_continuare) &
                        " " & vbLf & lng_Gets(IDS.Tracciante) & " :" & strVal
                    Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.EWID_WAITUSER

                Case 3
                    str = lng_Gets(IDS.Controlla_olio) & vbLf & lng_Gets(IDS.e_premere_Ok)
                    Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.EWID_WAITUSER

                ' Warning codes not listed here only apply the button flags, with no box and no
                ' state change.
                Case Else
            End Select
        End If
        '------------------------------------------------------------------------------------------------------------
        '------------------------------------------------------------------------------------------------------------
        Do

            ' Reset on every pass. A state sets it to True to run the loop again at once, which is
            ' how init runs through LAYOUT to STARTPROCEDURE in a single call.
            blnInterno = False

            ' Lets the form process pending events before each state runs.
            Application.DoEvents()
            If intSts <> hf Then
                hf = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If

            Select Case intSts
                '-----------------------------------------------------
                Case STS.init
                    ' Clears the form before CtlSetup adds this screen's controls.
                    Call app_TogliControlli(fMain)
                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    Call CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE

                    'init memorie
                    For i = 0 To gsngRefrigeranteCaricatoFlush.Length - 1
                        gsngRefrigeranteCaricatoFlush(i) = 0
                    Next
                    intIdCaricato = 0

                    '-----------------------------------------------------
                    '-----------------------------------------------------
                Case STS.STARTPROCEDURE
                    wCarica.gsngRefrigeranteCaricato = 0
                    gblnExecLeakTest = False
                    intSts = STS.RUNPROCEDURE
                    ' The state is moved to RUNPROCEDURE before the procedure is started. The loop
                    ' then exits, because blnInterno stays False.
                    Call io_GoProcedure(IOPROC.FLUSH)

                Case STS.RUNPROCEDURE
                    ' Waits until the procedure reports that it has started.
                    If io_msg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                ' Waiting on purpose: incoming messages and key presses are handled elsewhere, and
                ' phase-start cases move the state on.
                Case STS.WAITPHASE
                Case STS.USEROPTION_WAITUSER
                    If intUserOption > -1 Then
                        ' While a message box is open, a key press only closes it and nothing else
                        ' happens in this call.
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False)
                            Exit Sub
                        Else
                            Select Case intUserOption
                                Case CTL.BTNESC
                                    If blnEditOn Then
                                        int = intEditOn

                                        gCtl.Ctl(intstsgo).ctl.ForeColor = Color.Black
                                        gCtl.Ctl(intstsgo).ctl.BackColor = gColBackground

                                        ' blnInterno is False here in the pass, so the edited
                                        ' control and the one after it are hidden.
                                        gCtl.Ctl(int).ctl.Visible = blnInterno
                                        gCtl.Ctl(int + 1).ctl.Visible = blnInterno

                                        blnEditOn = False
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        intEditOn = -1
                                        gCtl.Ctl(CTL.BTNESC).ctl.Focus()

                                    Else
                                        ' Esc outside edit mode sends answer 2 to the procedure.
                                        Call io_SetValue(IOTODLL.AD_USER, 2)
                                        intSts = STS.WAITPHASE
                                    End If

                                Case CTL.BTNOK
                                    ' se on edit : tesra testo e se ok smette
                                    If blnEditOn Then
                                        int = intEditOn

                                        int1 = intEditOn
                                        str = gCtl.Ctl(intEditOn).ctl.Text.TrimEnd(" "c)
                                        ' The edit closes only when the text is numeric. Otherwise
                                        ' edit mode stays on and the user can correct the value.
                                        If app_IsNumericString(str) Then

                                            gCtl.Ctl(intstsgo).ctl.ForeColor = Color.White
                                            gCtl.Ctl(intstsgo).ctl.BackColor = Color.Black

                                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                            blnEditOn = False
                                            intEditOn = -1
                                            gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                        End If
                                    End If

                            End Select

                        End If
                    End If

                Case STS.EWID_WAITUSER
                    ' A key is accepted only if it is a valid control index and that control is
                    ' visible, so a button hidden by the error flags cannot be used.
                    If intUserOption > -1 And intUserOption < CTL.last Then
                        'alarm viewed
                        If gCtl.Ctl(intUserOption).ctl.Visible Then
                            If gblnMsgBoxView Then
                                Call app_MsgBox(False)
                            End If

                            ' Ok sends answer 1 and Esc sends answer 2. Any other visible control
                            ' only closes the box and returns to waiting.
                            Select Case intUserOption
                                Case CTL.BTNOK
                                    Call io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    Call io_SetValue(IOTODLL.AD_USER, 2)
                            End Select

                            intSts = STS.WAITPHASE
                        End If

                    End If

                Case STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    If intUserOption > -1 Then
                        ' The first key after a message box only closes it and gives focus back to
                        ' the entry field.
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False)
                            gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                            Exit Sub
                        Else
                            Select Case intUserOption
                                Case CTL.BTNESC
                                    intSts = STS.WAITPHASE
                                    Call io_SetValue(IOTODLL.AD_USER, 2)

                                Case CTL.BTNOK
                                    str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)

                                    ' A comma is turned into a dot before the numeric check, so
                                    ' "7,5" is checked as "7.5".
                                    str = str.Replace(","c, "."c)
                                    blnOkInput = False
                                    If str <> "" Then
                                        If app_IsNumericString(str) Then
                                            sng = CSng(str)
                                            If sng >= 0 Then
                                                ' Values from 0 up to, but not including, 5 get the
                                                ' minimum-value box, and the state stays as it is so
                                                ' the user can retry. For example, "3" is rejected,
                                                ' while "12" is sent as AD_FLOATVALUE1 and copied
                                                ' into wVacuum.
                                                If sng < 5 Then
                                                    str = lng_Gets(IDS.Il_valore_non_e_corretto) & vbLf _
                                                        & lng_Gets(IDS.Valore_minimo) & ": 5 " & lng_Gets(IDS.minuti)
                                                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000)
                                                    Exit Sub
                                                End If
                                                blnOkInput = True
                                                Call io_SetValue(IOTODLL.AD_FLOATVALUE1, sng)
                                                wVacuum.gsngTempoVuoto = sng
                                            End If

                                        End If
                                    End If
                                    ' Empty, non-numeric or negative input gets the generic
                                    ' invalid-value box instead.
                                    If Not blnOkInput Then

                                        Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto))
                                        Exit Sub
                                    End If

                                    If blnOkInput Then
                                        ' Confirms the value to the procedure. The state stays
                                        ' here until the next phase-start message changes it.
                                        Call io_SetValue(IOTODLL.AD_USER, 1)
                                    End If

                            End Select
                        End If
                    End If

                Case STS.LAYOUTFINALE
                    If gblnAbortUser Or gblnAbortProc Then
                        intSts = STS.WAITFINALE
                        ' When vehicle data is selected, Ok is offered, and the message asks
                        ' whether to clear it (Esc = no, Ok = yes). When gblnAsanetProcedure is
                        ' set, Ok is still shown, but the question is left out.
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        Else
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        End If

                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            str = lng_Gets(IDS.Flushing_Annullato) & vbLf _
                            & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & vbLf _
                            & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) _
                                & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Flushing_Annullato) & vbLf _
                            & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        End If
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)

                    Else
                        blnInterno = True
                        intSts = STS.done
                        ' On a normal finish, the next page is worked out here and the loop
                        ' continues straight into done.
                        pagNext = app_GotoPag(gPagp)
                    End If


                Case STS.WAITFINALE
                    If intUserOption > -1 Then
                        ' Ok clears the vehicle-data selection only when the question was actually
                        ' asked. Any key then finishes the screen.
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            Select Case intUserOption
                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If


                        blnInterno = True
                        intSts = STS.done
                        pagNext = app_GotoPag(gPagp)
                    End If


                Case STS.done 'SPEGNI il DISPLAY FINALE
                    If blnInterno Then
                        io_DebugString("Aiuto: blnInterno settato!!")
                    End If
                    ' Turns off the debug labels, any open message box and the progress bar before
                    ' handing over to the next page.
                    blnInterno = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then Call app_MsgBox(False)
                    If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP)

                    ' Sets the I/O layer back to IDLE before the next page starts.
                    Call io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no STS case, so later calls do nothing in the loop until a new
                    ' INIT. hf is reset so that the next state is logged again.
                    intSts = -1
                    hf = -2
                    Call app_StartPag(gPag, , pagNext)
            End Select

            ' Leaves the loop unless a state asked to run again straight away. The key is then
            ' cleared so that chained states do not act on it a second time.
            If Not blnInterno Then Exit Do
            intUserOption = -1
        Loop
    End Sub


End Module
