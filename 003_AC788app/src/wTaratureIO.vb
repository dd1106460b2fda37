''' <summary>
''' Runs the calibration page for one of four scales as a state machine that is re-entered on every
''' call to wTaratureTXX_Automa, with its state kept in module fields between calls. An INIT call
''' picks the scale from the current page, builds the controls through CtlSetup and starts the I/O
''' calibration procedure. Two OK presses then send two reference values to the I/O layer, converted
''' to EU units when the metric setting is EN. A PROCEDURECOMPLETE message moves it to the final
''' screen, which records the outcome in the ini entries. Any key there closes the page.
''' </summary>
Module wTaratureIO

    ''' <summary>
    ''' Placeholder texts; CtlSetup replaces them with localized strings before any control shows
    ''' them, and strTitle is reused later in the final messages.
    ''' </summary>
    Private strTitle As String = "(title)"
    Private strMsgZero As String = "(msgzero)"
    Private strMsgVal As String = "(msgval)"
    Private strVal As String = "(val)"
    Private strUdm As String = "(u)"

    ''' <summary>
    ''' Set only by the OK-input validation, and reset to False before each check, so a stale True
    ''' from the first value cannot pass the second.
    ''' </summary>
    Dim blnOkInput As Boolean = False

    ''' <summary>
    ''' Each value is an index into modAppLayout.gCtl.Ctl and is also the key code that KEYPC calls
    ''' pass in, so ESC arrives as 4 and OK as 5. last marks the count (6) and is not a control.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        TXTVAL
        LBLVALUDM
        BTNESC
        BTNOK
        last
    End Enum

    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        INPUTZERO
        INPUTGAIN
        WAITPHASE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Persists across calls, so each key or I/O message resumes the step reached by the previous
    ''' call.
    ''' </summary>
    Private intSts As STS
    Private sngRiferimento As Single
    Private sng As Single                               'gsng di appoggio
    Private str As String

    ''' <summary>
    ''' Chosen in the init state from the page and then read by CtlSetup, the procedure start, the
    ''' unit conversion and the choice of ini slot.
    ''' </summary>
    Private qualetaratura As modIo.ADCVAL

    ''' <summary>
    ''' Fills the texts for the current scale, then lays out and attaches all six controls.
    ''' qualetaratura must already be set, or the title, value and unit keep their placeholders.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        strMsgZero = modLingue.lng_Gets(modLingue.IDS.Appoggiare_il_primo_peso_di_riferimento) _
            & " " & modLingue.lng_Gets(modLingue.IDS.ed) _
            & " " & modLingue.lng_Gets(modLingue.IDS.inserire_il_valore) _
            & " " & modLingue.lng_Gets(modLingue.IDS.Premere_OK_per_confermare)
        strMsgVal = modLingue.lng_Gets(modLingue.IDS.Appoggiare_il_secondo_peso_di_riferimento) _
            & " " & modLingue.lng_Gets(modLingue.IDS.ed) _
            & " " & modLingue.lng_Gets(modLingue.IDS.inserire_il_valore) _
            & " " & modLingue.lng_Gets(modLingue.IDS.Premere_OK_per_confermare)

        ' Refrigerant shows a PESOK unit and the other three show CAPACITA; the entered values are
        ' later converted with PESOK or PESO instead.
        Select Case qualetaratura
            Case modIo.ADCVAL.B1_REFRIGERANTE
                strTitle = modLingue.lng_Gets(modLingue.IDS.Taratura_bilancia_bombola)
                strVal = "0"
                strUdm = modAppLayout.app_GetsUdm(modAppLayout.DIMENSION.PESOK)

            Case modIo.ADCVAL.B2_OLIOIN
                strTitle = modLingue.lng_Gets(modLingue.IDS.Taratura_bilancia_in_oil)
                strVal = "0"
                strUdm = modAppLayout.app_GetsUdm(modAppLayout.DIMENSION.CAPACITA)

            Case modIo.ADCVAL.B3_OLIOOUT
                strTitle = modLingue.lng_Gets(modLingue.IDS.Taratura_bilancia_out_oil)
                strVal = "0"
                strUdm = modAppLayout.app_GetsUdm(modAppLayout.DIMENSION.CAPACITA)

            Case modIo.ADCVAL.B4_TRACCIANTE
                strTitle = modLingue.lng_Gets(modLingue.IDS.Taratura_bilancia_tracciante)
                strVal = "0"
                strUdm = modAppLayout.app_GetsUdm(modAppLayout.DIMENSION.CAPACITA)
        End Select

        'inizializzo i controlli immagine
        modAppLayout.app_InitCtls(CInt(CTL.last) - 1)
        'titolo
        i = CInt(CTL.LBLTITLE)
        modAppLayout.gCtl.Ctl(i).Text = strTitle
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.TITLE, 10, 40, -1, -1, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1)
        'messaggio
        i = CInt(CTL.LBLMSGVAL)
        modAppLayout.gCtl.Ctl(i).Text = strMsgZero
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.MSG, 10, 70, -1, 60, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1)
        'textbox valore
        i = CInt(CTL.TXTVAL)
        modAppLayout.gCtl.Ctl(i).Text = strVal
        ' The value box sits at x 170, y 150 and is 90 wide; the unit label below is placed 100 to
        ' the right and 7 lower so it lines up with the box text.
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.TXT, 10 * 17, 10 * 15, 90, -1, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1)
        'label udm
        i = CInt(CTL.LBLVALUDM)
        modAppLayout.gCtl.Ctl(i).Text = strUdm
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.UDM, 10 * 27, 10 * 15 + 7, -1, -1, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1)
        'btn esc
        i = CInt(CTL.BTNESC)
        modAppLayout.gCtl.Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Esc)
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, modAppLayout.BTNHORMAP.ESC, modAppLayout.CODCOLOR.BLACK, -1)
        'btn ok
        i = CInt(CTL.BTNOK)
        modAppLayout.gCtl.Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Ok)
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, modAppLayout.BTNHORMAP.OK, modAppLayout.CODCOLOR.BLACK, -1)

        'attacco al form
        modMain.fMain.SuspendLayout()
        ' Attaches indices 0 to 5, one per CTL member before last, inside the suspended layout so
        ' the form lays out only once when ResumeLayout runs.
        For i = 0 To CInt(CTL.last) - 1
            modAppLayout.gCtl.Ctl(i).ctl.Visible = True
            modMain.fMain.Controls.Add(modAppLayout.gCtl.Ctl(i).ctl)
        Next i
        modMain.fMain.ResumeLayout(False)

    End Function


    ''' <summary>
    ''' The page's single entry point. intMode says why it was called: INIT restarts, GOTOSTS forces
    ''' a state, KEYPC delivers a control index in intParam, and IOMESSAGE delivers an I/O message
    ''' in intParam with intOption.
    ''' </summary>
    Public Sub wTaratureTXX_Automa( _
        Optional ByVal intMode As modApp.AUTOMA = modApp.AUTOMA.none, _
        Optional ByVal intParam As Integer = -1, _
        Optional ByVal intOption As Integer = -1 _
        )

        ' Starts at -2, which no state equals, so the first pass always logs a state change. It
        ' keeps its value across calls.
        Static intPrevSts As Integer = -2

        Dim intNxtAu As modApp.PAG              'x pagina di prossimo avvio
        Dim [dim] As modAppLayout.DIMENSION

        Dim blnExit As Boolean
        Dim intNewKey As Integer = -1           'tasto premuto di (escape o ok)
        ' -1 means no message. It stays -1 for every mode except IOMESSAGE, so the trace and the
        ' PROCEDURECOMPLETE check below are skipped.
        Dim itIoMsg As modIo.IOMSG = CType(-1, modIo.IOMSG)         '-1 = nessuno
        Dim inioption As Integer

        'init vars
        inioption = -1

        '....imposto variabili di stato
        If intMode = modApp.AUTOMA.INIT Then intSts = STS.init
        ' Any integer is accepted as a state; a value with no matching Case just leaves the loop
        ' on its first pass.
        If intMode = modApp.AUTOMA.GOTOSTS Then intSts = CType(intParam, STS)
        If intMode = modApp.AUTOMA.KEYPC Then intNewKey = intParam
        If intMode = modApp.AUTOMA.IOMESSAGE Then
            itIoMsg = CType(intParam, modIo.IOMSG)
            inioption = intOption
        End If

        'traccio
        If itIoMsg > -1 Then modIo.io_DebugString("     !app MSG: " & itIoMsg.ToString, False)

        '... stato da io...
        If itIoMsg = modIo.IOMSG.PROCEDURECOMPLETE Then
            ' Option 2 flags a program abort unless the user already aborted. Either way the page
            ' jumps to the final screen, even from an input state.
            If inioption = 2 Then If modApp.gblnAbortUser = False Then modApp.gblnAbortProc = True
            intSts = STS.LAYOUTFINALE
        End If



        ' blnExit set to True means run the loop again at once with the new state; left False, the
        ' call returns and the page waits for the next key or message.
        Do
            blnExit = False

            'necessario x far funzionare progress barstatus msgbox ecc ecc
            Application.DoEvents()

            '....traccio   cambio di stato
            If intSts <> intPrevSts Then
                intPrevSts = intSts
                modIo.io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            '.... eseguo stato.....
            Select Case intSts

                ' Clears the form and maps page T10 to T40 to scales 1 to 4. For any other page
                ' qualetaratura keeps its earlier value.
                Case STS.init
                    'reset controlli
                    modAppLayout.app_TogliControlli(modMain.fMain, False)

                    'reset ctl specifici cosa stavo facendo
                    Select Case modApp.gPag
                        Case modApp.PAG.T10
                            qualetaratura = modIo.ADCVAL.B1_REFRIGERANTE
                        Case modApp.PAG.T20
                            qualetaratura = modIo.ADCVAL.B2_OLIOIN
                        Case modApp.PAG.T30
                            qualetaratura = modIo.ADCVAL.B3_OLIOOUT
                        Case modApp.PAG.T40
                            qualetaratura = modIo.ADCVAL.B4_TRACCIANTE
                    End Select
                    'layout
                    blnExit = True
                    ' Chains straight into LAYOUT and then STARTPROCEDURE in the same call.
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    modApp.gblnOnChangePag = False
                    'goto prossimo stato
                    intSts = STS.STARTPROCEDURE
                    blnExit = True


                ' The state is advanced before the I/O call, and since blnExit stays False the
                ' call returns and waits for input.
                Case STS.STARTPROCEDURE
                    intSts = STS.INPUTZERO
                    modIo.io_GoProcedure(modIo.IOPROC.TARATURE, CInt(qualetaratura))
                    modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Focus()

                ' Keys other than ESC and OK are ignored here, so the state does not change.
                Case STS.INPUTZERO
                    If intNewKey > -1 Then
                        Select Case intNewKey
                            Case CInt(CTL.BTNESC)
                                blnExit = True
                                intNxtAu = modApp.app_GotoPag(modApp.gPagp)
                                intSts = STS.done
                            Case CInt(CTL.BTNOK)
                                modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Focus()
                                ' Trailing spaces are trimmed and a decimal comma becomes a point,
                                ' so "1,5 " is checked as "1.5".
                                str = modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Text.TrimEnd(" "c)
                                str = str.Replace(","c, "."c)
                                blnOkInput = False

                                'controlliamo la validita
                                If str <> "" Then
                                    ' Rejected inputs are an empty string, a non-numeric string,
                                    ' and a negative number such as "-2".
                                    If modApp.app_IsNumericString(str) Then
                                        sngRiferimento = CSng(str)
                                        If sngRiferimento >= 0 Then blnOkInput = True
                                    End If
                                End If

                                'se input non ok
                                If blnOkInput = False Then
                                    ' On bad input the sub returns with the state unchanged, so
                                    ' the next OK press checks the box again.
                                    modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, modLingue.lng_Gets(modLingue.IDS.Il_valore_non_e_corretto), 2000, False, "")
                                    modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Focus()
                                    Exit Sub
                                End If

                                'se unita di misura = en converto in eu
                                Select Case qualetaratura
                                    Case modIo.ADCVAL.B1_REFRIGERANTE
                                        [dim] = modAppLayout.DIMENSION.PESOK
                                    Case modIo.ADCVAL.B2_OLIOIN, modIo.ADCVAL.B3_OLIOOUT, modIo.ADCVAL.B4_TRACCIANTE
                                        [dim] = modAppLayout.DIMENSION.PESO
                                End Select
                                ' The value goes to the I/O layer in EU units, so with the EN
                                ' setting it is converted first.
                                If modApp.gidMetrica = modApp.GMETRICA.EN Then
                                    sngRiferimento = modAppLayout.app_ValConvert(sngRiferimento, [dim], _
                                        modApp.GMETRICA.EN, modApp.GMETRICA.EU)
                                End If

                                ' The first reference weight is passed through AD_FLOATVALUE1, the
                                ' same slot the second value uses below.
                                modIo.io_SetValue(modIo.IOTODLL.AD_FLOATVALUE1, sngRiferimento)
                                ' Set to -1 after sending; nothing reads it before the next input
                                ' overwrites it.
                                sngRiferimento = -1

                                modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Text = ""
                                ' The prompt switches to the second weight once the first is taken.
                                modAppLayout.gCtl.Ctl(CInt(CTL.LBLMSGVAL)).ctl.Text = strMsgVal
                                ' The message height changes together with the text for the
                                ' second-weight prompt.
                                modAppLayout.gCtl.Ctl(CInt(CTL.LBLMSGVAL)).ctl.Height = 58
                                intSts = STS.INPUTGAIN

                        End Select
                    End If

                ' Same checks and conversion as INPUTZERO, but the box is not cleared and ESC
                ' leads to the calibration menu rather than the previous page.
                Case STS.INPUTGAIN
                    If intNewKey > -1 Then
                        Select Case intNewKey
                            Case CInt(CTL.BTNESC)
                                blnExit = True
                                intNxtAu = modApp.app_GotoPag(modApp.PAG.MENUTARATURE)
                                intSts = STS.done
                            Case CInt(CTL.BTNOK)
                                str = modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Text.TrimEnd(" "c)
                                str = str.Replace(","c, "."c)

                                blnOkInput = False

                                'controlliamo la validita
                                If str <> "" Then
                                    If modApp.app_IsNumericString(str) Then
                                        sngRiferimento = CSng(str)
                                        If sngRiferimento >= 0 Then blnOkInput = True
                                    End If
                                End If

                                'se input non ok
                                If blnOkInput = False Then
                                    modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, modLingue.lng_Gets(modLingue.IDS.Il_valore_non_e_corretto), 2000, False, "")
                                    modAppLayout.gCtl.Ctl(CInt(CTL.TXTVAL)).ctl.Focus()
                                    Exit Sub
                                End If

                                'se unita di misura = en converto in eu
                                Select Case qualetaratura
                                    Case modIo.ADCVAL.B1_REFRIGERANTE
                                        [dim] = modAppLayout.DIMENSION.PESOK
                                    Case modIo.ADCVAL.B2_OLIOIN, modIo.ADCVAL.B3_OLIOOUT, modIo.ADCVAL.B4_TRACCIANTE
                                        [dim] = modAppLayout.DIMENSION.PESO
                                End Select
                                If modApp.gidMetrica = modApp.GMETRICA.EN Then
                                    sngRiferimento = modAppLayout.app_ValConvert(sngRiferimento, [dim], modApp.GMETRICA.EN, modApp.GMETRICA.EU)
                                End If

                                modIo.io_SetValue(modIo.IOTODLL.AD_FLOATVALUE1, sngRiferimento)

                                ' WAITPHASE has no Case, so every later call does nothing until
                                ' PROCEDURECOMPLETE moves the page to LAYOUTFINALE.
                                intSts = STS.WAITPHASE

                        End Select
                    End If

                ' Shows only ESC on abort and only OK on success. Because blnExit stays False, the
                ' result stays on screen until a key arrives in WAITFINALE.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                    modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True

                    ' The message names the cause: the user text if gblnAbortUser is set, the
                    ' program text otherwise.
                    If modApp.gblnAbortUser Or modApp.gblnAbortProc Then
                        str = modLingue.lng_Gets(modLingue.IDS.Taratura_annullata) & vbLf & strTitle & vbLf & _
                            "(" & CStr(IIf(modApp.gblnAbortUser, _
                            modLingue.lng_Gets(modLingue.IDS.utente), _
                            modLingue.lng_Gets(modLingue.IDS.programma))) & ")"

                        modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        ' Ini slots 17 to 20 hold the last calibration date of scales 1 to 4; it
                        ' stays -1 if no scale matches, and then no date is written.
                        Dim iu As Integer = -1
                        'display ctrl
                        modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                        modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                        Select Case qualetaratura
                            Case modIo.ADCVAL.B1_REFRIGERANTE
                                iu = 17
                            Case modIo.ADCVAL.B2_OLIOIN
                                iu = 18
                            Case modIo.ADCVAL.B3_OLIOOUT
                                iu = 19
                            Case modIo.ADCVAL.B4_TRACCIANTE
                                iu = 20
                        End Select

                        ' Day and month are padded to two digits, while the year keeps all its
                        ' digits under the 00 format.
                        If iu > -1 Then
                            'scrivo data in legenda ini
                            modApp.gauIni(iu).Val = String.Format("{0:00}-{1:00}-{2:00}", _
                                Now.Day, Now.Month, Now.Year)
                            modApp.app_IniWriteVal(iu)
                        End If

                        str = modLingue.lng_Gets(modLingue.IDS.Taratura_completata) & vbLf & strTitle
                        modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, str, -1, False, "")

                        'ricalcolo chsu
                        iu = modApp.app_FileChksum(modApp.App.strPath & "AC788lib_gz.ini")
                        ' The checksum is computed over the ini file after the date was written
                        ' and is stored in slot 21.
                        modApp.gauIni(21).Val = CStr(iu)
                        modApp.app_IniWriteVal(21)
                    End If

                ' Any key index ends the page, whichever button is showing.
                Case STS.WAITFINALE
                    If intNewKey > -1 Then
                        blnExit = True
                        intSts = STS.done
                        intNxtAu = modApp.app_GotoPag(modApp.gPagp)
                    End If


                ' Closes any open message box or progress bar, puts the I/O back to idle and sets
                ' the state to -1, so only a new INIT call restarts the page.
                Case STS.done
                    If modAppLayout.gblnMsgBoxView Then modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                    If modAppLayout.gblnPrgBarView Then modAppLayout.app_ProgressBar(False, modAppLayout.PROGRESSTYP.SETUP, 0, 100)
                    modIo.io_GoProcedure(modIo.IOPROC.IDLE, 0)
                    'reimposto lo stato a init
                    intSts = CType(-1, STS)
                    'gestione automa
                    modApp.app_StartPag(CInt(modApp.gPag), -1, CInt(intNxtAu))

            End Select

            ' States that leave blnExit False end this call.
            If Not blnExit Then Exit Do
        Loop

        Return
    End Sub

End Module
