''' <summary>
''' Runs a screen that follows a procedure driven through the io_ calls, as a state machine advanced
''' by repeated calls to wInstallValidation_Automa. Each call first applies its event (intMode 1
''' restarts, 2 forces a state, 3 passes a clicked control index, 4 passes an IO message with its
''' option). It then loops through states while the current state asks to continue, so one call can
''' run several steps and stop in a state that waits for the next event. CtlSetup builds the label
''' and the Esc/Ok buttons that the waiting states show and read. On completion it moves to gPagp,
''' sets the IO procedure to idle and starts gPag.
''' </summary>
Module wInstallValidation
    ''' <summary>
    ''' Indexes into gCtl.Ctl; last is only a count marker, so the real controls are 0 to 2.
    ''' </summary>
    Private Enum CTL As Integer
        LBLMSG0 = 0
        BTNESC
        BTNOK
        last
    End Enum
    ' ------------------------------------------------------------------------------------------
    ' stato automa
    Private Enum STS As Integer
        init = 0
        LAYOUT

        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE

        MSGBOX_ESITO
        MSGBOX_WAITUSER


        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Kept between calls so the state reached by one call is where the next call resumes.
    ''' </summary>
    Private intSts As STS ' stato automa
    Private sng As Single
    Private str As String

    ''' <summary>
    ''' Creates the three controls hidden and adds them to fMain; the caller decides which ones to
    ''' show. The result is never assigned, so it is always 0.
    ''' </summary>
    Private Function CtlSetup() As Integer
        ' last - 1 = 2, the highest control index.
        app_InitCtls(CTL.last - 1)
        Dim intRtn As Integer
        Dim i As Integer = CTL.LBLMSG0
        gCtl.Ctl(i).Text = lng_Gets(IDS.Pulizia_Servizio_Installazione) & vbCrLf & lng_Gets(IDS.Attendere_prego)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        ' Adding the controls between SuspendLayout and ResumeLayout(False) avoids a relayout for
        ' each Add.
        fMain.SuspendLayout()
        For i = CTL.LBLMSG0 To CTL.BTNOK
            gCtl.Ctl(i).ctl.Visible = False
            Call fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i
        fMain.ResumeLayout(False)
        Return intRtn
    End Function

    ' ------------------------------------------------------------------------------------------
    ' automa 
    Public Sub wInstallValidation_Automa(Optional ByVal intMode As Integer = 0, _
                              Optional ByVal intParam As Integer = -1, _
                              Optional ByVal intOption As Integer = -1)

        ' Static and starting at -2, which matches no state, so the first state seen is always
        ' logged.
        Static intSTSold As Integer = -2
        Dim blnStsChanged As Boolean
        Dim fsid As FSID
        Dim paglast As PAG = PAG.init
        Dim intCtlSel As Integer
        Dim iomsg As IOMSG
        Dim iomsgParam As Integer
        Dim iomsgOption As Integer

        intCtlSel = -1
        iomsg = -1
        iomsgParam = -1
        iomsgOption = -1

        If intMode = 1 Then intSts = STS.init

        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intCtlSel = intParam
        If intMode = 4 Then
            iomsg = intParam
            iomsgOption = intOption
        End If

        ' Refreshed on every call, whatever the mode, so the readings update with each incoming
        ' event.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999.0F, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999.0F, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999.0F, False)

        If iomsg > -1 AndAlso iomsg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & iomsg.ToString, False)
        End If

        If iomsg = IOMSG._ERROR Or iomsg = IOMSG._WARNING Then
            ' Splits the option: the high 16 bits carry button flags and the low 16 bits the code.
            ' For example 196641 gives param 196608 (both flags set, so Esc and Ok are shown) and
            ' option 33.
            iomsgParam = iomsgOption And -65536
            iomsgOption = iomsgOption And 65535
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (iomsgParam And 131072) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (iomsgParam And 65536) <> 0
        End If
        '-------------------------------------
        If iomsg = IOMSG.FASE_START Then
            fsid = iomsgOption
            io_DebugString("       *app PHA: " & fsid.ToString, False)
            app_PageSign("IT" & fsid)

            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            Select Case fsid

            End Select
        End If

        ' Stores the total time and sets up the progress bar with iomsgOption as its limit; the
        ' ORARIO1SEC branch below shows elapsed/total against it.
        If iomsg = IOMSG.INTERVALTIME Then
            gstrTTime = iomsgOption
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, iomsgOption)
        End If
        If iomsg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = iomsgOption & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, iomsgOption, 100)
            End If
        End If
        If iomsg = IOMSG.PROCEDURECOMPLETE Then
            ' A completion option of 2 counts as a procedure abort, unless the user already
            ' aborted.
            If iomsgOption = 2 Then
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            ' Set before the loop, so it overrides whatever state was waiting and the final steps
            ' run in this same call.
            intSts = STS.LAYOUTFINALE
        End If
        '-------------------------------------
        Do
            blnStsChanged = False
            ' Each pass pumps the message queue so the form stays responsive while states chain.
            System.Windows.Forms.Application.DoEvents()

            'controllo se cambio lo stato
            If intSts <> intSTSold Then
                intSTSold = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
            Case STS.init
                Call app_TogliControlli(fMain, False)
                blnStsChanged = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                Call CtlSetup()
                gblnOnChangePag = False
                blnStsChanged = True
                intSts = STS.STARTPROCEDURE
                gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

            Case STS.STARTPROCEDURE
                ' blnStsChanged stays False here, so the loop exits and RUNPROCEDURE waits for the
                ' next message.
                intSts = STS.RUNPROCEDURE

            Case STS.RUNPROCEDURE
                If iomsg = IOMSG.PROCEDURESTART Then
                    intSts = STS.WAITPHASE
                End If

            Case STS.WAITPHASE
                Select Case iomsg
                Case IOMSG._WARNING
                    ' Only warning code 33 opens the message box; other warnings and errors leave
                    ' the state unchanged.
                    If iomsgOption = 33 Then

                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                        lng_Gets(IDS.Pressione_troppo_alta_per_pompa_vuoto)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.MSGBOX_WAITUSER
                    End If
                End Select

            ' Nothing in this module moves here; it is entered only when a caller forces it with
            ' intMode 2.
            Case STS.MSGBOX_ESITO
                str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                lng_Gets(IDS.Pressione_troppo_alta_per_pompa_vuoto)
                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                intSts = STS.MSGBOX_WAITUSER

            Case STS.MSGBOX_WAITUSER
                ' Accepts only indexes 0 to 2, the controls built by CtlSetup, and only if that
                ' control is visible, so a hidden button cannot answer.
                If intCtlSel > -1 And intCtlSel < CTL.LBLMSG0 + 3 Then
                    If gCtl.Ctl(intCtlSel).ctl.Visible Then
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        ' The user's answer goes to the IO layer (1 for Ok, 2 for Esc) and the
                        ' machine returns to waiting for further warnings.
                        Select Case intCtlSel
                        Case CTL.BTNOK
                            io_SetValue(IOTODLL.AD_USER, 1)
                            intSts = STS.WAITPHASE
                        Case CTL.BTNESC
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE
                        End Select
                    End If
                End If

            Case STS.LAYOUTFINALE
                blnStsChanged = True
                intSts = STS.WAITFINALE
                If gblnAbortUser Or gblnAbortProc Then

                End If
            Case STS.WAITFINALE
                blnStsChanged = True
                intSts = STS.done
                ' The returned page is kept so the done state can pass it to app_StartPag.
                paglast = app_GotoPag(gPagp)

            Case STS.done
                blnStsChanged = False
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                io_GoProcedure(IOPROC.IDLE, 0)
                ' -1 matches no Case, so later calls do nothing until intMode 1 restarts the
                ' machine; intSTSold goes back to -2 so the restart is logged.
                intSts = -1
                intSTSold = -2
                app_StartPag(gPag, -1, paglast)
            End Select
            If blnStsChanged = False Then Exit Do
            ' A click is consumed by the first state that runs, so it cannot be applied again by a
            ' chained state.
            intCtlSel = -1
        Loop

    End Sub

End Module
