' Runs the IO library's pressure-test procedure as a page through wTestPressioni_Automa, which is
' called repeatedly. Mode 1 restarts, 2 forces a state, 3 delivers a pressed control index and 4
' delivers an IO message with its option word. Each call first handles the message, which may show
' a phase text, a warning box or the progress bar, and may move the state to WAITUSER or
' LAYOUTFINALE. Only then does it run the state loop. The loop builds the page with CtlSetup and
' starts IOPROC.TESTPRESSIONI. It then sends the user's OK or ESC answers back with io_SetValue,
' and after completion keeps a final message up until a visible control is pressed. Cleanup sets
' the IO layer to idle and starts the page returned by app_GotoPag.
Option Explicit On


Imports System.Math


Module wTestPressioni
    ' The user's answers sent to the library (AD_USER_*).
    Private Enum USERINPUT
        click_ok = AD_USER_OK
        click_esc = AD_USER_ESC
    End Enum

    ''' <summary>
    ''' The message handling before the loop can set WAITUSER or LAYOUTFINALE from any state.
    ''' WAITPHASE has no action of its own and is left only through a message or mode 2.
    ''' </summary>
    Private Enum STS
        init
            LAYOUT
            STARTPROCEDURE
            RUNPROCEDURE
            WAITPHASE
            WAITUSER
            TESTPRESSIONI
            LAYOUTFINALE
            WAITFINALE
                done
            End Enum
    Dim intSts As STS
    ''' <summary>
    ''' Text buffer for message box contents, reused by the warning and final messages.
    ''' </summary>
    Dim str As String

    Dim i As Integer
    Dim sngLimRef As Single
    Dim sng As Single

    ''' <summary>
    ''' CTL.last - 1 = 3 is the highest real index. WAITUSER and WAITFINALE also compare against
    ''' last to reject out-of-range control indices.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum

    Private Function CtlSetup() As Integer
        ' *******************************************************
        ' SUMMARY:  RETURN CTL NUMBER OR RELEVANT FUNCTION/SUB
        ' *******************************************************
        Dim i As Integer

        'RESET E INIZIALIZZ. CONTROLLI VISIBILI
        app_InitCtls(CTL.last - 1)

        ' *******************************************************
        ' LBL TITOLO
        ' *******************************************************
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_pressioni)
        ' Only the title is visible when CtlSetup ends. The message label and the buttons are
        ' shown later by phase handling and by the flags word.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        ' *******************************************************
        ' LBL MSG VALUE
        ' *******************************************************
        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 80, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        ' *******************************************************
        ' BTN ESC
        ' *******************************************************
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        ' *******************************************************
        ' BTN OK
        ' *******************************************************
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        With fMain
            'SUSPEND E RESUME PER EVITARE TEMPI MORTI DI LAYOUT
            .SuspendLayout()

            ' All four controls are added hidden, and the title is then shown alone before layout
            ' resumes.
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next

            gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            .ResumeLayout(False)
        End With
    End Function

    ''' <summary>
    ''' intOption matters only with mode 4, where it carries the option word of the message.
    ''' </summary>
    Sub wTestPressioni_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' *******************************************************
        ' SUMMARY: AUTOMA A STATI FINITI
        ' *******************************************************
        Static intSts_EV_Last As Integer = -2
        Dim blnEvOn As Boolean

        ' ************************
        ' variabili IO
        ' ************************
        Dim pagpX As PAG = PAG.init
        Dim intIoProcIdX As Integer = -1
        Dim intIoMsgX As IOMSG = -1
        Dim intIoMsg_OptA As Integer = -1
        Dim intIoMsg_optB As Integer = -1
        Dim fsx As FSID
        ' ************************

        '
        ' IO
        '
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = CType(intParam, STS)
        If intMode = 3 Then intIoProcIdX = intParam
        If intMode = 4 Then intIoMsgX = CType(intParam, IOMSG) : intIoMsg_OptA = intOption

        ' debug
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999.0F, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999.0F, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999.0F, False)

        If intIoMsgX > -1 AndAlso intIoMsgX <> IOMSG.ORARIO1SEC Then
        End If

        ' Worked example: an option of &H3000A gives optB = &H30000 and OptA = 10. Both ESC
        ' (&H20000) and OK (&H10000) become visible, and 10 is the phase or warning code.
        ' &HFFFF0000 is an Integer literal with only the upper 16 bits set.
        If intIoMsgX = IOMSG._ERROR Or intIoMsgX = IOMSG._WARNING Or intIoMsgX = IOMSG.FASE_START Then
            intIoMsg_optB = intIoMsg_OptA And &HFFFF0000
            intIoMsg_OptA = intIoMsg_OptA And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = CBool(intIoMsg_optB And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = CBool(intIoMsg_optB And &H10000)
        End If

        If intIoMsgX = IOMSG.FASE_START Then
            fsx = CType(intIoMsg_OptA, FSID)
            ' Closes a running progress bar when a new phase starts; a later INTERVALTIME opens it
            ' again.
            If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            io_DebugString("       *app PHA: " & fsx.ToString, False)

            ' The library's text for the phase is read into gstrMsgFromDll and shown on a debug
            ' label.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            ' debug
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."

            ' Every listed phase except FSID.TESTPRESSIONI moves to WAITUSER, while during the
            ' test itself the state is left as it was. Unlisted phases only change the debug
            ' labels.
            Select Case fsx
                Case FSID.TESTPRESSIONI_MSG1
                    Call app_PageSign("P01")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Collegare_i_tubi_di_servizio_alla_vettura_ed_aprire_i_rispettivi_rubunetti) & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER
                Case FSID.TESTPRESSIONI_MSG2
                    Call app_PageSign("P02")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Accendere_il_sistema_ac_della_vettura_ed_eseguire_il_test_delle_pressioni)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER
                Case FSID.TESTPRESSIONI_MSG3
                    Call app_PageSign("P03")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Al_termine_del_test_chiudere_il_rubinetto_del_tubo_di_servizio_di_alta_pressione) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER
                Case FSID.TESTPRESSIONI
                    Call app_PageSign("P04")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_pressioni_in_corso) & "..."
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                Case FSID.CARICA_HOSE_EQUAL
                    Call app_PageSign("P05")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Equalizzazione_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER
                Case FSID.CARICA_HOSE_CLEAR
                    Call app_PageSign("P06")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER
            End Select
        End If

        ' Runs whatever the mode, but only mode 4 sets intIoMsgX above -1.
        Select Case intIoMsgX

            Case IOMSG._WARNING
                ' Only warning codes 24, 25 and 27 produce a box and wait for the user; other
                ' codes are ignored here.
                Select Case intIoMsg_OptA
                    Case 24 ' chiudere hp
                        str = lng_Gets(IDS.Chiudere_tubo_HP) & vbLf & lng_Gets(IDS.Accendere_l_impianto_AC_al_massimo)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITUSER
                    Case 25 ' chiudere lp
                        str = lng_Gets(IDS.Chiudere_tubo_LP) & vbLf & lng_Gets(IDS.Spegnere_l_impianto_AC) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITUSER
                    Case 27 ' scollegare hp lp
                        str = lng_Gets(IDS.Scollegare_tubi_HP_LP) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITUSER
                End Select
            Case IOMSG.INTERVALTIME
                ' The total time is kept as text for the "elapsed/total" debug label and also sets
                ' the progress bar range.
                gstrTTime = CStr(intIoMsg_OptA)
                fMain.lblDbg2.Text = gstrTTime
                Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intIoMsg_OptA)
            Case IOMSG.ORARIO1SEC
                ' Updates only while a bar is shown, that is, after INTERVALTIME and before the
                ' next phase start or cleanup.
                If gblnPrgBarView Then
                    fMain.lblDbg2.Text = CStr(intIoMsg_OptA) & "/" & gstrTTime
                    Call app_ProgressBar(True, PROGRESSTYP.VALUE, intIoMsg_OptA, 100)
                End If
            Case IOMSG.DATVALUECHANGED

            Case IOMSG.PROCEDURECOMPLETE
                ' Completion codes 2 and 3 count as a program abort unless the user already
                ' aborted. Code 3 later selects the high-pressure error text.
                If intIoMsg_OptA = 2 Or intIoMsg_OptA = 3 Then
                    If gblnAbortUser = False Then
                        gblnAbortProc = True
                        gblnAbortProcId = intIoMsg_OptA
                    End If
                End If
                ' Every completion, normal or aborted, leads to the final message.
                intSts = STS.LAYOUTFINALE
        End Select

        '
        ' LOOP EVENTI
        '
        Do
            ' The loop repeats only when a state sets blnEvOn, so init and LAYOUT run through to
            ' STARTPROCEDURE within one call.
            blnEvOn = False
            Application.DoEvents()

            If intSts <> intSts_EV_Last Then
                intSts_EV_Last = intSts
            End If

            Select Case intSts
                '**************************************************************************
                '   INIZIALIZZAZIONI
                '**************************************************************************
                ' =======================================================================
                ' seq. INIT
                ' =======================================================================
            Case STS.init

                app_TogliControlli(fMain, False)
                blnEvOn = True
                intSts = STS.LAYOUT

                ' ------------------------------------------------------
            Case STS.LAYOUT


                Call CtlSetup()

                gblnOnChangePag = False
                blnEvOn = True
                intSts = STS.STARTPROCEDURE


            Case STS.STARTPROCEDURE

                ' The state moves on before the procedure starts. blnEvOn stays False, so the call
                ' ends and PROCEDURESTART has to arrive in a later call.
                intSts = STS.RUNPROCEDURE
                io_GoProcedure(IOPROC.TESTPRESSIONI, 0)

            Case STS.RUNPROCEDURE
                ' intIoMsgX was set at the top of this call, so the check fires only in a call
                ' that delivered that message.
                If intIoMsgX = IOMSG.PROCEDURESTART Then
                    intSts = STS.WAITPHASE
                End If

            ' No action here; phase starts, warnings and completion change the state from the
            ' message handling above.
            Case STS.WAITPHASE
                ' INTRAP IOMSG


            Case STS.WAITUSER
                ' The range check keeps the gCtl index valid. The Visible test ignores controls
                ' that are not shown, so a hidden OK or ESC is never answered.
                If intIoProcIdX > -1 And intIoProcIdX < CTL.last Then
                    If gCtl.Ctl(intIoProcIdX).ctl.Visible Then
                        If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        ' Both buttons are hidden together, so each prompt gets one answer until
                        ' the next flags word shows them again.
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case intIoProcIdX
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, CInt(USERINPUT.click_ok))
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, CInt(USERINPUT.click_esc))

                        End Select
                        ' blnEvOn stays False, so the call ends and the library's next message
                        ' decides the state.
                        intSts = STS.WAITPHASE
                    End If
                End If
            Case STS.LAYOUTFINALE

                ' The state is set before the message is shown and blnEvOn stays False, so the box
                ' stays up until a control press reaches WAITFINALE.
                intSts = STS.WAITFINALE

                ' OK is shown so that the final message can be left.
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                If gblnAbortUser = True Or gblnAbortProc = True Then
                    If gblnAbortProcId = 3 Then
                        str = lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        ' IIf names the user as the cause when gblnAbortUser is set, and the
                        ' program otherwise.
                        str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    End If
                Else
                    str = lng_Gets(IDS.Procedura_completata)
                    Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                End If


            Case STS.WAITFINALE
                If intIoProcIdX > -1 And intIoProcIdX < CTL.last Then
                    If gCtl.Ctl(intIoProcIdX).ctl.Visible Then
                        If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                        blnEvOn = True
                        intSts = STS.done
                        ' blnEvOn is True, so done runs within this same call and hands pagpX to
                        ' app_StartPag.
                        pagpX = app_GotoPag(gPagp)
                    End If
                End If

                '**************************************************************************
                '   CLEANUP
                '**************************************************************************
                ' ------------------------------------------------------dal 17 maggio
            Case STS.done
                blnEvOn = False
                'GESTIONE MSG E PROGRESS BAR
                fMain.lblDbg.Visible = False
                ' The debug labels written at the top of each call are hidden on leaving the page.
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False

                If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                ' Returns the IO library to idle; the ESC answer alone only goes to the library
                ' through AD_USER.
                io_GoProcedure(IOPROC.IDLE, 0)
                ' -1 matches no state, so later calls run only the message handling until mode 1
                ' or 2 sets a state.
                intSts = CType(-1, STS)
                intSts_EV_Last = -2

                app_StartPag(gPag, -1, pagpX)

            Case Else
                ' assert
        End Select

        '
        'END LOOP EVENTI
        '
        If blnEvOn = False Then Exit Do
        ' A pressed control is consumed once, so later passes of the loop in the same call see -1.
        intIoProcIdX = -1
    Loop

End Sub

End Module
