''' <summary>
''' Drives one procedure screen as a state machine that is called repeatedly, with intMode choosing
''' what the call carries: 1 restarts at init, 2 jumps to the state in intParam, 3 passes a pressed
''' control index, and 4 passes an IO message id with its option word. Each call first handles any
''' IO message, which can move intSts, then runs the state loop. The loop builds the controls
''' through CtlSetup, starts IOPROC.SCARICOOLIOMANUALE, forwards OK and ESC presses through
''' io_SetValue, shows the final message and returns to the previous page. intSts and blnToggle are
''' module level, so they keep their values between calls.
''' </summary>
Module wScaricoOlioManuale

    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum

    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_TOGGLE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    Private intSts As STS

    Private str As String
    Private i As Int32
    Private sngLimRef As Single
    Private sng As Single
    Private blnToggle As Boolean = False


    '---------------------------------------------------------------------------
    Private Function CtlSetup() As Int32
        ' Creates the four controls at the indices of the CTL enum, adds them to fMain hidden and
        ' then shows only the title; the message label and the buttons appear later, when IO
        ' messages or states ask for them.
        Dim c As Int32

        app_InitCtls(CTL.last - 1)
        c = 0 ' ---- LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Scarico_Olio_Manuale)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK)
        c = 1 ' ---- LBLMSGVAL
        gCtl.Ctl(c).Text = ""
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.MSG, 10, 90, -1, 70, BTNHORMAP.last, CODCOLOR.BLACK)
        c = 2 ' ---- btn ESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        c = 3 ' ---- btn OK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' Suspending layout stops fMain from laying out again after every Add; ResumeLayout(False)
        ' ends the batch without forcing a layout pass.
        fMain.SuspendLayout()
        ' Controls settings
        For c = 0 To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next
        ' Then set visible what we want
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        ' Main form...
        fMain.ResumeLayout(False)

    End Function

    '---------------------------------------------------------------------------
    Public Sub wScaricoOlioManuale_Automa(Optional ByVal intMode As Int32 = 0, Optional ByVal intParam As Int32 = -1, Optional ByVal intOption As Int32 = -1)
        ' Holds the last state seen by the loop; done resets it to -2 so the next run counts as a
        ' change.
        Static v As Int32 = -2

        Dim blnLoop As Boolean
        Dim intFSID As FSID
        Dim IoMsgOption As Int32
        Dim intFlagOption As Int32
        Dim intProcId As IOMSG
        Dim intUserInput As Int32
        Dim intPagLast As PAG

        ' These are locals, so a button press or message counts only for this call; -1 means
        ' "none" in the checks below.
        intPagLast = PAG.init
        intUserInput = -1
        intProcId = CType(-1, IOMSG)
        IoMsgOption = -1
        intFlagOption = -1

        If intMode = 1 Then                         'init
            intSts = STS.init
        End If

        If intMode = 2 Then                         'set step
            intSts = CType(intParam, STS)
        End If

        If intMode = 3 Then                         'user input
            intUserInput = intParam
        End If

        If intMode = 4 Then
            intProcId = CType(intParam, IOMSG)
            IoMsgOption = intOption
        End If
        ' Refreshes three debug labels with ADCVAL readings on every call; a FASE_START message
        ' overwrites them with "..." further down.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)

        If CInt(intProcId) > -1 AndAlso intProcId <> IOMSG.ORARIO1SEC Then

        End If

        ' The option word packs button flags in its high 16 bits and a value in its low 16 bits.
        ' For example, &H30005 gives flags &H30000, which shows both ESC (&H20000) and OK
        ' (&H10000), and leaves 5 as the value. A nonzero masked result converts to True.
        If intProcId = IOMSG._ERROR Or intProcId = IOMSG._WARNING Or intProcId = IOMSG.FASE_START Then
            intFlagOption = (IoMsgOption And &HFFFF0000)
            IoMsgOption = IoMsgOption And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = intFlagOption And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = intFlagOption And &H10000
        End If

        ' Only FSID.SCARICO_OLIO_MANUALE is acted on: it shows the prompt and moves to
        ' WAITUSER_TOGGLE. Any other phase only hides the progress bar and refreshes the debug
        ' text.
        If intProcId = IOMSG.FASE_START Then
            intFSID = CType(IoMsgOption, FSID)

            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            io_DebugString("       *app PHA: " & intFSID.ToString, False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."

            Select Case intFSID
                Case FSID.SCARICO_OLIO_MANUALE
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Per_depressurizzare_il_separatore_olio_premere_il_tasto_ok)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER_TOGGLE
                Case Else
            End Select
        End If

        If intProcId = IOMSG.INTERVALTIME Then
            ' Here the option word is a total time; for example, 120 becomes the text "120" and
            ' the progress bar's maximum.
            gstrTTime = CType(IoMsgOption, String)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, IoMsgOption)
        End If
        If intProcId = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                ' Shows elapsed against total, for example "30/120", and only while the progress
                ' bar is visible.
                fMain.lblDbg2.Text = CStr(IoMsgOption) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, IoMsgOption, 100)
            End If
        End If

        If intProcId = IOMSG.DATVALUECHANGED Then
        End If

        ' -------------- LAYOUT
        If intProcId = IOMSG.PROCEDURECOMPLETE Then
            If (IoMsgOption = 2 Or IoMsgOption = 3) AndAlso gblnAbortUser = False Then
                gblnAbortProc = True
                gblnAbortProcId = IoMsgOption
            End If
            intSts = STS.LAYOUTFINALE
        End If

        If intProcId = IOMSG._ERROR Or intProcId = IOMSG._WARNING Then
            intFlagOption = intFlagOption Or (IoMsgOption And &HFFFF0000)
            IoMsgOption = IoMsgOption And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = intFlagOption And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = intFlagOption And &H10000
        End If

        Select Case intProcId
            Case IOMSG._ERROR
                Select Case IoMsgOption
                    Case Else
                End Select
            Case IOMSG._WARNING
                Select Case IoMsgOption
                    Case Else
                End Select
        End Select

        '******************************
        ' ...automa...
        '******************************
        Do
            ' blnLoop is set only by states that need the next state to run at once. Otherwise
            ' each pass waits for the next call.
            blnLoop = False

            ' Lets the form process pending events while the loop runs inside a call.
            Application.DoEvents()

            If CInt(intSts) <> v Then
                v = CInt(intSts)

            End If

            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnToggle = False
                    blnLoop = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False
                    blnLoop = True
                    intSts = STS.STARTPROCEDURE
                ' The state changes before the procedure starts. Nothing more happens until a
                ' later call brings PROCEDURESTART.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.SCARICOOLIOMANUALE)
                    Exit Select
                Case STS.RUNPROCEDURE
                    If intProcId = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If
                ' Does nothing: WAITPHASE is left only when a FASE_START or PROCEDURECOMPLETE
                ' message sets intSts before the loop.
                Case STS.WAITPHASE
                Case STS.WAITUSER
                    ' Only a visible control can be pressed. OK sends 1 and ESC sends 2; any open
                    ' message box is closed and both buttons are hidden before going back to
                    ' WAITPHASE.
                    If intUserInput > -1 And intUserInput < CTL.last Then
                        If gCtl.Ctl(intUserInput).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End If
                            Select Case intUserInput
                                Case CTL.BTNOK : io_SetValue(IOTODLL.AD_USER, 1)   ' OK
                                Case CTL.BTNESC : io_SetValue(IOTODLL.AD_USER, 2)  ' ESC
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If
                Case STS.WAITUSER_TOGGLE
                    ' Module level, so the value survives between calls and OK presses alternate between
                    ' open (4) and close (5). It is reset to False at init.
                    ' User input is a control index. Out-of-range indices and presses on hidden
                    ' buttons are ignored.
                    If intUserInput > -1 And intUserInput < CTL.last Then
                        If gCtl.Ctl(intUserInput).ctl.Visible Then
                            Select Case intUserInput
                                Case CTL.BTNOK
                                    blnToggle = Not blnToggle
                                    If blnToggle Then
                                        io_SetValue(IOTODLL.AD_USER, 4)    ' open
                                    Else
                                        io_SetValue(IOTODLL.AD_USER, 5)    ' close
                                    End If
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)        ' ESC
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                        End If
                    End If
                ' Shows only OK so the user can acknowledge. The abort checks come first: option 3
                ' gives the pressure alarm, any other abort names the user or the program, and
                ' with no abort the completion text is shown.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser = True Or gblnAbortProc Then
                        If gblnAbortProcId = 3 Then
                            str = lng_Gets(IDS.Carica_annullata) & vbLf _
                                & lng_Gets(IDS.Errore_Alta_Pressione)
                            app_MsgBox(True, MSGBOXTYP.[ALARM], str, -1)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf _
                                & "(" _
                                & IIf(gblnAbortUser = True, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) _
                                & ")"
                            app_MsgBox(True, MSGBOXTYP.[ALARM], str, -1)
                        End If
                    Else
                        str = lng_Gets(IDS.Procedura_completata) & vbLf _
                            & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1)
                    End If
                ' Any press on a visible control ends the screen. app_GotoPag's result is kept in
                ' the local intPagLast, and blnLoop runs done in this same call so that value
                ' reaches app_StartPag.
                Case STS.WAITFINALE
                    If intUserInput > -1 And intUserInput < CTL.last Then
                        If gCtl.Ctl(intUserInput).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnLoop = True
                            intSts = STS.done
                            intPagLast = app_GotoPag(gPagp)
                        End If
                    End If
                    ' done
                Case STS.done
                    blnLoop = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no case, so later calls do nothing in the loop until mode 1 or 2
                    ' sets a state again.
                    intSts = -1
                    v = -2
                    app_StartPag(gPag, , intPagLast)
            End Select

            If Not blnLoop Then
                Exit Do
            Else
                ' Clears the input before the looped pass, so one press is not used by two states.
                intUserInput = -1
            End If
        Loop       '(blnLoop)

    End Sub
End Module
