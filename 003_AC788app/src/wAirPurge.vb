' Drives the air purge screen as a state machine that moves one or more steps each time
' wAirPurge_Automa is called. Mode 1 restarts from init, mode 2 forces a state, mode 3 delivers a
' button payload, and mode 4 delivers an IO message with its option value. Init and layout build
' the controls through CtlSetup and then ask the IO layer to run the purge procedure. Phase, timer
' and completion messages then update the screen and state until done. In done, the screen is
' cleared, the IO layer is returned to idle and the next page is started.
Option Strict On
Option Explicit On
Option Infer Off

Module wAirPurge

#Region " Variables "

    ''' <summary>
    ''' Indexes into gCtl.Ctl; last is a count marker, so controls 0 to last-1 are created.
    ''' </summary>
    Private Enum CTL
        LBLMSG0 = 0
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Indexes into TextMessage, so the member order must match the array order.
    ''' </summary>
    Private Enum ID_TXT_MSG
        ESC = 0
        OK
        AIRPURGE
        last
    End Enum

    Private TextMessage() As String = {"Esc", "OK", "Air Purge"}

    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        AIRPURGE_DELAY
        AIRPURGE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Kept between calls so each call resumes from the state the previous call left.
    ''' </summary>
    Private intSts As STS

#End Region

#Region " Layout "

    ''' <summary>
    ''' Sets text and layout for the title label and the Esc/OK buttons, then adds all three to
    ''' fMain hidden; the automa shows them later per phase.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim I As Integer
        Dim idx As Integer

        ' CTL.last is 3, so this passes 2, the highest control index.
        app_InitCtls(CTL.last - 1)

        'MESSAGE
        idx = CType(CTL.LBLMSG0, Integer)
        gCtl.Ctl(idx).Text = TextMessage(ID_TXT_MSG.AIRPURGE)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, _
                            -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'BTN ESC
        idx = CType(CTL.BTNESC, Integer)
        gCtl.Ctl(idx).Text = TextMessage(ID_TXT_MSG.ESC)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, _
                            -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        'btn Ok
        idx = CType(CTL.BTNOK, Integer)
        gCtl.Ctl(idx).Text = TextMessage(ID_TXT_MSG.OK)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, _
                           -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        ' Suspending layout while adding the controls makes fMain lay them out once rather than
        ' once per Add.
        fMain.SuspendLayout()
        For I = 0 To CTL.last - 1
            gCtl.Ctl(I).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(I).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function

#End Region

#Region " Automa "

    Public Sub wAirPurge_Automa(Optional ByVal intMode As Integer = 0, _
                                Optional ByVal intParam As Integer = -1, _
                                Optional ByVal intOption As Integer = -1)
        Dim blnContinua As Boolean
        Dim idFse As modIo.FSID
        ' Starts at -2, which matches no state, so the first state reached is always logged; done
        ' resets it to -2 for the next run.
        Static intStsOld As Integer = CType(-2, Integer)
        Dim intPag As modApp.PAG
        Dim PayLoadMsg As Integer
        Dim CurMsgIo As Integer
        Dim OptMsgIo As Integer
        intPag = PAG.init

        'IMPOSTO I DEFAULT
        PayLoadMsg = -1
        CurMsgIo = -1
        OptMsgIo = -1

        'setto i parmetri
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = CType(intParam, STS)
        If intMode = 3 Then PayLoadMsg = intParam
        If intMode = 4 Then
            CurMsgIo = CType(intParam, IOMSG)
            OptMsgIo = intOption
        End If

        fMain.lblDbg.Text = modIo.Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = modIo.Io_strConvert(ADCVAL.B3_OLIOOUT, -999999, False)

        If CType(CurMsgIo, Integer) > -1 Then io_DebugString("     !app MSG: " & CType(CurMsgIo, IOMSG).ToString, False)
        If CurMsgIo = CType(IOMSG.FASE_START, Integer) Then
            idFse = CType(OptMsgIo, modIo.FSID)

            io_DebugString("       *app PHA: " & idFse.ToString, False)

            'LOADER BAR
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            ' Only these two phases change state; any other phase is just logged.
            Select Case idFse
                Case modIo.FSID.AIRPURGE_DELAY
                    modAppLayout.app_PageSign("A00")
                    intSts = STS.AIRPURGE_DELAY
                    ' During the delay phase the buttons are hidden and only the waiting message
                    ' is shown.
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Attesa_spurgo_aria)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

                Case modIo.FSID.AIRPURGE
                    modAppLayout.app_PageSign("A01")
                    intSts = STS.AIRPURGE
            End Select
        End If

        '***BUILD TIME****************************
        If CurMsgIo = CType(IOMSG.INTERVALTIME, Integer) Then
            ' The option holds the total time, kept as text for the "elapsed/total" label, for
            ' example "30/120".
            gstrTTime = CStr(OptMsgIo)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, OptMsgIo)
        End If

        '***RUN TIME****************************
        If CurMsgIo = CType(IOMSG.ORARIO1SEC, Integer) Then
            'View
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = OptMsgIo & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, OptMsgIo, 100)
            End If
        End If

        ' An option of 2 marks an abort; if the user did not request it, it is recorded as a
        ' procedure abort. Because intSts is set before the Select below, done runs in this same
        ' call.
        If CurMsgIo = CType(IOMSG.PROCEDURECOMPLETE, Integer) Then
            If OptMsgIo = 2 Then
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            intSts = STS.done
            intPag = app_GotoPag(gPagp)
        End If

