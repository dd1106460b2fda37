''' <summary>
''' Runs the filter replacement page as a state machine that is re-entered once per event. It sets
''' up the page, starts the REPLACEFILTER procedure, then reacts to that procedure's phase, warning,
''' error, timing and completion messages until it hands over to the next page. Each call decodes
''' its mode into a forced state, a pressed control index, or an IO message with its option. It then
''' refreshes the debug labels and progress bar and runs the state switch. The state is kept in
''' intSts between calls, and user choices go back through io_SetValue on IOTODLL.AD_USER, with 1
''' for OK and 2 for Esc.
''' </summary>
Module wReplaceFilter
    ' The filter weight in the IOSETUPVAL table, and the button flags of a message's high word.
    Private Enum ADTOTEM
        DTFILTER = IOSETUPVAL.fFilterWeight
    End Enum
    Private Enum OPCODEBUTTCVIEW
        ESCVIEW = EWIDButton.EWID_BUTTON_ESC
        OKVIEW = EWIDButton.EWID_BUTTON_OK
    End Enum


    ''' <summary>
    ''' Current state of the page; it persists between calls, so each event resumes where the
    ''' previous one stopped.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Scratch text shared by the message and page-sign steps below.
    ''' </summary>
    Private str As String
    ''' <summary>
    ''' Used both as the control loop counter and as the last argument of io_GetData.
    ''' </summary>
    Private i As Integer

    ''' <summary>
    ''' Filter weight read from the TOTEM data when warning 30 arrives, then shown in the
    ''' replacement prompt.
    ''' </summary>
    Private sngFilterWeight As Single

    ' The names this page gives the AUTOMA modes.
    Private Enum MODE
        INIT = AUTOMA.INIT
        AUTOMA1_START = AUTOMA.GOTOSTS
        AUTOMA2_OK_ESC = AUTOMA.KEYPC
        AUTOMA1_MSG = AUTOMA.IOMESSAGE
    End Enum

    ''' <summary>
    ''' Order of the page's life: setup, start, the waits that depend on messages, the final prompt,
    ''' then done.
    ''' </summary>
    Private Enum STS
        init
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

    ''' <summary>
    ''' Indices into gCtl.Ctl; last is the control count, and it also bounds every check on a
    ''' pressed-control index.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        TXTSERIAL
        LBSERIAL
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Fills gCtl with the title, the serial label and field, and the Esc and OK buttons. It then
    ''' adds each control to fMain hidden, so each phase only has to switch on the controls it
    ''' needs.
    ''' </summary>
    Private Function CtlSetup() As Integer
        app_InitCtls(4)
        Dim iCtl As Integer

        iCtl = CTL.LBLTITLE
        gCtl.Ctl(iCtl).Text = lng_Gets(IDS.Cambio_filtro)
        app_LayoutAndSetCtl(iCtl, CTLLAYOUTTYPE.TITLE, 10, 42, , , , CODCOLOR.BLACK)
        iCtl = CTL.LBSERIAL
        gCtl.Ctl(iCtl).Text = lng_Gets(IDS.Numero_seriale_filtro)
        app_LayoutAndSetCtl(iCtl, CTLLAYOUTTYPE.DESMINI, 10, 90, 230, , , CODCOLOR.BLACK)

        iCtl = CTL.TXTSERIAL
        gCtl.Ctl(iCtl).Text = ""
        app_LayoutAndSetCtl(iCtl, CTLLAYOUTTYPE.INPUTUSER, 110, 110, 100, , , CODCOLOR.BLACK, 10)
        ' The serial field must accept letters, because the OK handler reads it as hexadecimal.
        CType(gCtl.Ctl(iCtl).ctl, clsTxtMobile).IsNumeric = False

        iCtl = CTL.BTNESC
        gCtl.Ctl(iCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(iCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)

        iCtl = CTL.BTNOK
        gCtl.Ctl(iCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(iCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)

        fMain.SuspendLayout()
        ' SuspendLayout and ResumeLayout bracket the adds so fMain lays out once rather than once
        ' per control.
        For iCtl = 0 To CTL.last - 1
            gCtl.Ctl(iCtl).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(iCtl).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function

    Public Sub wReplaceFilter_Automa(Optional ByVal intMode As Integer = 0,
                                        Optional ByVal intParam As Integer = -1,
                                        Optional ByVal intOption As Integer = -1)
        ' State last written to the debug log; starting at -2 ensures the first state is logged.
        Static intLast As Integer = -2
        Dim blnLoop As Boolean

        Dim intNextPag As PAG = PAG.init
        Dim intIoDllMsg As Integer = -1
        Dim intIoMsg As IOMSG = -1
        Dim intOptMsg As Integer = -1

        Dim intModeOpt As Integer = -1


        If intMode = MODE.INIT Then intSts = STS.init
        ' GOTOSTS forces the state to intParam directly. KEYPC carries the index of the pressed
        ' control, and IOMESSAGE carries an IOMSG code with its option word.
        If intMode = MODE.AUTOMA1_START Then intSts = intParam
        If intMode = MODE.AUTOMA2_OK_ESC Then intIoDllMsg = intParam
        If intMode = MODE.AUTOMA1_MSG Then
            intIoMsg = intParam
            intOptMsg = intOption
        End If

        Dim dbg As String
        ' Every call refreshes three debug labels from ADCVAL readings; a FASE_START message then
        ' overwrites them with "...".
        dbg = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblDbg.Text = dbg
        dbg = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblCount.Text = dbg
        dbg = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)
        fMain.lblDbg1.Text = dbg

        If intIoMsg > -1 Then
            ' Logs every IO message except the once-per-second tick.
            If intIoMsg <> IOMSG.ORARIO1SEC Then
                io_DebugString("     !app MSG: " & intIoMsg.ToString, False)
            End If
        End If

        'gestione opcode a byte (default) o word

        If intIoMsg = IOMSG._ERROR Or intIoMsg = IOMSG._WARNING Or intIoMsg = IOMSG.FASE_START Then
            ' For error, warning and phase messages, the option holds button flags in its high
            ' word and the code in its low word. For example, &H00030020 gives intModeOpt =
            ' &H00030000 and intOptMsg = 32. A nonzero masked flag then shows the matching button.
            intModeOpt = intOptMsg And &HFFFF0000
            intOptMsg = intOptMsg And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intModeOpt And OPCODEBUTTCVIEW.ESCVIEW)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intModeOpt And OPCODEBUTTCVIEW.OKVIEW)
        End If

        Dim intCurrent As FSID

        ' A new phase takes its id from the low word and picks which controls to show. The cases
        ' below can override the button visibility just set from the high word.
        If intIoMsg = IOMSG.FASE_START Then

            'gestione delle procedure deve innescare automa
            intCurrent = intOptMsg
            'wait bar setup
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)


            io_DebugString("       *app PHA: " & intCurrent.ToString, False)
            ' Fetches the procedure's text into gstrMsgFromDll for the debug string label.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            'debug desc fase
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."

            Select Case intCurrent

                Case FSID.REPLACEF_CLEAR
                    app_PageSign("U90")
                    ' Hides every control, including any button the high word just showed, so only
                    ' the waiting title remains.
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intSts = STS.WAITPHASE
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Attesa_pulizia_filtro)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                ' Shows the serial entry with both buttons and moves to INPUT_USER, where OK
                ' validates the field.
                Case FSID.REPLACEF_ENTER_SERIAL

                    'init
                    app_PageSign("U91")
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBSERIAL).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTSERIAL).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTSERIAL).ctl.Focus()
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    intSts = STS.INPUT_USER


                Case Else


                    'gestione default per thermo, home, startup etc
                    str = "?" & CStr(CType(intCurrent, Integer)).PadRight(3, "?")
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = intCurrent.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        'gestione time

        If intIoMsg = IOMSG.INTERVALTIME Then
            ' INTERVALTIME gives the phase's total as intOptMsg; it is kept as text for the
            ' "elapsed/total" label and sets the progress bar range from 0 to that total.
            gstrTTime = CType(intOptMsg, String)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intOptMsg)
        End If

        If intIoMsg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                ' Shown as elapsed/total; for example, 30 with gstrTTime "120" gives "30/120".
                fMain.lblDbg2.Text = CType(intOptMsg, String) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intOptMsg, 100)
            End If
        End If

        'gestione stop
        If intIoMsg = IOMSG.PROCEDURECOMPLETE Then
            'gestione abort
            If intOptMsg = 2 Then
                ' Option 2 marks the end as aborted by the program, unless the user has already
                ' aborted.
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            'exit
            intSts = STS.LAYOUTFINALE
        End If

        'automa
        Do
            blnLoop = False

            ' DoEvents lets the form process pending events on every pass.
            System.Windows.Forms.Application.DoEvents()

            ' Logs the state only when it changes, not on every call.
            If intSts <> intLast Then
                intLast = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                ' init and LAYOUT set blnLoop, so a single INIT call builds the page and requests
                ' the procedure.
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnLoop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnLoop = True
                    intSts = STS.STARTPROCEDURE

                ' No blnLoop here, so the call ends after the request; RUNPROCEDURE waits for a
                ' later PROCEDURESTART message.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.REPLACEFILTER, 0)

                Case STS.RUNPROCEDURE
                    'attendo procedura avviata
                    If intIoMsg = IOMSG.PROCEDURESTART Then
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If

                ' Codes not listed below leave the state unchanged. Warnings 30 and 31 and error
                ' 32 show a message and wait in EWID_WAITUSER for a visible button.
                Case STS.WAITPHASE 'ciclo automatico reset filtro
                    Select Case intIoMsg
                        Case IOMSG._WARNING
                            Select Case intOptMsg
                                Case 30  'richiesta sostituzione filtro
                                    ' Reads the filter weight so the prompt can show it in PESOK
                                    ' units before asking whether to replace the filter.
                                    io_GetData(TYPEDATA.TOTEM, ADTOTEM.DTFILTER, sngFilterWeight, i)
                                    str = lng_Gets(IDS.Tempo_vita_filtro) & ": " & _
                                    app_ValVideo(DIMENSION.PESOK, sngFilterWeight) & " " & _
                                    app_GetsUdm(DIMENSION.PESOK) & vbLf & _
                                    lng_Gets(IDS.Sostituire_filtro) & "?"
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                    intSts = STS.EWID_WAITUSER
                                Case 31 'form aperto richiesta sostituzione da manutenzione
                                    str = lng_Gets(IDS.Sostituire_filtro) & "!" & vbLf &
                                    lng_Gets(IDS.Premere_OK_per_continuare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, , False, "")
                                    intSts = STS.EWID_WAITUSER
                            End Select

                        Case IOMSG._ERROR
                            Select Case intOptMsg
                                Case 32 'errore: numero di series
                                    str = lng_Gets(IDS.Errore) & vbLf &
                                    lng_Gets(IDS.Numero_di_serie) & vbLf &
                                    lng_Gets(IDS.Errato)
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER


                            End Select
                    End Select

                Case STS.INPUT_USER
                    ' Only a pressed-control index within 0 to last-1 is handled, which keeps
                    ' gCtl.Ctl indexing in range.
                    If intIoDllMsg > -1 And intIoDllMsg < CTL.last Then
                        Select Case intIoDllMsg
                            Case CTL.BTNOK
                                Dim lngLen As Integer
                                Dim strSerial As String
                                strSerial = CType(gCtl.Ctl(CTL.TXTSERIAL).ctl.Text, String)
                                ' Only trailing spaces are removed; any other padding makes the
                                ' length or the hex parse fail.
                                strSerial = strSerial.TrimEnd(" ")
                                lngLen = strSerial.Length
                                Dim intHi As Integer
                                Dim intLo As Integer
                                Dim blnHexOk As Boolean = False
                                ' The serial must be exactly 10 hex digits. For example,
                                ' "00A1B2C3D4" gives intHi = &H00A1 = 161 and intLo = &HB2C3D4 =
                                ' 11715540. A non-hex character raises an exception that leaves
                                ' blnHexOk False.
                                If lngLen = 10 Then
                                    Try
                                        intHi = Convert.ToInt32(strSerial.Substring(0, 4), 16)
                                        intLo = Convert.ToInt32(strSerial.Substring(4, 6), 16)
                                        blnHexOk = True
                                    Catch ex As FormatException
                                    Catch ex As ArgumentException
                                    End Try
                                End If
                                If blnHexOk Then
                                    ' Both halves go into gauDat before io_SetValue reports OK,
                                    ' and the state returns to WAITPHASE for the procedure's next
                                    ' message.
                                    gauDat(0).s = intHi
                                    gauDat(1).s = intLo
                                    'sblocca procedura
                                    gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 1)

                                Else
                                    ' A second OK with an incomplete or invalid serial closes the
                                    ' open message instead of showing it again.
                                    If gblnMsgBoxView Then
                                        app_MsgBox(False)
                                    Else
                                        str = lng_Gets(IDS.Numero_seriale_non_completo)
                                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    End If


                                End If

                            ' Esc reports 2 and leaves the state in INPUT_USER; what follows
                            ' depends on the procedure's later messages, such as
                            ' PROCEDURECOMPLETE.
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select

                    End If

                Case STS.EWID_WAITUSER
                    'gestione errore attesa reset utente
                    If intIoDllMsg > -1 And intIoDllMsg < CTL.last Then
                        ' Only a visible button counts, so a press on a hidden one is ignored. The
                        ' message is closed, both buttons are hidden, and the choice is reported
                        ' as 1 for OK or 2 for anything else.
                        If gCtl.Ctl(intIoDllMsg).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            If intIoDllMsg = CTL.BTNOK Then
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Else
                                io_SetValue(IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' Shows the closing message and waits. Esc is offered only when a database
                ' selection is active, where the abort text asks whether to clear the vehicle
                ' data.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    End If
                    If gblnAbortUser Or gblnAbortProc Then
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & _
                            ")" & vbLf & _
                            lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & _
                            lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & _
                            lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & _
                            ")"
                        End If

                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    Else
                        str = lng_Gets(IDS.Procedura_completata)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If


                ' A visible button closes the page. With an active database selection and no
                ' gblnAsanetProcedure, OK clears both selection flags and Esc keeps them.
                Case STS.WAITFINALE
                    If intIoDllMsg > -1 And intIoDllMsg < CTL.last Then
                        If gCtl.Ctl(intIoDllMsg).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False)
                            'qui gestione db
                            If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                                Select Case intIoDllMsg
                                    Case CTL.BTNOK
                                        gblnDbAutoSelected = False
                                        gblnDbPersonalSelected = False
                                End Select
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnLoop = True
                            intSts = STS.done
                            ' The next page is computed here and carried in intNextPag to the done
                            ' state, which blnLoop reaches in this same pass.
                            intNextPag = app_GotoPag(gPagp)
                        End If
                    End If

                ' Hides the debug labels, closes any message and progress bar, and returns the
                ' procedure to IDLE before the next page starts.
                Case STS.done

                    If blnLoop Then io_DebugString("Aiuto: blnInterno settato!!", False)
                    blnLoop = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' A state of -1 matches no case, so later calls do nothing in the loop until
                    ' INIT or GOTOSTS sets a state. Resetting intLast makes the next state log
                    ' again.
                    intSts = -1
                    intLast = -2


                    'start pagina prevista automa
                    app_StartPag(gPag, -1, intNextPag)

            End Select

            If Not blnLoop Then Exit Do
            ' A pressed-control index is consumed by the first pass only, so a state reached by
            ' looping cannot act on the same press again.
            intIoDllMsg = -1
        Loop

    End Sub

End Module
