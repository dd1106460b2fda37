' Runs a screen for the VACUUM, CIRCUIT and CHARGE tests, whose steps are carried out by a
' procedure in the DLL and reached through the io_ calls. Callers drive wCollaudi_Automa: mode 1
' restarts it, mode 3 passes the index of a pressed control, and mode 4 passes a DLL message.
' Messages change the shared state intSts, and a loop in the same call then runs the state
' machine. Layout and control stay tied to the order of the CTL enum. While a procedure runs, a
' 200 ms timer draws five live sensor readings through TextOut.
Option Explicit On 
Module wCollaudi
#Region "COSTANTI e STRUTTURE"
    ''' <summary>
    ''' States of wCollaudi_Automa. The code also stores -1 in intSts and -2 in intOldSts; neither
    ''' matches any case, so the loop does nothing until mode 1 or mode 2 sets a real state.
    ''' </summary>
    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAIT_ENTER_VALUE
        WAITPHASE
        WAITUSER
        WAITUSER_TOGGLE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Loop, Charging and Recycle are aliases with the same values as CIRCUIT, CHARGE and RECOVERY.
    ''' gModeTrial is passed as an integer to io_GoProcedure, so these values are what the DLL
    ''' receives.
    ''' </summary>
    Public Enum GIDTRIAL
        VACUUM = 0
        CIRCUIT
        CHARGE
        RECOVERY
        [Loop] = CIRCUIT
        Charging = CHARGE
        Recycle = RECOVERY
    End Enum
    ''' <summary>
    ''' Indices into gCtl.Ctl. The order is fixed: each PICn must equal BTNn + 3, because CtlSetup
    ''' lays out the icons at i + 3. The value of last is the number of controls, which is 16.
    ''' </summary>
    Private Enum CTL
        BTN0 = 0
        BTN1
        BTN2
        PIC0
        PIC1
        PIC2
        LBLTITLE
        LBLMSG
        LBLMSG2
        LBLVAL
        LBLVALDES
        LBLVALUDM
        TXTINPUT
        LBLINPUTUDM
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Chooses how a DATVALUECHANGED message reads gauDat(0).s: as seconds shown as m:ss, or as a
    ''' charged weight. Phase start messages set it.
    ''' </summary>
    Private Enum STSVALUE
        DATA_CHANGE_TIME = 0
        DATA_CHANGE_GAS
    End Enum
    ''' <summary>
    ''' VALF draws a white value on a black field. VALA draws a caption in a white box with a black
    ''' border.
    ''' </summary>
    Public Enum TIPOVAL
        VALF = 0
        VALA = 1
    End Enum
#End Region
#Region "DATI"
    ''' <summary>
    ''' Created again at each procedure start, with any earlier instance disabled and disposed
    ''' first. The done state disposes it.
    ''' </summary>
    Private WithEvents tmrTestCollaudi As Timer
    ''' <summary>
    ''' True from procedure start until the first tick. While it is True, TextOut builds its cached
    ''' format and sizes, so it must be True for the first TextOut calls.
    ''' </summary>
    Private blnUnaVolta As Boolean
#End Region

    Public gModeTrial As GIDTRIAL

    Private intSts As STS
    Private intStsValue As STSVALUE
    ''' <summary>
    ''' Shared by the automa and the message code. Inside wCollaudi_Automa, i and str are these
    ''' module fields, not locals.
    ''' </summary>
    Private str As String, i As Int32
    Private sngLimRef As Single
    Private sng As Single
    ''' <summary>
    ''' Default vacuum time, read from gauDat(0).s when the vacuum entry phase starts. It is shown
    ''' to the user as the starting text of the input box.
    ''' </summary>
    Private intTimeVuotoDefault As Integer

    'Inizializza i controlli del Layout  ********************************************************************************************************************************
    Private Function CtlSetup() As Int32
        Dim i As Int32
        Dim y As Int32
        Dim h As Int32
        Dim x As Int32
        Dim wdt As Int32
        Dim ctr As Int32
        Dim w As Int32
        Dim gap As Int32
        Dim WdtBtn As Int32
        Dim strTitle As String = Nothing

        ' The argument is CTL.last - 1, which is 15, the highest control index.
        Call app_InitCtls(CInt(CTL.last) - 1)

        i = CInt(CTL.BTN0)
        gCtl.Ctl(i).Text = "EV3"
        i = CInt(CTL.BTN1)
        gCtl.Ctl(i).Text = "EV16"
        i = CInt(CTL.BTN2)
        gCtl.Ctl(i).Text = "EV14"

        ' ctr is left at CTL.BTN2, which is 2, so the loop below places the three valve buttons
        ' and their three icons.
        ctr = i

        x = 138 : wdt = 195
        ' The column step is (195 - 138) \ 3 = 19.
        w = (wdt - x) \ 3
        h = 20
        WdtBtn = 240

        gap = 10
        For i = 0 To ctr
            ' All three buttons are in row 0 (i \ 3 = 0), so y is 30 and they are placed at 50.
            ' Columns are 138, 157 and 176 plus the gap of 10, giving 148, 167 and 186.
            y = 30 + (30 + 120) * (i \ 3)
            x = 138 + CInt(i Mod 3) * w
            Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNV, 20 + y, gap + x, WdtBtn, h, CType(-1, BTNHORMAP), CODCOLOR.BLACK, -1)
            y = 5 + (30 + 120) * (i \ 3)
            ' The icon for button i is control i + 3 (PIC0 to PIC2). It sits 25 pixels higher than
            ' its button, at 25.
            Call app_LayoutAndSetCtl(i + 3, CTLLAYOUTTYPE.BTNVPICMINI, 20 + y, gap + x, 20, 20, CType(-1, BTNHORMAP), CODCOLOR.BLACK, -1)
        Next

        Select Case gModeTrial
            Case GIDTRIAL.VACUUM
                strTitle = lng_Gets(IDS.Test_vuoto)
            Case GIDTRIAL.CIRCUIT
                strTitle = lng_Gets(IDS.Test_circuito)
            Case GIDTRIAL.CHARGE
                strTitle = lng_Gets(IDS.Test_carica)
        End Select

        'TITLE  
        i = CInt(CTL.LBLTITLE)
        gCtl.Ctl(i).Text = strTitle
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'MSG
        i = CInt(CTL.LBLMSG)
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 115, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        'MSG2
        i = CInt(CTL.LBLMSG2)
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 102, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, -1)


        'DES e VAL
        i = CInt(CTL.LBLVALDES)
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 10 + 130, 159, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        gCtl.Ctl(i).ctl.BackColor = Color.AliceBlue
        i = CInt(CTL.LBLVAL)
        gCtl.Ctl(i).Text = ""
        ' The value field is 60 wide for VACUUM and 80 for the other tests. The unit labels below
        ' are placed 10 past that width, so these widths must stay in step.
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140, CInt(IIf(gModeTrial = GIDTRIAL.VACUUM, 60, 80)), -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.LBLVALUDM)
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 167 + 10 + CInt(IIf(gModeTrial = GIDTRIAL.VACUUM, 60, 80)), 147, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.TXTINPUT)
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 167, 140, 50, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3)
        ' Restricts the input box to numbers. Its text is later parsed in the WAIT_ENTER_VALUE
        ' state.
        CType(gCtl.Ctl(i).ctl, clsTxtMobile).IsNumeric = True
        i = CInt(CTL.LBLINPUTUDM)
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 167 + 10 + 0 + CInt(IIf(gModeTrial = GIDTRIAL.VACUUM, 60, 80)), 147, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        i = CInt(CTL.BTNESC) : gCtl.Ctl(i).Text = lng_Gets(IDS.Esc) : Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        i = CInt(CTL.BTNOK) : gCtl.Ctl(i).Text = lng_Gets(IDS.Ok) : Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        ' Layout is suspended while the controls are added, so the form is laid out once.
        fMain.SuspendLayout()
        For i = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        'CONTROLLI COMMON DA NON CANCELLARE (inizializzazione commune vedi ApplaySetCtl())
        gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
        fMain.ResumeLayout(False)

    End Function

    '************************************************************************************************************************************
    '*********************************** AUTOMA *****************************************************************************************
    '************************************************************************************************************************************
    Sub wCollaudi_Automa(Optional ByVal intMode As Int32 = 0, Optional ByVal intParam As Int32 = -1, Optional ByVal intOption As Int32 = -1)
        ' Tracks the last state seen by the loop. The done state resets it to -2.
        Static intOldSts As STS = CType(-2, STS)
        Dim blnCont As Boolean
        Dim intPhaseID As FSID
        Dim msg As IOMSG
        Dim intRefresh As Int32
        Dim intParam1 As Int32 = -1, intParam2 As Int32 = -1
        Dim pag As PAG = PAG.init
        Dim intOptBtnsMask As Integer

        intRefresh = -1
        msg = CType(-1, IOMSG)
        intParam1 = -1 : intParam2 = -1

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            intRefresh = intParam
        End If
        If intMode = 4 Then
            'utilizzato per i messaggi in arrivo dalla DLL
            msg = CType(intParam, IOMSG)
            intParam1 = intOption
        End If

        ' For these messages the high 16 bits of the argument are a button mask and the low 16
        ' bits are the code. For example, &H30007 shows both ESC (&H20000) and OK (&H10000) and
        ' leaves code 7.
        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Or msg = IOMSG.FASE_START Then
            intOptBtnsMask = intParam1 And &HFFFF0000

            intParam1 = intParam1 And &HFFFF

            'abilita/disabilita i pulsanti
            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = (intOptBtnsMask And &H20000) <> 0
            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = (intOptBtnsMask And &H10000) <> 0
        End If

        If msg = IOMSG.FASE_START Then
            intPhaseID = CType(intParam1, FSID)

            ' Any progress bar from the previous phase is closed when a new phase starts.
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            io_DebugString("       *app PHA: " & intPhaseID.ToString, False)
            ' Fetches the text the DLL sent with the phase and shows it in the debug label.
            io_GetString(0, gstrMsgFromDll)

            fMain.lblDbgString.Text = gstrMsgFromDll

            Select Case intPhaseID
                Case FSID.TEST_VUOTO_ENTER
                    Call app_PageSign("CF1")

                    'modifica label
                    'label vuoto
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    ' The DLL's current value is used as the default vacuum time in minutes. It is
                    ' padded to three characters in the input box.
                    intTimeVuotoDefault = CInt(gauDat(0).s)
                    'dopo si deve attendere un valore da immmettere
                    intSts = STS.WAIT_ENTER_VALUE

                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Tempo_di_vuoto)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLMSG)).ctl.Text = lng_Gets(IDS.Inserire_il_tempo_di_vuoto)
                    gCtl.Ctl(CInt(CTL.LBLMSG)).ctl.BackColor = Color.Orange
                    gCtl.Ctl(CInt(CTL.LBLMSG)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.TXTINPUT)).ctl.Text = intTimeVuotoDefault.ToString.PadRight(3, " "c)
                    gCtl.Ctl(CInt(CTL.TXTINPUT)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLINPUTUDM)).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CInt(CTL.LBLINPUTUDM)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.TXTINPUT)).ctl.Focus()
                Case FSID.TEST_VUOTO
                    Call app_PageSign("CF2")

                    ' During the vacuum phase, later value messages are shown as a time.
                    intStsValue = STSVALUE.DATA_CHANGE_TIME

                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Text = "..."
                    gCtl.Ctl(CInt(CTL.LBLVALDES)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLVALDES)).ctl.Text = lng_Gets(IDS.tempo)

                Case FSID.TEST_VUOTO_LEAK
                    Call app_PageSign("CF3")

                    intStsValue = STSVALUE.DATA_CHANGE_TIME

                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Text = "..."
                    gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLVALDES)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLVALDES)).ctl.Text = lng_Gets(IDS.tempo)

                ' During the charge phase, value messages are stored in gsngRefrigeranteCaricato
                ' and shown as a weight. ESC stays available in WAITUSER.
                Case FSID.TEST_CARICA
                    'TEST GAS
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    intSts = STS.WAITUSER

                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Carica_in_corso)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.LBLVALUDM)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLVALUDM)).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Text = "..."
                    gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.LBLVALDES)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLVALDES)).ctl.Text = lng_Gets(IDS.Caricato)

                ' Shows the three valve buttons and their icons, with OK and ESC. A press is
                ' forwarded to the DLL in WAITUSER.
                Case FSID.TEST_CIRCUITO
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    intSts = STS.WAITUSER

                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True : gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True 'tenedolo anche per questa pagina
                    gCtl.Ctl(CInt(CTL.BTN0)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.BTN1)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.BTN2)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.PIC0)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.PIC1)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.PIC2)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.LBLMSG2)).ctl.Text = lng_Gets(IDS.Premere_OK_per_aprire_valvole)
                    gCtl.Ctl(CInt(CTL.LBLMSG2)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Test_circuito)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

            End Select
        End If

        ' The argument is the total length of the phase. It sets the progress bar maximum and is
        ' kept as text for the elapsed/total label.
        If msg = IOMSG.INTERVALTIME Then
            gstrTTime = intParam1.ToString
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intParam1)
        End If

        ' Elapsed-time ticks update the bar only while it is visible.
        If msg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = intParam1.ToString & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intParam1, 100)
            End If
        End If

        If msg = IOMSG.DATVALUECHANGED Then
            'msg da dll
            'se in TLine10 passa il min poi converti in TLine10 in ss

            Dim strTLine10 As String = "---"

            Select Case intStsValue

                ' Seconds are shown as m:ss. For example, 125 gives Floor(125 / 60) = 2 and 125
                ' Mod 60 = 5, which is "2:05". The d2 format pads the seconds to two digits.
                Case STSVALUE.DATA_CHANGE_TIME
                    sng = gauDat(0).s
                    sng = sng
                    i = CInt(Math.Floor(CDbl(sng / 60)))
                    strTLine10 = i.ToString & ":" & String.Format("{0,0:d2}", CInt((sng Mod 60)))
                Case STSVALUE.DATA_CHANGE_GAS
                    'quale/valore
                    gsngRefrigeranteCaricato = gauDat(0).s
                    strTLine10 = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato, False, CType(-1, ADCVAL), 0)

            End Select

            Try

                ' Only option 0 updates the value label. Any other value is formatted but not
                ' shown. A failure is only written to the debug string.
                Select Case intOption
                    Case 0
                        gCtl.Ctl(CInt(CTL.LBLVAL)).ctl.Text = strTLine10
                End Select

            Catch ex As Exception

                Call io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)", False)
            End Try

        End If


        ' Result codes 2 and 3 mark the procedure as aborted by the program, unless the user
        ' already aborted it. Code 3 leads to the high-pressure cancel message in LAYOUTFINALE.
        ' The loop below shows that final screen in the same call.
        If msg = IOMSG.PROCEDURECOMPLETE Then
            If intParam1 = 2 Or intParam1 = 3 Then
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                    gblnAbortProcId = intParam1
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If

        Select Case msg

            Case IOMSG._ERROR
                Select Case intParam1

                    ' For code 7, the current pressure is shown in the unit set chosen by
                    ' gidMetrica.
                    Case 7
                        'alta pressione
                        sng = gauDat(0).s

                        Dim tudm As String
                        If gidMetrica = GMETRICA.EN Then
                            tudm = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        Else
                            tudm = app_GetsUdm(DIMENSION.PRESSIONE)
                        End If

                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                        String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng, False, CType(-1, ADCVAL), 0)) & _
                        " " & tudm & vbLf & lng_Gets(IDS.Controllare_collegamenti) & "."

                    Case 11

                        str = lng_Gets(IDS.Vuoto_completato) & vbLf & lng_Gets(IDS.Test_tenuta_fallito)

                End Select

                ' The alarm stays up until a later control press in WAITUSER closes it.
                Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")

                intSts = STS.WAITUSER

        End Select

        ' A state that sets blnCont runs the next state in the same call. For example, init, then
        ' LAYOUT, then STARTPROCEDURE all run in one call. The other states return and wait for
        ' the next call.
        Do
            blnCont = False
            ' Lets the form process pending events on each pass, so layout changes are drawn
            ' before the procedure continues.
            Application.DoEvents()
            If intSts <> intOldSts Then
                intOldSts = intSts
            End If
            Select Case intSts

                Case STS.init
                    'call togliControlli senza init
                    Call app_TogliControlli(fMain, False)
                    blnCont = True
                    ' Clears all abort flags before a new run, because LAYOUTFINALE reads them to
                    ' choose its message.
                    gblnAbortProc = False : gblnAbortUser = False
                    gblnAbortProcId = 0


                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    Call CtlSetup()

                    gblnOnChangePag = False
                    blnCont = True

                    intSts = STS.STARTPROCEDURE

                    fMain.lblDbg.Visible = False : fMain.lblCount.Visible = False : fMain.lblDbg1.Visible = False : fMain.lblDbg2.Visible = False

                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE

                    ' Starts the DLL procedure for the current test mode. The state moves on to
                    ' RUNPROCEDURE before the call is made.
                    Call io_GoProcedure(IOPROC.COLLAUDO, CInt(gModeTrial))

                    'timer tipo wMain
                    If tmrTestCollaudi IsNot Nothing Then
                        tmrTestCollaudi.Enabled = False
                        tmrTestCollaudi.Dispose()
                    End If
                    tmrTestCollaudi = New Timer
                    tmrTestCollaudi.Enabled = False
                    tmrTestCollaudi.Interval = 200
                    tmrTestCollaudi.Enabled = True


                    blnUnaVolta = True

                Case STS.RUNPROCEDURE
                    ' Moves on only when a later mode 4 call brings PROCEDURESTART.
                    If msg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                Case STS.WAITPHASE
                    'niente. aspetta
                Case STS.WAITUSER
                    ' A press counts only if its index is valid and the control is visible, so
                    ' buttons hidden by the mask are ignored. An open message box is closed on the
                    ' first press.
                    If intRefresh > -1 And intRefresh < CInt(CTL.last) Then
                        If gCtl.Ctl(intRefresh).ctl.Visible Then
                            If gblnMsgBoxView Then
                                Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                                gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            End If

                            Select Case intRefresh
                                Case CInt(CTL.BTNOK)
                                    'OK
                                    Call io_SetValue(IOTODLL.AD_USER, 1)
                                    ' In the circuit test, OK and ESC swap the hint between
                                    ' opening and closing the valves.
                                    If gModeTrial = GIDTRIAL.CIRCUIT Then
                                        gCtl.Ctl(CInt(CTL.LBLMSG2)).ctl.Text = lng_Gets(IDS.Premere_ESC_per_chiudere_valvole)
                                    End If

                                Case CInt(CTL.BTNESC)
                                    'ESC
                                    Call io_SetValue(IOTODLL.AD_USER, 2)
                                    If gModeTrial = GIDTRIAL.CIRCUIT Then
                                        gCtl.Ctl(CInt(CTL.LBLMSG2)).ctl.Text = lng_Gets(IDS.Premere_OK_per_aprire_valvole)
                                    End If

                                Case CInt(CTL.BTN0)
                                    ' The valve buttons send 6, 7 and 8 to the DLL. OK sends 1 and
                                    ' ESC sends 2.
                                    Call io_SetValue(IOTODLL.AD_USER, 4 + 2)

                                Case CInt(CTL.BTN1)
                                    Call io_SetValue(IOTODLL.AD_USER, 4 + 3)

                                Case CInt(CTL.BTN2)
                                    Call io_SetValue(IOTODLL.AD_USER, 4 + 4)
                            End Select
                        End If
                    End If

                Case STS.WAIT_ENTER_VALUE
                    ' Unlike WAITUSER, this state does not check whether the pressed control is
                    ' visible.
                    If intRefresh > -1 And intRefresh < CInt(CTL.last) Then
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                        End If

                        Select Case intRefresh
                            Case CInt(CTL.BTNOK)

                                'OK
                                str = gCtl.Ctl(CInt(CTL.TXTINPUT)).ctl.Text
                                str = str.TrimEnd(" "c)
                                str = str.Replace(CChar(","c), CChar("."c))

                                ' An empty or non-numeric entry is ignored. The trailing pad
                                ' spaces were removed and a comma was turned into a point before
                                ' this.
                                If IsNumeric(str) Then
                                    sng = CSng(str)
                                    ' The value is written before confirmation 1 is sent, so the
                                    ' DLL reads the new time when it sees the confirmation.
                                    Call io_SetValue(IOTODLL.AD_FLOATVALUE1, sng)

                                    Call io_SetValue(IOTODLL.AD_USER, 1)
                                End If
                            Case CInt(CTL.BTNESC)
                                'ESC
                                Call io_SetValue(IOTODLL.AD_USER, 2)

                        End Select
                    End If

                Case STS.WAITUSER_TOGGLE
                    'TOGGLE EV3
                    Static blnEV3 As Boolean


                    If intRefresh > -1 And intRefresh < CInt(CTL.last) Then
                        If gCtl.Ctl(intRefresh).ctl.Visible Then
                            Select Case intRefresh
                                Case CInt(CTL.BTNOK)
                                    'OK
                                    blnEV3 = Not (blnEV3)
                                    If blnEV3 Then
                                        Call io_SetValue(IOTODLL.AD_USER, 4)
                                    Else
                                        Call io_SetValue(IOTODLL.AD_USER, 5)
                                    End If


                                Case CInt(CTL.BTNESC)
                                    'ESC
                                    Call io_SetValue(IOTODLL.AD_USER, 2)
                                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False

                            End Select
                        End If
                    End If

                Case STS.LAYOUTFINALE
                    ' Shows the result once and then waits in WAITFINALE for OK. An abort with id
                    ' 3 gets its own message. Any other abort names the user or the program as its
                    ' source.
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortProcId = 3 Then
                            str = lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
                            Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                            Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        End If
                    Else
                        str = lng_Gets(IDS.Procedura_completata) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    End If

                Case STS.WAITFINALE
                    If intRefresh > -1 And intRefresh < CInt(CTL.last) Then
                        If gCtl.Ctl(intRefresh).ctl.Visible Then
                            If gblnMsgBoxView Then
                                Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            ' The press is consumed and done runs in the same call, using the page
                            ' returned by app_GotoPag.
                            blnCont = True
                            intSts = STS.done
                            'faccio ricalcolare la pagina per reimpostare il bottone HOME negli Ctl e nel Map
                            pag = app_GotoPag(gPagp)
                        End If
                    End If

                Case STS.done
                    fMain.Refresh()

                    ' Stops the sensor timer and returns the DLL to IDLE. intSts is then set
                    ' outside the enum, so calls after this do nothing until the screen is
                    ' restarted.
                    tmrTestCollaudi.Enabled = False
                    tmrTestCollaudi.Dispose()

                    blnCont = False

                    fMain.lblDbg.Visible = False : fMain.lblCount.Visible = False : fMain.lblDbg1.Visible = False : fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then
                        Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    Call io_GoProcedure(IOPROC.IDLE, 0)

                    intSts = CType(-1, STS)
                    intOldSts = CType(-2, STS)

                    ' pag is the result of app_GotoPag when done was reached from WAITFINALE. It
                    ' is PAG.init when done was set through mode 2.
                    Call app_StartPag(CInt(gPag), -1, CInt(pag))
            End Select
            If Not blnCont Then
                Exit Do
            End If
            ' A control press is handled only on the first pass, so a state that runs further in
            ' the same call does not see it again.
            intRefresh = -1
        Loop

    End Sub
    '********************************************************************************************************************************
    Private Sub tmrTestCollaudi_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTestCollaudi.Tick
        Static lastval(4) As Int32
        Dim x As Int32, id As Int32, s As String

        If blnUnaVolta Then
            For id = 0 To lastval.Length - 1
                ' Sets a value no reading can match, so every channel is drawn on the first tick.
                lastval(id) = -999999
            Next

            x = 0
            ' Captions are right-aligned, ending at 16, 80, 144, 208 and 272. Each value ends at
            ' (id + 1) × 64, which is 64, 128 and so on. These calls come before blnUnaVolta is
            ' cleared, so TextOut builds its cache during them.
            Call TextOut(x * 64 + 16, 85, "LP", TIPOVAL.VALA)
            x += 1
            Call TextOut(x * 64 + 16, 85, "HP", TIPOVAL.VALA)
            x += 1
            Call TextOut(x * 64 + 16, 85, "TK", TIPOVAL.VALA)
            x += 1
            Call TextOut(x * 64 + 16, 85, "T1", TIPOVAL.VALA)
            x += 1
            Call TextOut(x * 64 + 16, 85, "T3", TIPOVAL.VALA)
            x += 1
            blnUnaVolta = False
        End If

        id = 0 'LP
        If gauAdc(4).a <> lastval(id) Then
            lastval(id) = gauAdc(4).a
            s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(4).s, False, CType(-1, ADCVAL), 0)
            Call TextOut((id + 1) * 64, 85, s, TIPOVAL.VALF)
        End If
        id = 1 'hp
        If gauAdc(5).a <> lastval(id) Then
            lastval(id) = gauAdc(5).a
            s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(5).s, False, CType(-1, ADCVAL), 0)
            Call TextOut((id + 1) * 64, 85, s, TIPOVAL.VALF)
        End If
        id = 2
        If gauAdc(6).a <> lastval(id) Then
            lastval(id) = gauAdc(6).a
            s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(6).s, False, CType(-1, ADCVAL), 0)
            Call TextOut((id + 1) * 64, 85, s, TIPOVAL.VALF)
        End If
        id = 3
        If gauAdc(9).a <> lastval(id) Then
            lastval(id) = gauAdc(9).a
            s = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(9).s, False, CType(-1, ADCVAL), 0)
            Call TextOut((id + 1) * 64, 85, s, TIPOVAL.VALF)
        End If
        id = 4
        If gauAdc(11).a <> lastval(id) Then
            lastval(id) = gauAdc(11).a
            s = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(11).s, False, CType(-1, ADCVAL), 0)
            Call TextOut((id + 1) * 64, 85, s, TIPOVAL.VALF)
        End If


    End Sub
    ''' <summary>
    ''' Draws text right-aligned so that it ends at x, over a box that it clears first. The
    ''' StringFormat and box sizes are static and are built only while blnUnaVolta is True. The
    ''' first call must therefore come from the timer's first tick.
    ''' </summary>
    Public Sub TextOut(ByVal x As Int32, ByVal y As Int32, ByVal str As String, ByVal quale As TIPOVAL, Optional ByVal id As Int32 = -1)
        Static sf As StringFormat
        Static szItem As SizeF, szTime As SizeF
        Static udm1 As Int32, udm2 As Int32, min1 As Int32, min2 As Int32
        Dim re As Rectangle
        Dim xstr As Int32, ystr As Int32

        If blnUnaVolta Then
            sf = New StringFormat
            sf.Alignment = StringAlignment.Far

            ' A value box is as wide and as tall as "XXXXX" in the value font. A caption box is
            ' "XX" in the caption font plus 4 wide and plus 2 high.
            szTime = gGra.MeasureString("XXXXX", gFntCN10)
            szItem = gGra.MeasureString("XX", gFnt)

            udm1 = CInt(szTime.Width)
            min1 = CInt(szTime.Height)

            min2 = CInt(szItem.Height) + 2
            udm2 = CInt(szItem.Width) + 4

        End If

        xstr = x : ystr = y
        Select Case quale

            Case TIPOVAL.VALF
                ' The black field reaches udm1 pixels left of x, so a value up to about five
                ' characters long is fully covered and cleared.
                re = New Rectangle(xstr - udm1, ystr, udm1, min1)
                gGra.FillRectangle(gBruBlack, re)
                gGra.DrawString(str, gFntCN10, gBruWhite, CSng(x), CSng(y), sf)
            Case TIPOVAL.VALA
                ' The caption box is moved 2 pixels right and its text 1 pixel right and down, so
                ' the text sits inside the border.
                re = New Rectangle(xstr - udm2 + 2, ystr, udm2, min2)

                gGra.FillRectangle(gBruWhite, re)
                Using pn As New Pen(Color.Black)
                    gGra.DrawRectangle(pn, re)
                End Using
                gGra.DrawString(str, gFnt, gBruBlack, CSng(x + 1), CSng(y + 1), sf)

        End Select

    End Sub
End Module
