''' <summary>
''' Runs the temperature calibration page as a state machine that is re-entered on each call with a
''' mode: init, jump to a state, a key press (the pressed control's index) or a message from the io
''' layer. Init picks the probe from the current page, CtlSetup builds the labels, input box and
''' buttons, and the io procedure is started with that probe. The user types a reference
''' temperature, which is checked, converted to EU units when needed and sent to the io layer.
''' Further io messages show the measured value, ask the user to confirm, or end the procedure. On
''' success the checksum of the library ini file is stored back into the ini settings.
''' </summary>
Module wTaratureTemperatura

    Dim strTitle As String = "(title)"
    Dim strMsgVal As String = "(msgval)"
    Private intSts As STS
    Private sng As Single, str As String
    Private strVal As String, sngVal As Single
    ''' <summary>
    ''' Probe being calibrated, chosen in STS.init from the current page; it picks the title suffix
    ''' and is passed to the io procedure.
    ''' </summary>
    Private qualetaratura As ADCVAL
    ''' <summary>
    ''' Reference temperature typed by the user; after a valid entry it is sent to the io layer and
    ''' then reset to -1.
    ''' </summary>
    Private sngRiferimento As Single
    ''' <summary>
    ''' Set only when the typed text is non-empty, numeric and not negative.
    ''' </summary>
    Private blnOkInput As Boolean = False

    ' CONTROLLI
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        TXTTEMPDES
        TXTTEMP
        TXTTEMPUDM
        LBLTEMPDES
        LBLTEMP
        LBLTEMPUDM
        BTNESC
        BTNOK
        last
    End Enum

    ' STATI DELL'AUTOMA
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        INPUTZERO
        WAITPHASE
        WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ' LAYOUT DEI CONTROLLI
    Private Function CtlSetup() As Integer
        Dim intCtl As Integer
        Dim ptyValT As Integer

        'testi
        strTitle = lng_Gets(IDS.Taratura)
        ' Only the two probes chosen in STS.init add a suffix; any other value leaves the plain
        ' calibration title.
        Select Case qualetaratura
            Case ADCVAL.T1_EXT
                strTitle &= " " & lng_Gets(IDS.T1_ext)
            Case ADCVAL.T3_BOMBOLA
                strTitle &= " " & lng_Gets(IDS.T3_Bombola)
        End Select
        strMsgVal = lng_Gets(IDS.Inserire_sonda_temperatura_di_riferimento) & vbNewLine & lng_Gets(IDS.Premere_OK_per_continuare)

        app_InitCtls(CTL.last - 1)

        'titolo
        intCtl = CTL.LBLTITLE
        gCtl.Ctl(intCtl).Text = strTitle
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.TITLE, 10, 35, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)

        'messaggio operativo
        intCtl = CTL.LBLMSGVAL
        gCtl.Ctl(intCtl).Text = strMsgVal
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.MSG, 10, 65, -1, 60, BTNHORMAP.last, CODCOLOR.BLACK)

        'temp
        ptyValT = 130
        intCtl = CTL.TXTTEMPDES
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Rif) & " " & app_GetsUdm(DIMENSION.TEMPERATURA)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.DES, 3, ptyValT, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)
        intCtl = CTL.TXTTEMP
        gCtl.Ctl(intCtl).Text = ""
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.INPUTUSER, 167, ptyValT, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)
        intCtl = CTL.TXTTEMPUDM
        gCtl.Ctl(intCtl).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.UDM, 264, ptyValT + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)

        'temp
        ptyValT = ptyValT + 35
        intCtl = CTL.LBLTEMPDES
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Reale)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.DES, 3, ptyValT, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)
        intCtl = CTL.LBLTEMP
        ' Shows "..." until the first DATVALUECHANGED message fills in the measured value.
        gCtl.Ctl(intCtl).Text = "..."
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.VAL, 167, ptyValT, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)
        intCtl = CTL.LBLTEMPUDM
        gCtl.Ctl(intCtl).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.UDM, 264, ptyValT + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)

        'esc
        intCtl = CTL.BTNESC
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)

        'ok
        intCtl = CTL.BTNOK
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

        'visualizza
        fMain.SuspendLayout()
        For intCtl = 0 To CTL.last - 1
            gCtl.Ctl(intCtl).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(intCtl).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function

    ' AUTOMA DELLA TARATURA
    Public Sub wTaratureTemperatura_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Dim pagNext As PAG
        'per comandi di input
        Dim intKey As Integer = -1
        'per comandi di io
        Dim intIoMsg As IOMSG = -1
        Dim intIoVal As Integer = -1

        ' Static so it persists across calls; starting at -2, which no state uses, makes the first
        ' pass log its state.
        Static intStsPrev As Integer = -2
        Dim blnOk As Boolean

        'controllo parametri passati
        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then intKey = intParam
        If intMode = AUTOMA.IOMESSAGE Then intIoMsg = intParam : intIoVal = intOption
        If intIoMsg > -1 Then io_DebugString("     !app MSG: " & intIoMsg.ToString)

        ' Io messages are handled before the state switch, so they act whatever the current state
        ' is; a completed procedure jumps to the final layout, and a result of 2 is put down to
        ' the program unless the user had already pressed ESC.
        If intIoMsg = IOMSG.PROCEDURECOMPLETE Then
            If intIoVal = 2 AndAlso Not gblnAbortUser Then gblnAbortProc = True    ' se non è l'utente a voler uscire allora lo fa il programma
            intSts = STS.LAYOUTFINALE
        End If
        ' Phase 5 asks for a user confirmation: the buttons hidden after the reference was sent
        ' come back, the wait box closes and keys go to WAITUSER.
        If intIoMsg = IOMSG.FASE_START AndAlso intIoVal = 5 Then
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
            app_MsgBox(False, MSGBOXTYP.INFO, "")
            intSts = STS.WAITUSER
        End If

        ' An error or warning replaces the measured value with NaN and shows an alarm box with a
        ' 2000 argument, without changing the state.
        If intIoMsg = IOMSG._ERROR Or intIoMsg = IOMSG._WARNING Then
            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = "NaN"
            app_MsgBox(True, MSGBOXTYP.ALARM, "Valore non accettabile" & vbLf & "(NaN)", 2000)
        End If

        ' The measured value arrives in the first element of gauDat and is formatted with the
        ' temperature unit used on screen.
        If intIoMsg = IOMSG.DATVALUECHANGED Then
            sngVal = gauDat(0).s
            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = app_ValVideo(DIMENSION.TEMPERATURA, sngVal)
        End If