' States that set blnContinua loop back here in the same call, so init, layout and start run back
' to back on one call.
Re_Enter:
        blnContinua = False
        ' Lets pending UI events run before each pass of the state machine.
        Application.DoEvents()
        '************************************
        'INIZIALIZZATORE AUTOMA
        '************************************
        If CType(intSts, Integer) <> intStsOld Then
            intStsOld = CType(intSts, Integer)
            io_DebugString("   #app STS: " & intSts.ToString, False)
        End If

        Select Case intSts
            Case STS.init
                app_TogliControlli(fMain, False)
                blnContinua = True
                intSts = STS.LAYOUT

                '************************************
                'DRAW LAYOUT
                '************************************
            Case STS.LAYOUT
                CtlSetup()

                gblnOnChangePag = False
                blnContinua = True
                intSts = STS.STARTPROCEDURE

                '**************************************
                'START PROCEDURA SPURGO ARIA
                '**************************************
            Case STS.STARTPROCEDURE
                ' The state is advanced before starting the procedure, and blnContinua stays
                ' False, so the next call waits for PROCEDURESTART.
                intSts = STS.RUNPROCEDURE
                modIo.io_GoProcedure(IOPROC.AIRPURGE, 0)


                '**************************************
                'wait start Procedura Spurgo Aria
                '**************************************
            Case STS.RUNPROCEDURE
                ' Any other message is ignored here. The oil recovered counter is reset when the
                ' procedure reports its start.
                If CurMsgIo = CType(IOMSG.PROCEDURESTART, Integer) Then
                    wScaricoOlio.gsngOlioRecuperato = 0
                    intSts = STS.WAITPHASE
                End If

                '**************************************
                'WAIT PHASE IN PROGRESS
                '**************************************
            Case STS.WAITPHASE


            Case STS.AIRPURGE_DELAY
                ' A payload of 2 sends 1 to AD_USER, and a payload of 1 sends 2; other payloads
                ' are ignored. The state stays put until PROCEDURECOMPLETE moves it to done.
                Select Case PayLoadMsg
                    Case 2
                        io_SetValue(modIo.IOTODLL.AD_USER, 1)
                    Case 1
                        io_SetValue(modIo.IOTODLL.AD_USER, 2)
                End Select

            Case STS.AIRPURGE
                Select Case PayLoadMsg
                    Case 2
                        io_SetValue(modIo.IOTODLL.AD_USER, 1)
                    Case 1
                        io_SetValue(modIo.IOTODLL.AD_USER, 2)
                End Select
                '**************************************
                'LAYOUT FINALE
                '**************************************
            Case STS.LAYOUTFINALE
                ' Advances without continuing, so the final wait starts on the next call.
                intSts = STS.WAITFINALE

                '**************************************
                'ATTE FINALE
                '**************************************
            Case STS.WAITFINALE
                ' Any button payload of 0 or more ends the final wait.
                If PayLoadMsg > -1 Then
                    blnContinua = True
                    intSts = STS.done
                    intPag = app_GotoPag(gPagp)
                End If

                '**************************************
                'DONE
                '**************************************
            Case STS.done

                If blnContinua Then
                    io_DebugString("Aiuto: blnInterno settato!!", False)
                End If
                blnContinua = False

                'PULIZIA 'Messaggi:
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False

                If gblnMsgBoxView Then
                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                End If
                If gblnPrgBarView Then
                    app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                End If

                modIo.io_GoProcedure(IOPROC.IDLE, 0)
                ' -1 matches no case, so later calls do nothing until mode 1 or 2 sets a state
                ' again.
                intSts = CType(-1, STS)

                intStsOld = CType(-2, Integer)

                ' intPag is still PAG.init unless PROCEDURECOMPLETE or WAITFINALE computed it from
                ' gPagp.
                app_StartPag(CType(gPag, Integer), -1, CType(intPag, Integer))
        End Select

        If blnContinua Then
            ' Clears the payload before looping so one button press is not handled again by the
            ' next state.
            PayLoadMsg = -1
            GoTo Re_Enter
        End If
    End Sub

#End Region

End Module
