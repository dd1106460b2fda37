' Runs a single test page as a state machine that is re-entered for each button press and each
' message from the IO layer. The first call clears the form, builds a title, a message label and
' OK/ESC buttons, and starts the TESTELIO procedure through io_GoProcedure. Phase-start messages
' then choose the prompt and which buttons show, and presses are sent back as user answers with
' io_SetValue. A procedure-complete message leads to a final result box, and a last press closes
' the page. intSts persists between calls, so a run starts with intMode 1 and later events arrive
' through modes 3 and 4.
Option Explicit On 

Imports System.Windows.Forms
Module wTestElio
    ' The user's answers (AD_USER_*), which shifted by 16 are also the button flags of a message.
    Private Enum UDT_DLLBTN
        OK = AD_USER_OK
        ESC = AD_USER_ESC
    End Enum
    ''' <summary>
    ''' An _ERROR message whose low word equals EWID.HP is handled as the high-pressure alarm; other
    ''' error codes have no case.
    ''' </summary>
    Private Enum IORESPONSEPROC
        ERR53 = EWID.HP
    End Enum

    ''' <summary>
    ''' Current state of the automaton, kept between calls of wTestElio_Automa; done sets it to -1,
    ''' so only intMode 1 or 2 can start the page again.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' init and LAYOUT chain into the next state within one call. The WAIT states return to the
    ''' caller and advance only on a later event.
    ''' </summary>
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
    ''' <summary>
    ''' Indexes into gCtl.Ctl. last is a count, not a control, so app_InitCtls gets last - 1, the
    ''' highest control index.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum
    Private str As String ' x debug
    Private i As Integer
    Private sngLimRef As Single
    Private sng As Single
    ''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''
    Private Function CtlSetup() As Integer

        Dim i, j As Integer


        '''''''''''''''''''''''''''''''''
        app_InitCtls(CTL.last - 1)


        '''''''''''''''''''''''''''''''''
        ' *** TITLE ***
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_elio)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        ' Starts empty; phase-start handling fills in the prompt text.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 70, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        ' *** menu bottom ***
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)


        ''''''''''''''''''''''''''''''''''''''
        ''''''''''''''''''''''''''''''''''''''
        fMain.SuspendLayout()

        ' Suspending layout around the adds avoids a relayout after every Add.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        '
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        '
        fMain.ResumeLayout(False)
 
        Return j
    End Function
    ''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''
    Public Sub wTestElio_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Remembers the last state seen by the loop; done resets it to -2, so the next run always
        ' counts as a change.
        Static StatoPrec As Integer = -2


        Dim j As Integer
        Dim k As Integer
        Dim blnContinue As Boolean
        Dim idProcedure As FSID
        Dim cmd As IOMSG
        Dim idx As Integer
        Dim pag As PAG = PAG.init

        ' idx, cmd, j and k start at -1, so no button, message or parameter test below can match
        ' unless the matching intMode supplies a value.
        idx = -1
        cmd = CType(-1, IOMSG)
        j = -1
        k = -1

        ''''''''''''''''''''''''''
        ' *** parametro passato ***
        If intMode = 1 Then
            ' intMode 1 restarts from init. 2 forces the state given in intParam. 3 passes the
            ' index of a pressed control in intParam. 4 passes an IO message in intParam with its
            ' parameter in intOption. 0 just reruns the current state.
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            idx = intParam
        End If
        If intMode = 4 Then
            cmd = CType(intParam, IOMSG)
            j = intOption
        End If


        ' The three debug labels show pressure readings on every call, whatever the message; a
        ' phase start overwrites them with "..." further down.
        fMain.lblDbg.Text = "Sep=" + io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" + io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" + io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        ''''''''''''''''''''''''''''
        If cmd > -1 Then
            If cmd <> IOMSG.ORARIO1SEC Then
            End If
        End If

        If cmd = IOMSG._ERROR Or cmd = IOMSG._WARNING Or cmd = IOMSG.FASE_START Then
            ' The high word of j carries button flags and the low word carries the phase or error
            ' code. Example: for j = (UDT_DLLBTN.OK << 16) Or code, k keeps only the OK flag and j
            ' becomes code, so OK is shown and ESC is hidden.
            k = j And &HFFFF0000
            j = j And &HFFFF

            ' Visibility is set here, before any phase prompt, so each phase, error or warning
            ' message decides which answers the user may give.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (k And (UDT_DLLBTN.ESC << 16)) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (k And (UDT_DLLBTN.OK << 16)) <> 0

        End If

        ''''''''''''''''''''''''''''
        If cmd = IOMSG.FASE_START Then

            idProcedure = CType(j, FSID)


            ''''''''''''''''''
            ' *** default ***
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            ' Each phase start records its id and clears any abort flag left by an earlier phase.
            gblnAbortProcId = j
            gblnAbortProc = False

            io_DebugString("       *app PHA: " + idProcedure.ToString, False)
            ' Reads string 0 into gstrMsgFromDll, which the debug string label then shows.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."


            ' TESTELIO_MSG1 waits for one answer and then returns to WAITPHASE. TESTELIO uses
            ' WAITUSER_TOGGLE, which stays in that state, so repeated presses keep being
            ' forwarded.
            Select Case idProcedure

                Case FSID.TESTELIO_MSG1
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_OK_per_aprire_le_elettrovalvole)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER

                Case FSID.TESTELIO

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_ok_per_accendere_il_compressore)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER_TOGGLE

            End Select
        End If


        ' *** setup time ***
        If cmd = IOMSG.INTERVALTIME Then
            ' The duration arrives in j. It is kept as text for the counter label and passed to
            ' the progress-bar setup; with j = 30, a later tick with j = 12 shows "12/30".
            gstrTTime = CType(j, String)
            fMain.lblDbg2.Text = gstrTTime

            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, j)
        End If

        ' *** 
        If cmd = IOMSG.ORARIO1SEC Then

            ' One-second ticks update the counter only while a progress bar is displayed.
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CType(j, String) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, j, 100)
            End If

        End If

        ''''''''''''''''''''''''''''
        If cmd = IOMSG.DATVALUECHANGED Then
        End If
        '
        If cmd = IOMSG.PROCEDURECOMPLETE Then
            ' abort proc
            If j = 2 Or j = 3 Then
                ' Completion codes 2 and 3 mean an abort. gblnAbortProc is raised only when the
                ' user has not already aborted, so the final message names the user rather than
                ' the program.
                gblnAbortProcId = j
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            ' Any completion, normal or aborted, moves to the final layout.
            intSts = STS.LAYOUTFINALE
        End If
        If cmd = IOMSG._ERROR Then
            ' The high-pressure error shows an alarm and waits in WAITUSER, which forwards the
            ' user's answer.
            Select Case CType(j, IORESPONSEPROC)
                Case IORESPONSEPROC.ERR53
                    str = lng_Gets(IDS.Errore_Alta_Pressione)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    intSts = STS.WAITUSER
            End Select
        End If


        If cmd = IOMSG._WARNING Then
            Select Case CType(j, IORESPONSEPROC)
                Case Else
            End Select
        End If

        ' States that set blnContinue run on within the same call (init to LAYOUT to
        ' STARTPROCEDURE, WAITFINALE to done). Any other state leaves after one pass and waits for
        ' the next call.
        While True

            blnContinue = False

            ' Lets the form process pending events between state steps.
            Application.DoEvents()

            '''''''''''''''''''''''''''''
            If intSts <> StatoPrec Then
                StatoPrec = intSts
            End If


            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnContinue = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnContinue = True
                    intSts = STS.STARTPROCEDURE

                Case STS.STARTPROCEDURE
                    ' The state advances before io_GoProcedure is called, so a PROCEDURESTART
                    ' message finds RUNPROCEDURE already set, even one delivered during that call.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.TESTELIO, 0)

                Case STS.RUNPROCEDURE
                    If cmd = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                Case STS.WAITPHASE

                Case STS.WAITUSER

                    ' A press counts only for a valid control that is currently visible, so
                    ' buttons hidden by the phase flags are ignored. It closes any open message
                    ' box and maps OK and ESC to the matching user answer.
                    If idx > -1 And idx < CTL.last Then
                        If gCtl.Ctl(idx).ctl.Visible Then

                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If

                            ' *** notifica PREM_BTN_COMPRESSORE ***
                            '''''''''''''''''''''''''''''''''''''''
                            Select Case idx
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, UDT_DLLBTN.OK)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, UDT_DLLBTN.ESC)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.WAITUSER_TOGGLE
                    Static blnAcronbrella As Boolean = False

                    If idx > -1 And idx < CTL.last Then
                        If gCtl.Ctl(idx).ctl.Visible Then
                            Select Case idx
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, UDT_DLLBTN.OK)
                                Case CTL.BTNESC
                                    ' ESC also hides both buttons here, so no further answer can
                                    ' be sent after cancelling.
                                    io_SetValue(IOTODLL.AD_USER, UDT_DLLBTN.ESC)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                        End If
                    End If

                Case STS.LAYOUTFINALE
                    ' The state moves to WAITFINALE before the result box is shown. With
                    ' blnContinue False the call ends here, and the next visible press closes the
                    ' page.
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    '
                    If gblnAbortUser Or gblnAbortProc Then

                        ' *** abort from dll ***
                        If gblnAbortProcId = 3 Then
                            str = lng_Gets(IDS.Carica_annullata) + vbLf + lng_Gets(IDS.Errore_Alta_Pressione)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) + vbLf + _
                                 "(" + IIf(gblnAbortUser = True, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) + ")"
                            app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        End If
                    Else
                        ' *** ok ***
                        str = lng_Gets(IDS.Procedura_completata)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    End If

                Case STS.WAITFINALE
                    '''''''''''''''''''''''''''

                    If idx > -1 And idx < CTL.last Then
                        If gCtl.Ctl(idx).ctl.Visible Then

                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            blnContinue = True
                            intSts = STS.done

                            ' *** goto
                            pag = app_GotoPag(gPagp)
                        End If
                    End If


                Case STS.done
                    ''''''''''''''''''
                    blnContinue = False ' *** exit ***

                    ' *** default ***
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

                    ' Returns the IO side to IDLE. Setting intSts to -1 means no case matches
                    ' until a restart. gPag is reloaded with the target picked in WAITFINALE, and
                    ' pag stays PAG.init if done is reached another way.
                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' *** default ***
                    intSts = -1
                    StatoPrec = -2  ' force in debug

                    ' *** reload
                    app_StartPag(CType(gPag, Integer), -1, CType(pag, Integer))

            End Select

            If Not blnContinue Then
                Exit While
            End If
            ' idx is cleared after the first pass, so one press is consumed by only one state.
            idx = -1

        End While


    End Sub


End Module
