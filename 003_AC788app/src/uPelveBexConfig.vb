' Edits the PelveBex server address, port, user name and password, then tests them before saving.
' On entry the saved settings are loaded into gstrPelveBexConfig and copied into
' astrPelveBexConfig, and CtlSetup shows them as label and text box pairs with OK and ESC buttons.
' OK reads the boxes into the local array, copies entries 0 to 3 into the global array and builds
' a PelveBexServer whose task registration decides success. On success the code writes a True
' status and saves the settings before returning to page gPagp. On failure it records a False
' status and waits for a retry with OK or an exit with ESC.
Imports System.Threading

''' <summary>
''' Setup screen for the PELVEBEX server connection, driven as a state machine by repeated calls to
''' uPelveBexConfig_Automa.
''' </summary>
Module uPelveBexConfig

    #Region " ---------- uCOWOCONFIG: PELVEBEX setup "
    '                       ---------- uCOWOCONFIG: PELVEBEX setup ----------

    '----- Configurazione PELVEBEX
    Private Enum CTL
        LBLIPADDRESS = 0
        TXTIPADDRESS
        LBLPORT
        TXTPORT
        LBLUSER
        TXTUSER
        LBLPASSWD
        TXTPASSWD
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum

    ' stato automa
    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        CONNECT_TRY
        CONNECT_WAIT
        CONNECT_RESULT_OK
        CONNECT_RESULT_NO
        CONNECT_RESULT_WAIT_USERINPUT
        done
    End Enum

    Private intSts As STS
    ''' <summary>
    ''' With a top of 75 and a bottom of 205 split into 5 rows, each row is (205 - 75) \ 5 = 26
    ''' pixels high; labels start at x 3 and text boxes at x 160.
    ''' </summary>
    Private Const LAY_YBASE As Integer = 75
    Private Const LAY_YBOTTOM As Integer = 205
    Private Const LAY_NUMxCOL As Integer = 5
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 160
    ''' <summary>
    ''' Five entries. The init loop copies gstrPelveBexConfig into this array, so gstrPelveBexConfig must
    ''' not be longer than five. The screen edits only entries 0 to 3, so entry 4 keeps its loaded
    ''' value.
    ''' </summary>
    Private astrPelveBexConfig(0 To 4) As String
    Private str As String
    ''' <summary>
    ''' Set to 0 when PelveBex_RegisterServer succeeds and 1 otherwise; CONNECT_WAIT polls it.
    ''' </summary>
    Private intResult As Integer
    Private Enum ACTIONS
        YES = 0
        NO = 1
    End Enum
    Private action As ACTIONS
    Private msgError As String
    'VARIABILI ----------------------------------------------------------------------------------------------------
    Private intProgress As Integer

    ''' <summary>
    ''' Relies on the CTL order, where each even index from 0 to 6 is a label and the next odd index
    ''' is its text box. Label texts come from lng_Gets, and box texts come from gstrPelveBexConfig
    ''' entries 0 to 3.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim k As Integer
        Dim intCtlY As Integer
        Dim intColonnaWidth As Integer
        Dim intRiga As Integer
        Dim intCtlNum As Integer
        Dim intCtlPos As Integer

        intCtlY = LAY_YBASE
        intColonnaWidth = (LAY_YBOTTOM - intCtlY) \ LAY_NUMxCOL
        ' CTL.last - 1 is 10, the highest control index, matching the 0 to 10 range added to the
        ' form below.
        app_InitCtls(CTL.last - 1)

        '------------------------------------- controlli x IP_ADDRESS 
        ' New Label  
        intRiga = 0 : gCtl.Ctl(intRiga).Text = lng_Gets(IDS.Ip_Address)
        ' New txtbox
        intRiga = 1 : gCtl.Ctl(intRiga).Text = gstrPelveBexConfig(0)

        '------------------------------------- controlli x Port
        ' New Label
        intRiga = 2 : gCtl.Ctl(intRiga).Text = lng_Gets(IDS.TCP_Port)
        ' New txtbox
        intRiga = 3 : gCtl.Ctl(intRiga).Text = gstrPelveBexConfig(1)

        '------------------------------------- controlli x USER
        ' New Label
        intRiga = 4 : gCtl.Ctl(intRiga).Text = lng_Gets(IDS.utente)
        ' New txtbox
        intRiga = 5 : gCtl.Ctl(intRiga).Text = gstrPelveBexConfig(2)

        '------------------------------------- controlli x PWD
        ' New Label
        intRiga = 6 : gCtl.Ctl(intRiga).Text = lng_Gets(IDS.Password)
        ' New txtbox
        intRiga = 7 : gCtl.Ctl(intRiga).Text = gstrPelveBexConfig(3)

        '------------------------------------- render 
        For intCtlNum = 0 To 7
            ' intCtlNum \ 2 gives the pair's row, and Mod LAY_NUMxCOL wraps after five rows; for
            ' the password pair (6 and 7) the row is 3, so both sit at y = 75 + 3 * 26 = 153.
            intCtlY = LAY_YBASE + ((intCtlNum \ 2) Mod LAY_NUMxCOL) * intColonnaWidth
            ' Even numbers are placed as 150-wide descriptions at x 3, and odd ones as 140-wide
            ' input boxes at x 160 on the same row.
            intCtlPos = intCtlNum Mod 2
            Select Case intCtlPos
                Case 0
                    app_LayoutAndSetCtl(intCtlNum, CTLLAYOUTTYPE.DES, LAY_CTLDX, intCtlY, 150)
                Case 1
                    app_LayoutAndSetCtl(intCtlNum, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, intCtlY, 140, 13)
            End Select
        Next

        'Titolo
        intCtlNum = CTL.LBLTITLE : gCtl.Ctl(intCtlNum).Text = lng_Gets(IDS.CoRe_Configuration)
        app_LayoutAndSetCtl(intCtlNum, CTLLAYOUTTYPE.TITLE, 10, 35, , 25, , CODCOLOR.BLUE)

        'Bottoni
        intCtlNum = CTL.BTNOK : gCtl.Ctl(intCtlNum).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(intCtlNum, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
        intCtlNum = CTL.BTNESC : gCtl.Ctl(intCtlNum).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(intCtlNum, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        '------------------------------------- render 
        fMain.SuspendLayout()
        ' Every control, including the title and buttons, is made visible and added inside one
        ' SuspendLayout and ResumeLayout pair, so the form does not re-layout after each Add.
        For k = 0 To CTL.last - 1 ' countainer visualizzo tutti controlli
            gCtl.Ctl(k).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(k).ctl)
        Next k
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Unlike uDataOra_Automa, a mode 3 command here is a CTL index such as BTNOK or BTNESC rather
    ''' than an IOMSG value.
    ''' </summary>
    Public Sub uPelveBexConfig_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Static intPrevSts As Integer = -2
        Dim blnSaved As Boolean
        Dim blnAgain As Boolean
        Dim intScreenDone As PAG

        '
        '--------------------------------------------------- GESTIONE MODALITA' RICHIAMO AUTOMA OVVERO STATO E COMANDO IN ARRIVO
        '
        '--------------------------------------------------- INIZIALIZZAZIONI LOCALI ( NO GOTO reenter ) ( NO RESET stato )
        '
        intScreenDone = PAG.init
        Dim intCmd As Integer = -1

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intCmd = intParam
        ' io messages are ignored, because mode 4 returns before any state runs.
        If intMode = 4 Then Exit Sub
        '
        '--------------------------------------------------- GESTIONE AUTOMA
        '
        Do
            blnAgain = False : Application.DoEvents()
            If intSts <> intPrevSts Then intPrevSts = intSts : io_DebugString("   #app uPelveBexConfig: " & intSts.ToString(), False)
            Select Case intSts
                '------------------------------- 
                Case STS.init
                    app_TogliControlli(fMain) 'meglio in enter di stato se si rientra npl
                    app_LoadPelveBexSettings()
                    ' Copies as many entries as gstrPelveBexConfig holds, leaving any remaining
                    ' entries of the five-entry array unchanged.
                    For i As Integer = 0 To gstrPelveBexConfig.Length - 1
                        astrPelveBexConfig(i) = gstrPelveBexConfig(i)
                    Next
                    blnAgain = True : intSts = STS.LAYOUT
                Case STS.LAYOUT ' MOD 03032013
                    CtlSetup() 'layout dei controlli
                    gblnOnChangePag = False
                    gMultiEdit = True
                    gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Focus()
                    intSts = STS.USERINPUT

                    '----- in attesa di input utente
                Case STS.USERINPUT
                    If intCmd > -1 Then
                        Select Case intCmd
                            Case CTL.BTNESC
                                ' ESC is ignored while the button is disabled, which lasts from an
                                ' OK press until the attempt ends or the fields are found empty.
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True Then
                                    blnAgain = True : intSts = STS.done : intScreenDone = app_GotoPag(PAG.PELVEBEX)

                                End If
                            Case CTL.BTNOK
                                io_DebugString("OK Pressed ")
                                ' Disabling both buttons blocks repeated OK or ESC presses while
                                ' the attempt runs.
                                gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                blnAgain = True
                                ' This must run before the copy below, because it loads the text
                                ' box contents into astrPelveBexConfig.
                                blnSaved = OnChangeValues()
                                ' Clearing the flag makes CONNECT_TRY take its connect branch;
                                ' while the flag is True that state does nothing, and the call
                                ' returns with the state left at CONNECT_TRY.
                                If gPelvebexConnected = True Then gPelvebexConnected = False
                                gstrPelveBexConfig(0) = astrPelveBexConfig(0)
                                gstrPelveBexConfig(1) = astrPelveBexConfig(1)
                                gstrPelveBexConfig(2) = astrPelveBexConfig(2)
                                gstrPelveBexConfig(3) = astrPelveBexConfig(3)
                                intSts = STS.CONNECT_TRY

                        End Select
                    End If
                    '----- 
                Case STS.CONNECT_TRY
                    intProgress = 0
                    If gPelvebexConnected = True Then
                    Else
                        ' All four fields must be non-empty; otherwise the screen returns to input
                        ' with the buttons re-enabled and no message.
                        If gstrPelveBexConfig(0) <> "" And gstrPelveBexConfig(1) <> "" And _
                                                       gstrPelveBexConfig(2) <> "" And gstrPelveBexConfig(3) <> "" Then
                            Dim intRemPort As Integer = 0
                            Try
                                ' A port that does not convert to Integer throws, the exception is
                                ' caught, and the port stays 0, so the attempt still runs.
                                intRemPort = CType(gstrPelveBexConfig(1), Integer)
                            Catch ex As Exception
                            End Try
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                            ' DoEvents lets the wait box paint before the server object is built
                            ' and registration runs within this same call.
                            Application.DoEvents()
                            gPelvebex = New PelveBexServer("https", gstrPelveBexConfig(0), intRemPort, gstrPelveBexConfig(2), gstrPelveBexConfig(3))
                            ' intResult is final once this returns, so CONNECT_WAIT only chooses
                            ' between success and timeout.
                            intResult = PelveBex_RegisterServer()
                            blnAgain = True
                            intSts = STS.CONNECT_WAIT
                        Else
                            intSts = STS.USERINPUT '    
                            gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        End If
                    End If

                Case STS.CONNECT_WAIT
                    blnAgain = True
                    ' Each pass sleeps 100 ms before checking. A 0 result moves to
                    ' CONNECT_RESULT_OK after the first tick; otherwise intProgress reaches 21
                    ' after about 2.1 seconds and the attempt is reported as failed.
                    intProgress = intProgress + 1
                    Thread.Sleep(100)
                    Application.DoEvents()
                    If intResult = 0 Then ' l'atterraggio è dato dalla variabile che viene trattata dalla funzione PelveBex_RegisterServer
                        blnAgain = True
                        intSts = STS.CONNECT_RESULT_OK
                    End If
                    If intProgress > 20 Then
                        blnAgain = True
                        intSts = STS.CONNECT_RESULT_NO
                    End If

                Case STS.CONNECT_RESULT_OK
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.CoRe_Server_succesfully_connected), 2500)
                    gPelvebexConnected = True '-----Se la connessione è andata in porto, attivo la variabile e abilito i tasti
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    ' The True status is written only after success, and app_SavePelveBexSettings
                    ' then receives all five entries of astrPelveBexConfig.
                    app_IniWriteGeneral2("\NANDFlash\ac\PELVEBEX.cfg", "PELVEBEXInformation", "LAST_CONNECTION_STATUS", "TRUE")
                    app_SavePelveBexSettings(astrPelveBexConfig)
                    ' VB names ignore case, so intSCreenDone is the intScreenDone variable
                    ' declared above.
                    blnAgain = True : intSts = STS.done : intSCreenDone = app_GotoPag(gPagp) ' ripristino la schermata visualizzata prima di entrare in gobal setup
                ' Nothing is saved on failure, but gstrPelveBexConfig already holds the entered values
                ' in memory.
                Case STS.CONNECT_RESULT_NO
                    ' The wait box is hidden first, then the timed error box and a message without
                    ' a timeout are shown.
                    app_MsgBox(False, MSGBOXTYP.INFO, "") 'Rimuovo eventuale attesa
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    app_IniWriteGeneral2("\NANDFlash\ac\PELVEBEX.cfg", "PELVEBEXInformation", "LAST_CONNECTION_STATUS", "FALSE")
                    gPelvebexConnected = False
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Connection_error), 2500)
                    str = lng_Gets(IDS.CoRe_server_not_found) & vbLf & lng_Gets(IDS.WIFI_Please_retry) + " or press ESC"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    ' blnAgain is False, so the call returns and the next mode 3 call is handled
                    ' in CONNECT_RESULT_WAIT_USERINPUT.
                    intSts = STS.CONNECT_RESULT_WAIT_USERINPUT

                Case STS.CONNECT_RESULT_WAIT_USERINPUT
                    ' Commands outside 0 to CTL.last - 1 or for hidden controls are ignored, which
                    ' also keeps the gCtl lookup in range.
                    If intCmd > -1 And intCmd < CTL.last Then
                        If gCtl.Ctl(intCmd).ctl.Visible = True Then
                            Select Case intCmd
                                Case CTL.BTNOK
                                    app_MsgBox(False, MSGBOXTYP.INFO, "")
                                    ' The OK that led here is cleared at the end of the pass, so
                                    ' USERINPUT waits for a new OK, which retries with the current
                                    ' text box values.
                                    blnAgain = True : intSts = STS.USERINPUT
                                Case CTL.BTNESC
                                    ' ESC goes to PAG.PELVEBEX, while success returns to gPagp.
                                    blnAgain = True : intSts = STS.done : intSCreenDone = app_GotoPag(PAG.PELVEBEX)
                                Case Else
                            End Select
                        End If
                    End If


                    '-----
                Case STS.done
                    ' Hides any message, progress or input box still open, sets the io procedure
                    ' to IDLE and opens the page chosen by app_GotoPag.
                    blnAgain = False
                    If gblnMSGBOXview = True Then : app_MsgBox(False, MSGBOXTYP.INFO, "") : End If
                    If gblnPRGBARview = True Then : app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100) : End If
                    If gblnINPUTBOXview = True Then : app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "") : End If
                    'entrambi le pagine forza materiali send active
                    intSts = CType(-1, STS)
                    intPrevSts = -2 '  npl capire se mnnc
                    io_GoProcedure(IOPROC.IDLE)
                    app_StartPag(gPag, , intSCreenDone)

            End Select
            If blnAgain = False Then Exit Do
            intCmd = -1
        Loop
    End Sub

    ''' <summary>
    ''' Trims trailing spaces only. Returns True at the first entry that differs from
    ''' gstrPelveBexConfig.
    ''' </summary>
    Private Function OnChangeValues() As Boolean
        Dim k As Integer
        Dim blnVariation As Boolean
        blnVariation = False

        ' Imposto i valori del txtbox nell'array astrPelveBexConfig
        astrPelveBexConfig(0) = gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Text.TrimEnd(" "c)
        astrPelveBexConfig(1) = gCtl.Ctl(CTL.TXTPORT).ctl.Text.TrimEnd(" "c)
        astrPelveBexConfig(2) = gCtl.Ctl(CTL.TXTUSER).ctl.Text.TrimEnd(" "c)
        astrPelveBexConfig(3) = gCtl.Ctl(CTL.TXTPASSWD).ctl.Text.TrimEnd(" "c)

        ' The loop also reads gstrPelveBexConfig(4), so the global array needs at least five
        ' entries here.
        For k = 0 To astrPelveBexConfig.Length - 1
            If astrPelveBexConfig(k) <> gstrPelveBexConfig(k) Then
                blnVariation = True
                Exit For
            End If
        Next k
        Return blnVariation
    End Function
    '------------------------------------- Funzione registrazione PelveBex_RegisterServer
    Private Function PelveBex_RegisterServer() As Integer '--- Mod08022013
        If gPelvebex Is Nothing Then
            msgError = "Server not valid"
            Return 1
        End If


        '---
        Dim blnResult As Boolean = gPelvebex.RegisterTaskTypes()

        If blnResult = False Then
            msgError = gPelvebex.GetErrorMessage()
            Return 1
        End If
        io_DebugString("Register success")

        '---
        Return 0
    End Function
    '------------------------------------------------------------------------------------------------------
    Private Function mkMessageBoxYN(ByVal title As String, ByVal msg As String) As ACTIONS
        ' Shows a blocking Yes/No box with the critical icon and No as the default button; any
        ' answer other than Yes maps to ACTIONS.NO.
        Dim buttons As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2
        Dim myResult As MsgBoxResult = MsgBox(msg, buttons, title)

        If myResult = MsgBoxResult.Yes Then
            Return ACTIONS.YES
        Else
            Return ACTIONS.NO
        End If
    End Function

#End Region ' ---------- uCOWOCONFIG: PELVEBEX setup

End Module
