''' <summary>
''' Runs the scale autozero page as a state machine that is re-entered on each call with a mode:
''' init, jump to a state, a key press (the pressed control's index) or an io message. Init clears
''' the page, CtlSetup shows a title, an instruction and ESC/OK, and the io procedure for this
''' calibration starts with the standard parameter. The user's OK or ESC goes to the io layer as 1
''' or 2, and the io layer's completion message leads to the final result message. On success the
''' checksum of the library ini file is stored back into the ini settings.
''' </summary>
Module wTaratureVeloci
    ' The speed calibration's parameter.
    Private Enum TARATUREVELOCI
        standard = 0
    End Enum


    Dim strTitle As String = "(title)"
    Dim strMsgVal As String = "(msgval)"
    Private intSts As STS
    Private sng As Single, str As String


    ' CONTROLLI
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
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
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ' LAYOUT DEI CONTROLLI
    Private Function CtlSetup() As Integer
        Dim intCtl As Integer

        'testi
        strTitle = lng_Gets(IDS.Autozero_bilance)
        strMsgVal = lng_Gets(IDS.Rimuovere_le_bottiglie_in_oil_tracciante_ed_out_oil) & vbNewLine & lng_Gets(IDS.Premere_OK_per_continuare)

        app_InitCtls(CTL.last - 1)

        'titolo
        intCtl = CTL.LBLTITLE
        gCtl.Ctl(intCtl).Text = strTitle
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.TITLE, 10, 40, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)

        'messaggio operativo
        intCtl = CTL.LBLMSGVAL
        gCtl.Ctl(intCtl).Text = strMsgVal
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.MSG, 10, 70, -1, 60, BTNHORMAP.last, CODCOLOR.BLACK)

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
        ' Indices 0 to CTL.last - 1 cover all four controls; layout is suspended while they are
        ' added.
        For intCtl = 0 To CTL.last - 1
            gCtl.Ctl(intCtl).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(intCtl).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function

    ' AUTOMA DELLA TARATURA
    Public Sub wTaratureVeloci_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Dim pagNext As PAG
        'per comandi di input
        Dim intKey As Integer = -1
        'per comandi di io
        Dim intIoMsg As IOMSG = -1
        Dim intIoVal As Integer = -1

        ' Static and starting at -2, which no state uses, so only state changes are logged, the
        ' first one included.
        Static intStsPrev As Integer = -2
        Dim blnOk As Boolean

        'controllo parametri passati
        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then intKey = intParam
        If intMode = AUTOMA.IOMESSAGE Then intIoMsg = intParam : intIoVal = intOption
        If intIoMsg > -1 Then io_DebugString("     !app MSG: " & intIoMsg.ToString)

        ' Handled before the state switch, so completion moves to the final layout from any state;
        ' a result of 2 counts as a program abort unless the user pressed ESC.
        If intIoMsg = IOMSG.PROCEDURECOMPLETE Then
            If intIoVal = 2 AndAlso Not gblnAbortUser Then gblnAbortProc = True    ' se non è l'utente a voler uscire allora lo fa il programma
            intSts = STS.LAYOUTFINALE
        End If

stsnext:

        blnOk = False

        'gestione automa
        Application.DoEvents()
        If intSts <> intStsPrev Then intStsPrev = intSts : io_DebugString("   #app STS: " & intSts.ToString)
        Select Case intSts

            Case STS.init
                app_TogliControlli(fMain)

                blnOk = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False 'per evitare chiusura dopo il caricamento del file di taratura
                intSts = STS.STARTPROCEDURE
                blnOk = True

            Case STS.STARTPROCEDURE
                intSts = STS.INPUTZERO
                ' Returns without blnOk; the next key call is handled in INPUTZERO.
                io_GoProcedure(IOPROC.TARATUREVELOCI, TARATUREVELOCI.standard)

            Case STS.INPUTZERO
                If intKey > -1 Then
                    Select Case intKey
                        Case CTL.BTNESC
                            gblnAbortUser = True
                            ' ESC sends 2 and OK sends 1 to the io layer; both then wait in
                            ' WAITPHASE, which has no case and changes only on PROCEDURECOMPLETE.
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE
                        Case CTL.BTNOK
                            io_SetValue(IOTODLL.AD_USER, 1)
                            str = lng_Gets(IDS.Attendere)
                            ' The buttons are hidden while the io layer works, so no key arrives
                            ' until the final layout shows ESC.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intSts = STS.WAITPHASE
                    End Select
                End If

            Case STS.LAYOUTFINALE
                ' The call returns here; any key in WAITFINALE then leaves the page.
                intSts = STS.WAITFINALE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                'messaggio
                If gblnAbortUser Or gblnAbortProc Then
                    str = lng_Gets(IDS.Taratura_annullata) & vbLf & strTitle & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    str = lng_Gets(IDS.Taratura_completata) & vbLf & strTitle & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    'aggiorna fingerprint su file ini (senza verificare e senza mapping)
                    Dim intChk As Integer
                    ' Only after success is the library ini file's checksum recomputed and stored
                    ' in the APP_FILELIB entry.
                    intChk = app_FileChksum(App.strPath & "AC788lib_gz.ini")
                    gauIni(INI.APP_FILELIB).Val = intChk
                    app_IniWriteVal(INI.APP_FILELIB)
                End If

            Case STS.WAITFINALE
                If intKey > -1 Then
                    blnOk = True
                    intSts = STS.done
                    pagNext = app_GotoPag(gPagp)
                End If

            Case STS.done
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                ' -1 matches no state, so later calls run none unless a mode or io message sets
                ' one.
                intSts = -1
                app_StartPag(gPag, , pagNext)

        End Select

        If blnOk = True Then GoTo stsnext

    End Sub

End Module
