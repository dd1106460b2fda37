''' <summary>
''' Runs the tank tare setting page as a state machine that is called again for every event. Each
''' call passes a mode that resets the state, forces a state, delivers a button press or delivers an
''' IO message with its option. The states go in order: build the controls, start the SETTANK_TARE
''' procedure, wait for phase messages, let the user enter a tare or answer a prompt, then show the
''' final result and return to the previous page. The module-level fields keep intSts, the scratch
''' string and the entered tare between calls.
''' </summary>
Module wSetTankTare
    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        EWID_WAITUSER
        INPUT_USER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    'Controlli della pagina
    Private Enum CTL
        LBLTITLE = 0
        TXTTARE
        LBTARE
        LBUNIT
        BTNESC
        BTNOK
        last
    End Enum
    Dim intSts As STS
    Dim str As String
    Dim i As Integer
    ''' <summary>
    ''' Holds -1 while the typed text is invalid, and the tare value once the text parses.
    ''' </summary>
    Dim sngTankTare As Single

    ''' <summary>
    ''' Creates all page controls hidden and adds them to fMain; the FASE_START phases decide later
    ''' which ones become visible.
    ''' </summary>
    Private Function CtlSetup() As Integer
        app_InitCtls(CTL.last - 1)

        Dim idx As Integer

        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Settagio_tara_bombola_refrigerante)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, , , BTNHORMAP.last)

        idx = CTL.LBTARE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Tara)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DESMINI, 10, 310, 230)

        idx = CTL.TXTTARE
        ' This initial text is replaced when the SET_TANK_TARE_INPUT phase fills the field from
        ' gauDat(0).s.
        gCtl.Ctl(idx).Text = app_ValVideo(DIMENSION.PESOK, 14)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, 110, 110, 100, -1, , , 10)
        ' The text box accepts any text; the numeric check is done only when OK is pressed.
        CType(gCtl.Ctl(idx).ctl, clsTxtMobile).IsNumeric = False
        idx = CTL.LBUNIT
        gCtl.Ctl(idx).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.UDMMINI, 220, 110, 30)

        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
        ' Layout is suspended so all controls are added in one batch, and ResumeLayout(False) does
        ' not force an immediate layout pass.
        fMain.SuspendLayout()
        For idx = 0 To CTL.last - 1
            gCtl.Ctl(idx).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(idx).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function
    Public Sub wSetTankTare_Automa(Optional ByVal intMode As Integer = 0, _
                                   Optional ByVal intParam As Integer = -1, _
                                   Optional ByVal intOption As Integer = -1)


        Dim PagSw As PAG = PAG.init

        ' Starts at -2 so the first state is always logged, and is set back to -2 in done.
        Static CtlStsOld As Integer = -2
        Dim F_InterfaceChanged As Boolean
        Dim BtnHor As Integer = -1
        Dim ioMessage As IOMSG = -1
        Dim opt As Integer = -1
        Dim Ctlr As Integer = -1
        Dim PhaseID As FSID
        ' Mode 1 restarts the page, 2 forces the state given in intParam, 3 passes a button index,
        ' and 4 passes an IO message with its option word.
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            BtnHor = intParam
        End If


        If intMode = 4 Then
            ioMessage = intParam
            opt = intOption
        End If

        ' The debug labels are refreshed on every call, whatever the mode.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)


        If ioMessage > -1 Then
            ' The once-per-second clock message is left out of the debug log.
            If ioMessage <> IOMSG.ORARIO1SEC Then
                io_DebugString("     !app MSG: " & ioMessage.ToString)
            End If
        End If
        ' For these messages the high 16 bits of opt are button flags and the low 16 bits are the
        ' code; for example &H30028 gives Ctlr &H30000, which shows ESC (&H20000) and OK
        ' (&H10000), and code 40.
        If ioMessage = IOMSG._ERROR Or ioMessage = IOMSG._WARNING Or ioMessage = IOMSG.FASE_START Then
            Ctlr = (opt And &HFFFF0000)
            opt = opt And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = Ctlr And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = Ctlr And &H10000
        End If
        ' A FASE_START message sets up the page for the new phase before the state switch below
        ' runs.
        If ioMessage = IOMSG.FASE_START Then

            PhaseID = CType(opt, FSID)
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            io_DebugString("       *app PHA: " & PhaseID.ToString)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."

            Select Case PhaseID

                Case FSID.SET_TANK_TARE_START
                    app_PageSign("TT0")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    intSts = STS.WAITPHASE
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.SET_TANK_TARE_INPUT
                    app_PageSign("TT1")
                    ' The stored tare is shown in the weight dimension chosen by gidMetrica.
                    gCtl.Ctl(CTL.TXTTARE).ctl.Text = app_ValVideo(IIf(gidMetrica = GMETRICA.EN, DIMENSION.PESOK, DIMENSION.PESO), gauDat(0).s)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBTARE).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTTARE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBUNIT).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTTARE).ctl.Focus()
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    intSts = STS.INPUT_USER

                Case Else
                    ' An unknown phase gets a signature made from its number, for example phase 7
                    ' gives "?7??".
                    str = "?" & CStr(CInt(PhaseID)).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = PhaseID.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If
        If ioMessage = IOMSG.INTERVALTIME Then
            ' Saves the total time so each ORARIO1SEC message can show "elapsed/total".
            gstrTTime = CStr(opt)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, opt)
        End If
        If ioMessage = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(opt) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, opt, 100)
            End If
        End If

        If ioMessage = IOMSG.PROCEDURECOMPLETE Then
            ' Completion code 2 counts as a program abort, unless the user has already aborted.
            If opt = 2 Then
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE

        End If




' The state switch runs again from here whenever a step sets F_InterfaceChanged.
DO_CASE:

        F_InterfaceChanged = False
        Application.DoEvents()


        ' Logs the state only when it differs from the last one logged.
        If CtlStsOld <> intSts Then
            CtlStsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If
        Select Case intSts

            ' Init and LAYOUT set F_InterfaceChanged, so one mode 1 call goes straight through to
            ' STARTPROCEDURE and starts the procedure.
            Case STS.init
                app_TogliControlli(fMain)
                F_InterfaceChanged = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                intSts = STS.STARTPROCEDURE
                CtlSetup()
                gblnOnChangePag = False
                F_InterfaceChanged = True

            Case STS.STARTPROCEDURE
                intSts = STS.RUNPROCEDURE
                io_GoProcedure(IOPROC.SETTANK_TARE, 0)

            Case STS.RUNPROCEDURE
                ' Only PROCEDURESTART moves on to WAITPHASE; any other message leaves the state as
                ' it is.
                If ioMessage = IOMSG.PROCEDURESTART Then
                    gsngOlioRecuperato = 0
                    intSts = STS.WAITPHASE
                End If


            Case STS.WAITPHASE
                ' Only warning codes 40 and 41 open a prompt and wait for the user; other messages
                ' are ignored here.
                Select Case ioMessage
                    Case IOMSG._WARNING
                        Select Case opt
                            'case 40 modalita automatica verificare tara pressa con bombola olio vuota, quindi premere avanti, altrimenti annullare lo scarico
                            Case 40
                                str = lng_Gets(IDS.Modalita_automatica) & "?"
                                app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                intSts = STS.EWID_WAITUSER

                            Case 41
                                str = lng_Gets(IDS.Modalita_automatica) & "!" & vbLf & lng_Gets(IDS.Controllare_che_non_ci_sia_refrigerante_nella_bombola)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER

                        End Select

                End Select

            Case STS.INPUT_USER
                Select Case BtnHor
                    ' Any button hides OK and ESC first, so a second press cannot be handled while
                    ' the entry is being processed.
                    Case 0 To CTL.last - 1
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case BtnHor
                            Case CTL.BTNOK
                                gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                intSts = STS.WAITPHASE

                                sngTankTare = -1

                                str = gCtl.Ctl(CTL.TXTTARE).ctl.Text
                                ' If the text is not numeric the tare stays -1; for example "abc"
                                ' leads to the Dati_errati alarm, the buttons come back and the
                                ' state returns to INPUT_USER.
                                If app_IsNumericString(str) Then
                                    ' Assigning the string to the Single converts the text to a
                                    ' number.
                                    sngTankTare = str
                                    '090409
                                    If gidMetrica = GMETRICA.EN Then
                                        ' An EN entry is converted to EU, so gauDat(0).s always
                                        ' receives the EU value.
                                        sngTankTare = app_ValConvert(sngTankTare, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)
                                    End If
                                End If
                                If (sngTankTare > -1) Then
                                    gauDat(0).s = sngTankTare
                                    ' AD_USER 1 confirms to the procedure; 2, sent by ESC,
                                    ' cancels.
                                    io_SetValue(IOTODLL.AD_USER, 1)

                                Else

                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati), 1000)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    gCtl.Ctl(CTL.TXTTARE).ctl.Focus()
                                    intSts = STS.INPUT_USER

                                End If


                            ' After ESC the state stays INPUT_USER with the buttons hidden, until
                            ' the next phase or completion message changes it.
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)


                        End Select
                End Select

            Case STS.EWID_WAITUSER
                Select Case BtnHor
                    Case 0 To CTL.last - 1
                        ' A press counts only if that button is visible, so presses on hidden
                        ' buttons are ignored.
                        If gCtl.Ctl(BtnHor).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox()
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            If BtnHor = CTL.BTNOK Then
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Else
                                io_SetValue(IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                End Select

            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE
                ' Only OK is shown on the final page; pressing it closes the result message.
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                ' The abort message says whether the user or the program aborted, with the user
                ' flag checked first.
                If gblnAbortUser Or gblnAbortProc Then
                    str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                        "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    str = lng_Gets(IDS.Procedura_completata)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                End If

            Case STS.WAITFINALE
                Select Case BtnHor
                    Case 0 To CTL.last - 1
                        If gCtl.Ctl(BtnHor).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox()
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            ' Setting the flag runs done in the same call.
                            F_InterfaceChanged = True
                            intSts = STS.done
                            ' The page result is kept in PagSw and passed to app_StartPag in done.
                            PagSw = app_GotoPag(gPagp)
                        End If
                End Select

            Case STS.done
                If F_InterfaceChanged Then
                    io_DebugString("Aiuto: blnInterno settato!!")
                End If
                F_InterfaceChanged = False

                ' Cleanup hides the debug labels, closes any open message box or progress bar and
                ' puts the procedure back to IDLE.
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False
                If gblnMsgBoxView Then app_MsgBox()
                If gblnPrgBarView Then app_ProgressBar()
                io_GoProcedure(IOPROC.IDLE, 0)
                ' A state of -1 matches no case, so later calls do nothing until a mode 1 call
                ' resets the page.
                intSts = -1 : CtlStsOld = -2
                app_StartPag(gPag, -1, PagSw)
        End Select

        If F_InterfaceChanged = True Then
            ' BtnHor is cleared so that the same press is not handled again by the next state in
            ' the loop.
            BtnHor = -1
            GoTo DO_CASE
        End If
    End Sub
End Module
