''' <summary>
''' Drives the oil-drain screen as a state machine with one entry point, wScaricoOlio_Automa, which
''' the caller uses to initialise, force a state, report a button click or deliver an IO message.
''' Each call first reacts to the message (button flags, phase start, timing, completion), then runs
''' a loop that executes the current state and repeats only while a state asks for an immediate
''' follow-up. The states run from building three hidden controls and starting the IO drain
''' procedure, through phase waits and user confirmations, to a final result box and a jump to the
''' page in gPagp. intSts keeps the state between calls, and gsngOlioRecuperato carries the
''' recovered amount out.
''' </summary>
Module wScaricoOlio

    ''' <summary>
    ''' Recovered oil amount: reset to 0 when the procedure starts, taken from gauDat(1).s on
    ''' completion and shown in the completion box.
    ''' </summary>
    Public gsngOlioRecuperato As Single = 0
    ''' <summary>
    ''' Current state, kept between calls; done sets it to -1, and then no Case matches until a call
    ''' with mode 1 or 2 sets it again.
    ''' </summary>
    Private intSts As STS
    Private sngRecuperabile As Single
    Private sngDaRecuperare As Single
    Private sngBase As Single
    Private iomReplaceFilter As modIo.IOMSG
    Private sngRefFiltered As Single
    Private sngRefToChangeFilter As Single
    Private sng As Single
    Private str As String

    ''' <summary>
    ''' Indices into gCtl.Ctl; last is one past the highest index and bounds both the setup loop and
    ''' the button range checks.
    ''' </summary>
    Private Enum CTL
        LBLMSG0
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
        CHKBOTT
        CHKBOTT_MSGBOX
        CHKBOTT_MSGBOX_WAITUSER
        DRAIN_MSGBOX
        DRAIN_MSGBOX_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Fills in the title label and the two buttons, then adds all three to fMain hidden; later IO
    ''' message flags and the final states decide which ones become visible.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        app_InitCtls(CTL.last - 1)

        'LBL Title
        i = CTL.LBLMSG0
        gCtl.Ctl(i).Text = lng_Gets(IDS.Scarico_olio)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, , , BTNHORMAP.last, CODCOLOR.BLACK)
        'BTN ESC
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)
        'BTN OK
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)


        ' Layout is suspended while the controls are added so the form does not re-layout once per
        ' control.
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' intMode decides how intParam and intOption are read: 1 restarts from init, 2 forces intParam
    ''' as the state, 3 takes intParam as a clicked CTL index, 4 takes intParam as an IOMSG and
    ''' intOption as its value. Any other mode runs the current state with no message and no click.
    ''' </summary>
    Public Sub wScaricoOlio_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the debug log; -2 matches no state, so the first pass always logs.
        Static it As Integer = -2

        Dim blnInterno As Boolean
        Dim iom As modIo.IOMSG
        Dim fsid As modIo.FSID
        Dim int1 As Integer
        Dim int2 As Integer
        Dim p As PAG = PAG.init
        Dim intButton As Integer = -1

        ' -1 means no message, no value and no click, so none of the message checks or state tests
        ' below fire.
        iom = -1
        int1 = -1
        int2 = -1

        'INIT
        If intMode = 1 Then
            intSts = STS.init
        End If
        'CALL AUTOMA
        If intMode = 2 Then
            intSts = intParam
        End If
        'BTN CLICK
        If intMode = 3 Then
            intButton = intParam
        End If
        'IO MSG
        If intMode = 4 Then
            iom = intParam
            int1 = intOption
        End If


        'Debug
        fMain.lblDbg.Text = modIo.Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = modIo.Io_strConvert(ADCVAL.B3_OLIOOUT, -999999)

        'enable ctl abilitati
        If iom > -1 Then
            io_DebugString("     !app MSG: " & iom.ToString)
        End If
        ' For errors and warnings the value packs button flags in the high word and a code in the
        ' low word. For example, &H30004 gives code 4 with ESC (&H20000) and OK (&H10000) both
        ' shown.
        If iom = modIo.IOMSG._ERROR Or iom = modIo.IOMSG._WARNING Then
            int2 = int1 And &HFFFF0000
            int1 = int1 And &HFFFF&
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (int2 And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (int2 And &H10000)
        End If

        'Gestione fasi
        If iom = modIo.IOMSG.FASE_START Then
            fsid = int1
            io_DebugString("       *app PHA: " & fsid.ToString)
            ' Only the bottle-check phase changes the screen; other phase ids are only logged.
            Select Case fsid
                Case modIo.FSID.DRAIN_OIL_CHKBOTT
                    app_PageSign("D01")
                    If gblnPrgBarView Then
                        app_ProgressBar(, PROGRESSTYP.SETUP, , 100)
                    End If

                    intSts = STS.CHKBOTT
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Scarico_olio) & "..."
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

            End Select
        End If

        '3. Conto tempo di scarico olio
        If iom = IOMSG.INTERVALTIME Then
            ' The total is kept as text so the per-second update can show elapsed/total; int1 is
            ' also passed on to the progress bar.
            gstrTTime = CStr(int1)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, , 0, int1)
        End If
        'aggiorno animazione
        If iom = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(int1) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, int1, 100)
            End If
        End If

        '4. Fase terminata: prepara id fase successiva
        If iom = modIo.IOMSG.PROCEDURECOMPLETE Then
            gsngOlioRecuperato = gauDat(1).s
            ' Result 2 counts as a program failure only when the user did not abort, so
            ' LAYOUTFINALE names the right cause.
            If int1 = 2 AndAlso (Not gblnAbortUser) Then 'Se c'è l'esito errore e non è un abort dell'utente voglio mostrare un messaggio
                gblnAbortProc = True
            End If


            ' When returning to R00 the result box is skipped: the state becomes done, and the
            ' loop below runs it in this same call.
            If gPagp = PAG.R00 Then
                intSts = STS.done
                p = app_GotoPag(gPagp)
            Else
                intSts = STS.LAYOUTFINALE
            End If
        End If


        ' Each pass runs one state. A state that sets blnInterno forces another pass in this call,
        ' and because iom is not cleared, the next state still sees the same message. intButton is
        ' cleared after the first pass so each click is used once.
        Do
            blnInterno = False

            System.Windows.Forms.Application.DoEvents()

            If intSts <> it Then
                it = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    blnInterno = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False

                    blnInterno = True
                    intSts = STS.STARTPROCEDURE

                ' The state moves on before the procedure is launched and the loop then exits, so
                ' the PROCEDURESTART reply is handled by a later call.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.SCARICOOLIO)


                Case STS.RUNPROCEDURE
                    'wait answer
                    If iom = modIo.IOMSG.PROCEDURESTART Then
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                ' Only error 4 and warning 3 open a message box; any other code leaves the state
                ' unchanged.
                Case STS.WAITPHASE
                    Select Case iom
                        Case modIo.IOMSG._ERROR
                            Select Case int1
                                Case 4
                                    intSts = STS.DRAIN_MSGBOX
                                    blnInterno = True
                            End Select
                        Case modIo.IOMSG._WARNING
                            Select Case int1
                                Case 3
                                    intSts = STS.CHKBOTT_MSGBOX
                                    blnInterno = True
                            End Select
                    End Select

                ' Entered when the bottle-check phase starts; unlike WAITPHASE it reacts only to
                ' warning 3.
                Case STS.CHKBOTT
                    'wait answer
                    Select Case iom
                        Case modIo.IOMSG._WARNING
                            Select Case int1
                                Case 3
                                    intSts = STS.CHKBOTT_MSGBOX
                                    blnInterno = True
                            End Select
                    End Select

                ' Shows the box and exits; the answer arrives in a later button call, which
                ' CHKBOTT_MSGBOX_WAITUSER handles.
                Case STS.CHKBOTT_MSGBOX
                    str = lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & _
                            lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.CHKBOTT_MSGBOX_WAITUSER
                Case STS.CHKBOTT_MSGBOX_WAITUSER
                    ' A click counts only if its index is a real control and that button is
                    ' visible, which means the last error or warning flags enabled it. OK is sent
                    ' to AD_USER as 1 and ESC as 2. Both buttons are then hidden until the next
                    ' message enables them again.
                    If intButton > -1 And intButton < CTL.last Then
                        If gCtl.Ctl(intButton).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case intButton
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.DRAIN_MSGBOX
                    str = lng_Gets(IDS.Errore_scarico_olio_2)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.DRAIN_MSGBOX_WAITUSER
                ' Same handshake as CHKBOTT_MSGBOX_WAITUSER: the choice goes to AD_USER and the
                ' state returns to WAITPHASE.
                Case STS.DRAIN_MSGBOX_WAITUSER
                    If intButton > -1 And intButton < CTL.last Then
                        If gCtl.Ctl(intButton).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case intButton
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' WAITFINALE is set first, so every branch that only shows a box leaves the
                ' machine waiting for a button.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    If gblnAbortUser Or gblnAbortProc Then
                        ' Only with vehicle data selected and outside an Asanet procedure does the
                        ' failure box ask about clearing the data, with ESC as no and OK as yes,
                        ' so both buttons are shown.
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not (gblnAsanetProcedure) Then
                            str = lng_Gets(IDS.Scarico_fallito) & vbLf & "(" & _
                                IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & vbLf & _
                                lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        Else
                            str = lng_Gets(IDS.Scarico_fallito) & vbLf & "(" & _
                                    IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        End If
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)

                    Else
                        ' Success from MENURRR shows the recovered amount with only ESC visible;
                        ' any other page goes straight to done with no box.
                        If gPagp = PAG.MENURRR Then
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            str = lng_Gets(IDS.Scarico_completato) & vbLf & _
                            app_ValVideo(DIMENSION.CAPACITA, gsngOlioRecuperato)
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                        Else
                            blnInterno = True
                            intSts = STS.done
                            p = app_GotoPag(gPagp)
                        End If
                    End If
                Case STS.WAITFINALE
                    ' Any click ends the screen, and here no visibility check is made. OK while
                    ' vehicle data is selected clears both selection flags, which is the yes
                    ' answer to the clear-data question.
                    If intButton > -1 Then
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            Select Case intButton
                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False : gblnDbPersonalSelected = False
                            End Select
                        End If

                        blnInterno = True
                        intSts = STS.done
                        p = app_GotoPag(gPagp)
                    End If

                Case STS.done
                    ' Reaching done through a chained pass is logged; blnInterno is then cleared
                    ' so the loop exits after this pass.
                    If blnInterno Then
                        io_DebugString("Aiuto: blnInterno settato!!")
                    End If
                    blnInterno = False

                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP)
                    End If

                    ' The IO side is returned to idle before the next page starts.
                    io_GoProcedure(modIo.IOPROC.IDLE)

                    ' -1 matches no state, so later calls do nothing until mode 1 or 2; resetting
                    ' it to -2 makes the next state change get logged.
                    intSts = -1
                    it = -2

                    ' p is the page returned by app_GotoPag in this call; it stays PAG.init if
                    ' done was forced through mode 2.
                    app_StartPag(gPag, , p)

            End Select

            If Not blnInterno Then
                Exit Do
            End If
            intButton = -1
        Loop
    End Sub

End Module