stsnext:

        blnOk = False

        'gestione automa
        Application.DoEvents()
        If intSts <> intStsPrev Then intStsPrev = intSts : io_DebugString("   #app STS: " & intSts.ToString)
        Select Case intSts

            Case STS.init
                app_TogliControlli(fMain)
                Select Case gPag
                    Case PAG.T50 : qualetaratura = ADCVAL.T1_EXT
                    Case PAG.T60 : qualetaratura = ADCVAL.T3_BOMBOLA
                End Select
                blnOk = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False 'per evitare chiusura dopo il caricamento del file di taratura
                intSts = STS.STARTPROCEDURE
                blnOk = True

            ' No blnOk here, so the call returns after the procedure starts and the cursor is
            ' placed in the input box; the next key lands in INPUTZERO.
            Case STS.STARTPROCEDURE
                intSts = STS.INPUTZERO
                io_GoProcedure(IOPROC.TARATURETEMPERATURA, qualetaratura)
                gCtl.Ctl(CTL.TXTTEMP).ctl.Focus()

            Case STS.INPUTZERO
                ' intKey is the index of the pressed control, so it is compared with CTL entries;
                ' other values are ignored.
                If intKey > -1 Then
                    Select Case intKey
                        Case CTL.BTNESC
                            gblnAbortUser = True
                            ' ESC sends 2 to the io layer and waits for its PROCEDURECOMPLETE,
                            ' which then leads to the cancelled message.
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE
                        Case CTL.BTNOK
                            ' Trailing spaces are dropped and a comma becomes a dot, so "12,5 " is
                            ' checked as "12.5" and stored as 12.5; empty text, non-numeric text
                            ' or "-3" are rejected.
                            str = gCtl.Ctl(CTL.TXTTEMP).ctl.Text.TrimEnd(" "c)
                            str = str.Replace(","c, "."c)
                            gCtl.Ctl(CTL.TXTTEMP).ctl.Focus()
                            blnOkInput = False
                            If str <> "" Then
                                If app_IsNumericString(str) = True Then
                                    sngRiferimento = CSng(str)
                                    If sngRiferimento >= 0 Then blnOkInput = True
                                End If
                            End If
                            If blnOkInput = False Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                gCtl.Ctl(CTL.TXTTEMP).ctl.Focus()
                                ' On bad input the state stays INPUTZERO with the buttons visible,
                                ' so the user can correct the value and press OK again.
                                Exit Sub
                            End If
                            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = "..."
                            gCtl.Ctl(CTL.LBLTEMP).ctl.Refresh()
                            ' The io layer receives the reference in EU units, so a value typed in
                            ' EN units is converted first.
                            If gidMetrica = GMETRICA.EN Then
                                sngRiferimento = app_ValConvert(sngRiferimento, DIMENSION.TEMPERATURA, GMETRICA.EN, GMETRICA.EU)
                            End If
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, CType(sngRiferimento, Single))
                            sngRiferimento = -1
                            str = lng_Gets(IDS.Attendere)
                            ' The buttons are hidden while waiting, so no key can arrive until
                            ' phase 5 shows them again or the procedure completes.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intSts = STS.WAITPHASE
                    End Select
                End If

            ' Nothing to do here: the state changes only through the io messages handled above.
            Case STS.WAITPHASE

            Case STS.WAITUSER
                If intKey > -1 Then
                    Select Case intKey
                        Case CTL.BTNESC
                            gblnAbortUser = True
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE

                        Case CTL.BTNOK
                            ' OK confirms with 1 and ESC cancels with 2, as in INPUTZERO.
                            io_SetValue(IOTODLL.AD_USER, 1)
                            intSts = STS.WAITPHASE
                    End Select
                End If

            Case STS.LAYOUTFINALE
                ' The state moves on before the message is built, and the call returns here; only
                ' ESC stays visible, and any key in WAITFINALE leaves the page.
                intSts = STS.WAITFINALE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                'messaggio
                If gblnAbortUser Or gblnAbortProc Then
                    ' IIf names who cancelled: the user when gblnAbortUser is set, otherwise the
                    ' program.
                    str = lng_Gets(IDS.Taratura_annullata) & vbLf & strTitle & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    str = lng_Gets(IDS.Taratura_completata) & vbLf & strTitle
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    'aggiorna fingerprint su file ini (senza verificare e senza mapping)
                    Dim intChk As Integer
                    ' After a successful calibration the checksum of the library ini file is
                    ' recomputed and written into the APP_FILELIB ini entry.
                    intChk = app_FileChksum(App.strPath & "AC788lib_gz.ini")
                    gauIni(INI.APP_FILELIB).Val = intChk
                    app_IniWriteVal(INI.APP_FILELIB)
                End If

            Case STS.WAITFINALE
                If intKey > -1 Then
                    blnOk = True
                    intSts = STS.done
                    ' The target page is worked out here, and blnOk loops straight into done,
                    ' which opens it.
                    pagNext = app_GotoPag(gPagp)
                End If

            Case STS.done
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                ' -1 matches no state, so no state runs on later calls unless a mode or io message
                ' sets one.
                intSts = -1
                app_StartPag(gPag, , pagNext)

        End Select

        If blnOk = True Then GoTo stsnext

    End Sub

End Module
