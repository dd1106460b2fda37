''' <summary>
''' Runs the calibration check page as a state machine that mirrors a procedure run by the IO layer.
''' It starts IOPROC.CALIBRATION_CHECK and turns each warning, error and phase message into a
''' message box and visible buttons. The user's OK or ESC goes back through io_SetValue(AD_USER, 1
''' or 2). Before the state step, each call decodes the message: flag bits, phase start, progress
''' bar timing and completion. On PROCEDURECOMPLETE the page moves to a final summary, and after a
''' button press it returns to the previous page.
''' </summary>
Module wCalibrationCheck
    ''' <summary>
    ''' Current state. It persists between calls; AUTOMA_INIT, AUTOMA_SETSTS and PROCEDURECOMPLETE
    ''' overwrite it.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Scratch text for the page sign and the message boxes, shared by all states.
    ''' </summary>
    Private str As String
    Private i As Integer
    Private sngFilterWeight As Single

    ''' <summary>
    ''' Creates the title and the OK and ESC buttons and adds them to fMain hidden. Message flags
    ''' and the phase handling decide later which ones are shown.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer


        app_InitCtls(CTL.last - 1)

        'LBLTITLE
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Calibration_check)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        fMain.SuspendLayout()

        ' AGGIUNGO I CONTROLLI ALLA FORM
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Entry point for every event. The mode picks what intParam means: a new state, a key (a CTL
    ''' index) or an IO message with intOption. The message is decoded before the state loop, so the
    ''' loop sees the button visibility and intSts already updated for this call.
    ''' </summary>
    Public Sub wCalibrationCheck_Automa(Optional ByVal intMode As Integer = AUTOMA_CLEAR,
                                    Optional ByVal intParam As Integer = TYP_NULL,
                                    Optional ByVal intOption As Integer = TYP_NULL)
        ' -2 matches no STS value, so the first pass after a reset always logs the state.
        Static sttAppo As Integer = -2
        Dim blnResetPollTmr As Boolean
        Dim intPag As PAG = PAG.init
        Dim idMsgIdle As Integer = TYP_NULL
        Dim idMsgIo As IOMSG = TYP_NULL
        Dim idMsgOption As Integer = TYP_NULL
        Dim idMsgOptionHi As Integer = TYP_NULL

        Dim idFs As modIo.FSID

        If intMode = AUTOMA_INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA_SETSTS Then
            intSts = intParam
        End If

        If intMode = AUTOMA_SENDKEY Then
            idMsgIdle = intParam
        End If

        If intMode = AUTOMA_SENDMSG Then
            idMsgIo = intParam
            idMsgOption = intOption
        End If

        ' Refreshes the three pressure readouts on every call, whatever the mode.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(modIo.ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(modIo.ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(modIo.ADCVAL.P3_BOMBOLA, -999999)


        If idMsgIo > TYP_NULL Then
            If idMsgIo <> IOMSG.ORARIO1SEC Then
                io_DebugString("     !app MSG: " & idMsgIo.ToString, False)
            End If
        End If

        ' For these messages the option packs button flags in its upper 16 bits and an id in its
        ' lower 16. For example, &H30005 shows both ESC (&H20000) and OK (&H10000) and leaves
        ' idMsgOption = 5.
        If idMsgIo = IOMSG._ERROR Or idMsgIo = IOMSG._WARNING Or idMsgIo = IOMSG.FASE_START Then
            idMsgOptionHi = idMsgOption And &HFFFF0000
            idMsgOption = idMsgOption And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (idMsgOptionHi And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (idMsgOptionHi And &H10000) <> 0
        End If
        ' A new phase closes any progress bar, puts the phase text read from the IO layer into
        ' lblDbgString and blanks the debug readouts.
        If idMsgIo = IOMSG.FASE_START Then
            idFs = idMsgOption
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

            io_DebugString("       *app PHA: " & idFs.ToString, False)
            io_GetString(0, gstrMsgFromDll)  'fase
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."

            Select Case idFs
                Case modIo.FSID.CALIBRATION_CHECK_START

                    app_PageSign("CC0")

                    ' The start phase hides every control except the title, which also hides any
                    ' button shown by the flag bits above.
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True


                    intSts = STS.WAITPHASE
                Case Else
                    ' Unknown phases are signed with "?" and the phase number padded to three
                    ' characters with "?", for example "?7??" for phase 7. The phase name becomes
                    ' the title.
                    str = "?" & CStr(idFs).PadRight(3, "?"c)
                    app_PageSign(str)


                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = idFs.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        ' Stores the phase's total time for the "elapsed/total" readout and opens a progress bar
        ' with the option value as its limit.
        If idMsgIo = IOMSG.INTERVALTIME Then
            gstrTTime = CStr(idMsgOption)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, idMsgOption)
        End If
        If idMsgIo = IOMSG.ORARIO1SEC Then
            ' Ticks update the bar only while a bar is shown.
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = idMsgOption & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, idMsgOption, 100)
            End If
        End If

        'se richiesto torna alla pagina precedente
        If idMsgIo = IOMSG.PROCEDURECOMPLETE Then
            ' A program abort is recorded only when the user did not abort. LAYOUTFINALE uses the
            ' two flags to choose between the cancelled and completed messages.
            If idMsgOption = FSID.COMPLETED_ABORT AndAlso (gblnAbortUser = False) Then gblnAbortProc = True 'abortito da programma per qualche motivo

            ' Jumps straight to the summary, whatever state was current.
            intSts = STS.LAYOUTFINALE

        End If


        ' Runs the state handler once, and again only when a handler sets blnResetPollTmr. That
        ' lets init chain to LAYOUT and then STARTPROCEDURE within one call.
        Do
            blnResetPollTmr = False
            Application.DoEvents()
            If intSts <> sttAppo Then
                sttAppo = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If


            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)

                    blnResetPollTmr = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnResetPollTmr = True
                    intSts = STS.STARTPROCEDURE
                ' The state moves on before the procedure starts. This call ends here, and later
                ' calls wait for PROCEDURESTART.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.CALIBRATION_CHECK)
                Case STS.RUNPROCEDURE
                    If idMsgIo = IOMSG.PROCEDURESTART Then
                        ' Resets the global recovered-oil total when the procedure starts.
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE

                    ' Each warning or error id that is recognised gets its own box and waits for
                    ' the user. Ids that are not listed leave the page in WAITPHASE.
                    Select Case idMsgIo
                        Case IOMSG._WARNING
                            Select Case idMsgOption
                                Case FSID.CALIBRATION_CHECK_APPOGGIARE_RIFERIMANTO
                                    str = lng_Gets(IDS.Calibration_check) & vbLf _
                                                & lng_Gets(IDS.Appoggiare_il_peso_di_riferimento_sulla_bilancia) & vbLf _
                                                & lng_Gets(IDS.Premere_OK_per_eseguire_il_test) & vbLf _
                                                & lng_Gets(IDS.Premere_ESC_per_terminare)
                                    ' Reference-weight prompt: OK runs the test, ESC ends it, and
                                    ' the answer goes back as AD_USER 1 or 2.
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                    intSts = STS.EWID_WAITUSER

                                Case FSID.CALIBRATION_CHECK_COMPLETATA
                                    str = lng_Gets(IDS.Procedura_completata) & vbLf _
                                                & lng_Gets(IDS.Premere_OK_per_confermare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intSts = STS.EWID_WAITUSER

                            End Select
                        Case IOMSG._ERROR
                            Select Case idMsgOption
                                Case FSID.CALIBRATION_CHECK_RIFERIMENTO_ERRATO
                                    str = lng_Gets(IDS.Errore) & vbLf &
                                                lng_Gets(IDS.Errore_di_calibrazione) & " !"
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER
                                Case FSID.CALIBRATION_CHECK_RIFERIMENTO_RIFIUTATO
                                    str = lng_Gets(IDS.Errore) & vbLf &
                                                lng_Gets(IDS.Calibrazione_rifiutata) & " !"
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER
                            End Select
                    End Select


                Case STS.INPUT_USER
                    If idMsgIdle > TYP_NULL And idMsgIdle < 3 Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case idMsgIdle
                            Case CTL.BTNOK
                                gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                intSts = STS.WAITPHASE
                                Call io_SetValue(IOTODLL.AD_USER, 1)
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                            Case CTL.BTNESC
                                Call io_SetValue(IOTODLL.AD_USER, 2)
                        End Select

                    End If

                Case STS.EWID_WAITUSER
                    ' Accepts only keys with an index below 3, and only when that button is
                    ' visible, so a key for a hidden button is ignored.
                    If idMsgIdle > TYP_NULL And idMsgIdle < 3 Then
                        If gCtl.Ctl(idMsgIdle).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            ' The IO layer reads 1 as OK and 2 as ESC.
                            If idMsgIdle = CTL.BTNOK Then
                                Call io_SetValue(IOTODLL.AD_USER, 1)
                            Else
                                Call io_SetValue(IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE

                    ' Only OK is shown on the summary; ESC keeps its earlier visibility.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser = True Or gblnAbortProc = True Then
                        ' Names who cancelled the procedure, the user or the program.
                        str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    Else
                        str = lng_Gets(IDS.Procedura_completata)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If
                Case STS.WAITFINALE
                    If idMsgIdle > TYP_NULL And idMsgIdle < 3 Then
                        If gCtl.Ctl(idMsgIdle).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            ' Loops once more so that done runs in this call, with intPag already
                            ' set to the previous page.
                            blnResetPollTmr = True

                            intSts = STS.done
                            intPag = app_GotoPag(gPagp)
                        End If
                    End If


                Case STS.done
                    If blnResetPollTmr Then
                        io_DebugString("Aiuto: blnInterno settato!!", False)
                    End If
                    blnResetPollTmr = False
                    ' Hides the debug readouts that every call of this page keeps writing.
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    ' Returns the IO layer to idle before the next page starts.
                    io_GoProcedure(IOPROC.IDLE)
                    intSts = TYP_NULL
                    ' Clears the state and the log sentinel so that the next entry starts clean.
                    sttAppo = -2

                    app_StartPag(gPag, TYP_NULL, intPag)
            End Select

            If blnResetPollTmr = False Then Exit Do
            idMsgIdle = TYP_NULL
        Loop
    End Sub

    ''' <summary>
    ''' Indices of the page controls in gCtl.Ctl; last is the count used by the setup loops.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE = 0
        BTNESC = 1
        BTNOK = 2
        last = 3
    End Enum

    ''' <summary>
    ''' States of wCalibrationCheck_Automa. The value order is not the order of the run: a normal
    ''' run goes init, LAYOUT, STARTPROCEDURE, RUNPROCEDURE, then WAITPHASE and EWID_WAITUSER in
    ''' turn, then LAYOUTFINALE, WAITFINALE, done.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT = 1
        STARTPROCEDURE = 2
        RUNPROCEDURE = 3
        WAITPHASE = 4
        EWID_WAITUSER = 5
        INPUT_USER = 6
        LAYOUTFINALE = 7
        WAITFINALE = 8
        done = 9
    End Enum

End Module
