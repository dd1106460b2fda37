' Runs a WiFi selection page as a state machine that the page framework calls again and again,
' keeping its progress in module-level fields between calls. CtlSetup builds the buttons, labels
' and list. A scan is then requested and polled until the network list counts as ready.
' GetWiFiSSID merges preferred networks into the available array, sorts it and fills the list. The
' user picks a network or types a hidden SSID, then enters a passcode; after connecting, the code
' waits for two IDLE messages, reads back the card and SSID, and rescans before returning to
' input.
Option Explicit On
Option Strict On
Imports AC788app.modLingue
Imports AC788app.modApp
Imports AC788app.modAppLayout
Imports AC788app.modLogY
Module uWiFi


    ' ----------------------------------------------------------------------------------------
    '   DATA
    ' ----------------------------------------------------------------------------------------

    ' ----------------------------------------------------------------------------------------

    Private lstM As clsLstMobile
    ''' <summary>
    ''' Rows built by GetWiFiSSID for lstM. intdat holds each row's index into the sorted
    ''' gaudtWIFIAvailable, so list position and array index stay the same.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Current state, kept between calls. The done state sets it to -1, which matches no Case, so
    ''' the page stays inert until a mode 1 call resets it.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Used two ways: in WAITFORLIST it counts progress ticks, and in POSTCONNECT it counts IDLE
    ''' messages received.
    ''' </summary>
    Private intBlink As Integer
    ''' <summary>
    ''' Loop-pass counter for WAITFORLIST; every 1000 passes make one intBlink tick.
    ''' </summary>
    Private intProgress As Integer
    ''' <summary>
    ''' Raised by one each time WIFILIST gets no rows; above 10 the page gives up and leaves.
    ''' </summary>
    Private intTOScanWiFi As Integer        ' Timeout to scan after a wrong SSID/Key
    ''' <summary>
    ''' True while the input box is asking for a hidden SSID rather than a passcode;
    ''' USERINPUT_PASSCODE_SSID uses it to choose what the OK button means.
    ''' </summary>
    Private blnInputSSID As Boolean
    ''' <summary>
    ''' Hidden SSID typed by the user, held until the connect step and cleared there or on Esc.
    ''' </summary>
    Private strInputSSID As String
    ''' <summary>
    ''' strC and strS are 256-character NUL-filled buffers that WF_GetCardConnectedSSID writes into;
    ''' only the text before the first NUL is kept.
    ''' </summary>
    Private strC As String = Nothing
    Private strS As String = Nothing
    '----------------------------------------------------------------------------------------

    Private Enum CTL
        ''' <summary>
        ''' Indexes into gCtl.Ctl. last is one past the highest, so setup loops run 0 To last - 1,
        ''' and action codes such as 114 or 117 never equal a control index.
        ''' </summary>
        LBLTITLE = 0
        LBLMSGVAL = 1
        BTNESC = 2
        BTNOK = 3
        BTNSCAN = 4
        '
        last = 5
    End Enum

    ''' <summary>
    ''' States are not run in declaration order. The usual path is init, CHECK_CARD, REQUESTLIST,
    ''' WAITFORLIST, WIFILIST, USERINPUT, then GETKEY or GETSSID, USERINPUT_PASSCODE_SSID,
    ''' POSTCONNECT, and back to REQUESTLIST.
    ''' </summary>
    Private Enum STS
        init
        CHECK_CARD
        USERINPUT
        GETKEY
        GETSSID
        USERINPUT_PASSCODE_SSID
        REQUESTLIST
        WAITFORLIST
        WIFILIST
        POSTCONNECT
        '
        done
    End Enum

    ''' <summary>
    ''' Creates the five page controls and the network list, then adds them to fMain; the return
    ''' value is always 0.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim intCtl As Integer

        CtlSetup = 0

        ' Passes the highest control index, which matches the 0 To CTL.last - 1 loop further down.
        Call app_InitCtls(CTL.last - 1)

        intCtl = CTL.LBLTITLE

        gCtl.Ctl(intCtl).Text = "..."
        Call app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        intCtl = CTL.LBLMSGVAL
        gCtl.Ctl(intCtl).Text = ""
        Call app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.MSG, 10, 85, -1, 115, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        intCtl = CTL.BTNESC
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        intCtl = CTL.BTNSCAN
        gCtl.Ctl(intCtl).Text = "SCAN"
        Call app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1, CODCOLOR.BLACK, -1)

        intCtl = CTL.BTNOK
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)


        '---------------------------------------------------------------------------------------------------------------------------------

        lstM = New clsLstMobile
        ' Three-part item layout. TriploWidth1 and TriploWidth2, 210 and 70, take up 280 of the
        ' list's 310-pixel width.
        lstM.Triplo = True
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = System.Drawing.Color.Black
        lstM.Font = New System.Drawing.Font(gstrFontUsed, 12, System.Drawing.FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font(gstrFontUsed, 8, System.Drawing.FontStyle.Regular)

        lstM.ForeColor = System.Drawing.Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 75)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 210
        lstM.TriploWidth2 = 70
        lstM.TriploBackcolor2 = System.Drawing.Color.White
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.TriploForecolor2 = System.Drawing.Color.Blue
        lstM.TriploForecolor3 = System.Drawing.Color.White
        lstM.TriploFont2 = New System.Drawing.Font(gstrFontUsed, 8, System.Drawing.FontStyle.Regular)
        lstM.TriploFont3 = New System.Drawing.Font(gstrFontUsed, 10, System.Drawing.FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Kept hidden until WIFILIST has rows to show; until then LBLMSGVAL shows the wait text.
        lstM.Visible = False
        '
        '
        fMain.lblMsgBottom.Text = "Press HELP to Search"

        ' Layout is suspended while the list and controls are added, then resumed once without
        ' forcing a relayout.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)

        ' Reset Controls Visibility
        For intCtl = 0 To CTL.last - 1
            ' Every control starts visible; the init state then hides SCAN until a list exists.
            gCtl.Ctl(intCtl).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(intCtl).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Entry point for every event. intMode 0 just runs the current state; 1 resets to init; 2
    ''' jumps to state intParam; 3 delivers control action intParam; 4 delivers IO message intParam
    ''' with intOption. States that set blnExit True chain straight into the next state within this
    ''' call; a state that leaves it False returns and waits for the next call.
    ''' </summary>
    Public Sub uWiFi_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, _
    Optional ByVal intOption As Integer = -1)

        ' Starting at -2, which no state uses, makes the first pass log its state; done resets it
        ' to -2 for the next visit.
        Static intSTSPrev As Integer = -2

        Dim blnExit As Boolean
        Dim blnWifiOk As Boolean
        Dim intCount As Integer
        Dim intRV As Integer
        Dim intOptionPagNext As PAG = PAG.init          ' Next pag after this one
        Dim intCtlAction As Integer = -1
        ' -1 means no IO message arrived; only mode 4 changes it, so POSTCONNECT counts only real
        ' messages.
        Dim intMsg As modIo.IOMSG = CType(-1, modIo.IOMSG)
        Dim intOpt As Integer = -1

        Dim strMSSID As String
        Dim strMWEPKey As String

        '
        '
        If intMode = 1 Then
            intSts = STS.init
        End If

        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If

        If intMode = 3 Then
            intCtlAction = intParam
        End If

        If intMode = 4 Then
            intMsg = CType(intParam, modIo.IOMSG)
            intOpt = intOption
        End If

        ' Counts rescans after a connection. POSTCONNECT sets it to 1. WIFILIST then raises it to
        ' 2 and rescans, raises it to 3 and rescans, then finds 3 > 2, zeroes it and waits for
        ' input. That gives three list builds in all.
        Static intTimes As Integer = 0

        Do
            blnExit = False
            ' The loop can spin many times in one call, so pending UI events are handled on each
            ' pass.
            Application.DoEvents()

            ' Logs only when the state changes, not on every pass.
            If intSts <> intSTSPrev Then
                intSTSPrev = intSts
                io_DebugString("   #WIFI STS: " & intSts.ToString, False)

            End If

            Select Case intSts

                Case STS.init

                    ' Called ahead of CtlSetup on every entry to init, including a SCAN restart.
                    app_TogliControlli(fMain)
                    Call CtlSetup()
                    gblnOnChangePag = False

                    intTimes = 0
                    intTOScanWiFi = 0
                    blnInputSSID = False
                    strInputSSID = ""

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_search_networks)
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Attendere_prego)
                    ' blnExit True lets CHECK_CARD run in this same call.
                    intSts = STS.CHECK_CARD
                    blnExit = True

                Case STS.CHECK_CARD

                    ' REQUESTLIST is set first and replaced by done only when WF_RefreshWzc
                    ' returns -2. Any other return value goes on to scanning.
                    intSts = STS.REQUESTLIST
                    blnExit = True

                    '
                    intRV = modIo.WF_RefreshWzc()
                    If intRV = -2 Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.NET_Network_not_available) & _
                                    vbLf & lng_Gets(IDS.Riprovare), 5000, False)
                        blnExit = True
                        intSts = STS.done
                        ' The next page chosen here is carried in intOptionPagNext to the done
                        ' state, which runs in the same call.
                        intOptionPagNext = app_GotoPag(gPagp)
                    End If

                    '----------------------------
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Available_Wireless_Networks)

                Case STS.REQUESTLIST

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    ' All buttons are disabled during a scan, so no user action can arrive until
                    ' WIFILIST enables them again.
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                    fMain.lblMsgBottom.Visible = False
                    '
                    intProgress = 0
                    intBlink = 0
                    ' A 500 ms pause plus DoEvents lets the disabled buttons repaint before the
                    ' scan starts.
                    System.Threading.Thread.Sleep(500)
                    Application.DoEvents()

                    Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 100)

                    ' The return values of WF_Callback and WF_ScanSSID are overwritten without
                    ' being checked.
                    intRV = modIo.WF_Callback(1)
                    intRV = modIo.WF_ScanSSID() ' This is SYNC???

                    intSts = STS.WAITFORLIST
                    blnExit = True


                Case STS.WAITFORLIST

                    ' Staying True keeps WAITFORLIST spinning inside this call, with DoEvents on
                    ' each pass, until the list counts as ready.
                    blnExit = True
                    intProgress = intProgress + 1

                    ' Example: after 3000 passes intBlink is 3 and the bar shows 3 of 100.
                    If intProgress Mod 1000 = 0 Then
                        intBlink = intBlink + 1
                        app_ProgressBar(True, PROGRESSTYP.VALUE, intBlink Mod 100, 100) ' Progress 0..100%

                    End If

                    ' Will never get READY
                    If intBlink > 5 Then
                        ' Once intBlink reaches 6, after 6000 passes, the connected SSID is read
                        ' and the ready flag is forced, so the wait ends whether or not a ready
                        ' signal came.
                        modIo.WiFi_GetConnectedSSID()
                        gblnWFListReady = True
                    End If

                    If gblnWFListReady Then
                        ' The flag is cleared as it is used, so the next scan must set it again.
                        gblnWFListReady = False


                        intSts = STS.WIFILIST
                        Call app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                        blnExit = True

                    End If

                Case STS.WIFILIST

                    ' True when at least one row was built. False leads to a retry scan, up to the
                    ' intTOScanWiFi limit.
                    blnWifiOk = GetWiFiSSID()
                    If blnWifiOk Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False
                        lstM.Visible = True
                        ' Row 0 is the first entry of the array after GetWiFiSSID sorts it by
                        ' signal, strongest first.
                        lstM.SelectedIndex = 0

                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True
                        If gblnPrgBarView Then
                            app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                        End If
                        ' A successful list resets the failure count, so the limit of 10 applies
                        ' to consecutive failures only.
                        intTOScanWiFi = 0

                        modIo.WF_RefreshWzc()

                        blnExit = True
                        intSts = STS.USERINPUT

                        ' A value above zero means this list follows a connection; the
                        ' post-connect rescans are driven from here, and SCAN stays disabled
                        ' meanwhile.
                        If intTimes > 0 Then
                            fMain.lblMsgBottom.Visible = False
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False

                            If intTimes > 2 Then
                                intTimes = 0
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Attendere_prego) & vbLf & _
                                    lng_Gets(IDS.Attendere_prego), 5000, False)

                                intTimes = intTimes + 1

                                intTOScanWiFi = 0
                                blnInputSSID = False
                                intSts = STS.REQUESTLIST
                                blnExit = True
                            End If

                        Else
                            fMain.lblMsgBottom.Visible = True
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True
                        End If

                    Else
                        ' Example: the 11th failure in a row makes the count 11, which is above
                        ' 10, so the page shows the alarm and leaves; earlier failures just
                        ' rescan.
                        intTOScanWiFi = intTOScanWiFi + 1

                        If intTOScanWiFi > 10 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.NET_Network_not_available) & _
                                        vbLf & lng_Gets(IDS.Riprovare), 5000, False)
                            intTOScanWiFi = 0
                            modIo.WF_RefreshWzc()
                            Application.DoEvents()
                            blnExit = True
                            intSts = STS.done
                            intOptionPagNext = app_GotoPag(gPagp)
                        Else
                            intSts = STS.REQUESTLIST
                            blnExit = True
                        End If
                    End If

                Case STS.USERINPUT
                    ' With no action from a mode 3 call, blnExit stays False and the call returns
                    ' to wait for input.
                    If intCtlAction > -1 Then
                        Select Case intCtlAction
                            Case CTL.BTNESC
                                blnExit = True
                                intSts = STS.done
                                intOptionPagNext = app_GotoPag(gPagp)

                            ' Code 117 is handled the same as the SCAN button.
                            Case CTL.BTNSCAN, 117   ' SCAN

                                intTimes = 0
                                intTOScanWiFi = 0
                                blnInputSSID = False
                                ' SCAN restarts from init, which rebuilds the page and clears the
                                ' retry counters.
                                intSts = STS.init
                                blnExit = True

                            ' Code 114 starts hidden-SSID entry, which passes through GETSSID and
                            ' then GETKEY before connecting.
                            Case 114
                                intSts = STS.GETSSID    ' Allow a new hidden SSID...
                                blnExit = True

                            Case CTL.BTNOK
                                intSts = STS.GETKEY
                                blnExit = True

                        End Select
                    End If


                Case STS.GETKEY
                    blnInputSSID = False
                    ' The current connection is dropped before the passcode prompt, in both the
                    ' listed and the hidden-SSID paths.
                    modIo.WF_Disconnect()
                    Application.DoEvents()
                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, lng_Gets(IDS.WIFI_Insert_the_Passcode), 30, False)
                    intSts = STS.USERINPUT_PASSCODE_SSID
                    blnExit = True

                Case STS.GETSSID
                    ' Set True so that OK in the next state stores the typed text as the SSID and
                    ' goes on to the passcode prompt.
                    blnInputSSID = True
                    Application.DoEvents()
                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, "Insert hidden SSID", 13, False)
                    intSts = STS.USERINPUT_PASSCODE_SSID
                    blnExit = True

                Case STS.USERINPUT_PASSCODE_SSID
                    ' Only real, visible control indexes count here, so codes such as 114 and 117
                    ' are ignored while an input box is open.
                    If intCtlAction > -1 And _
                        intCtlAction < CTL.last Then
                        If gCtl.Ctl(intCtlAction).ctl.Visible Then
                            Select Case intCtlAction
                                Case CTL.BTNESC
                                    strInputSSID = ""
                                    blnExit = True
                                    intSts = STS.done
                                    intOptionPagNext = app_GotoPag(gPagp)

                                Case CTL.BTNOK

                                    If blnInputSSID Then
                                        ' The typed text is read before the input box is closed.
                                        strInputSSID = txtMobInput.Text
                                        Call app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        Application.DoEvents()
                                        intSts = STS.GETKEY
                                        blnExit = True
                                    Else
                                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False

                                        strMWEPKey = txtMobInput.Text
                                        Call app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        Application.DoEvents()

                                        Dim intMWEPAuth As Integer
                                        Dim intMWEPEnryption As Integer

                                        ' A typed hidden SSID uses fixed auth and encryption codes
                                        ' 7 and 6, passed as they are, instead of values from the
                                        ' scan list.
                                        If strInputSSID <> "" Then
                                            strMSSID = strInputSSID
                                            strInputSSID = ""
                                            If strMSSID <> "" Then
                                                intMWEPAuth = 7
                                                intMWEPEnryption = 6
                                            End If
                                        Else
                                            ' lstM.SelectedIndex indexes gaudtWIFIAvailable
                                            ' directly; this relies on the list rows following the
                                            ' sorted array order set by GetWiFiSSID.
                                            strMSSID = gaudtWIFIAvailable(lstM.SelectedIndex).strName
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & _
                                                                strMSSID)
                                            intMWEPAuth = gaudtWIFIAvailable(lstM.SelectedIndex).intAutenticationMode
                                            intMWEPEnryption = gaudtWIFIAvailable(lstM.SelectedIndex).intPrivacy

                                        End If
                                        blnInputSSID = False
                                        ' Shown in both paths; the box is removed on failure here,
                                        ' or later in POSTCONNECT or done.
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & _
                                                  strMSSID)
                                        modIo.WF_RefreshWzc()
                                        System.Threading.Thread.Sleep(1000)

                                        intRV = modIo.WF_ConnectSSID(strMSSID, strMWEPKey, _
                                            intMWEPAuth, intMWEPEnryption)

                                        ' Any nonzero result is reported as an invalid passcode
                                        ' and leads to a fresh scan, not back to the prompt.
                                        If intRV <> 0 Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.WIFI_Invalid_passcode) & _
                                        vbLf & strMSSID, 3500, False)

                                            intSts = STS.REQUESTLIST
                                            blnExit = True
                                        Else
                                            blnExit = True
                                            intBlink = 0
                                            ' Starts the IDLE procedure with 1000; the IDLE
                                            ' messages that follow arrive through mode 4 calls and
                                            ' are counted in POSTCONNECT.
                                            io_GoProcedure(IOPROC.IDLE, 1000)
                                            intSts = STS.POSTCONNECT    ' Wait for IDLE msg
                                        End If
                                    End If

                            End Select
                        End If
                    End If

                Case STS.POSTCONNECT
                    ' Only a mode 4 call carrying IOMSG.IDLE advances the count; any other call
                    ' passes through without change.
                    If intMsg = modIo.IOMSG.IDLE Then
                        intBlink = intBlink + 1
                    End If

                    ' The second IDLE message triggers the status read; until then blnExit stays
                    ' False and the call returns.
                    If intBlink = 2 Then
                        intBlink = 0
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO) ' Lass away..
                        End If

                        strC = New String(ChrW(0), 256)
                        strS = New String(ChrW(0), 256)
                        ' The status decides what is shown: below 0 both names stay "(none)", 0
                        ' gives a card name only, and above 0 also gives the SSID and marks the
                        ' unit connected.
                        gintWFStatus = modIo.WF_GetCardConnectedSSID(strC, strS)
                        gstrWFCardName = "(none)"
                        gstrWFSSIDConnected = "(none)"
                        gblnWFIsConnected = False
                        If gintWFStatus >= 0 Then
                            ' Each name is the buffer text before its first NUL character.
                            intCount = strC.IndexOf(ChrW(0))
                            gstrWFCardName = strC.Substring(0, intCount)
                            If gintWFStatus > 0 Then
                                intCount = strS.IndexOf(ChrW(0))
                                gstrWFSSIDConnected = strS.Substring(0, intCount)
                                gblnWFIsConnected = True
                            End If
                        End If

                        io_GoProcedure(IOPROC.IDLE)
                        ' Starting at 1 drives the two extra rescans handled in WIFILIST.
                        intTimes = 1
                        intTOScanWiFi = 0
                        blnInputSSID = False
                        intSts = STS.REQUESTLIST
                        blnExit = True
                    End If

                Case STS.done

                    ' Teardown: removes the list, closes any open message, progress or input box,
                    ' and hands control to the next page.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    fMain.lblMsgBottom.Visible = False
                    ' False ends the Do loop after this state, since no state follows.
                    blnExit = False

                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO) ' Lass away
                    End If

                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If
                    If gblnInputBoxView Then
                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                    End If
                    ' -1 and -2 put the page back to its inactive values, so only a mode 1 call
                    ' starts it again.
                    intSts = CType(-1, STS)
                    intSTSPrev = -2
                    ' intOptionPagNext comes from app_GotoPag on the exit paths in this call;
                    ' after a mode 2 jump straight to done it is still PAG.init.
                    Call app_StartPag(gPag, -1, intOptionPagNext)

            End Select

            If Not blnExit Then
                Exit Do
            End If
            ' An action is used only on the first pass of a call, so chained states cannot react
            ' to the same button twice.
            intCtlAction = -1

        Loop

    End Sub


    ''' <summary>
    ''' Compares signal values in ascending order. PerSegnaleDeCrescente swaps the arguments for
    ''' descending order and PerNome compares names; GetWiFiSSID sorts with the descending one.
    ''' </summary>
    Private Function PerSegnaleCrescente(ByVal occurrences1 As UDT_WIFISSID, _
         ByVal occurrences2 As UDT_WIFISSID) As Integer

        Return occurrences1.intSignal.CompareTo(occurrences2.intSignal)

    End Function


    Private Function PerSegnaleDeCrescente(ByVal occurrences1 As UDT_WIFISSID, _
         ByVal occurrences2 As UDT_WIFISSID) As Integer

        Return occurrences2.intSignal.CompareTo(occurrences1.intSignal)

    End Function

    Private Function PerNome(ByVal occurrences1 As UDT_WIFISSID, _
         ByVal occurrences2 As UDT_WIFISSID) As Integer

        Return String.Compare(occurrences1.strName, occurrences2.strName)


    End Function

    ''' <summary>
    ''' Marks preferred networks and appends preferred ones that the scan missed, sorts by signal,
    ''' builds list rows, and returns True only if at least one row was made.
    ''' </summary>
    Private Function GetWiFiSSID() As Boolean

        Dim intI As Integer
        Dim blnFound As Boolean
        Dim intIdx1 As Integer
        Dim intIdx2 As Integer
        Dim intIdx As Integer
        Dim intMax As Integer
        Dim blnMissing As Boolean
        Dim intSignal As Integer
        Dim msign As String

        GetWiFiSSID = False

        intMax = 0
        blnFound = False
        blnMissing = False
        ReDim aulstMdata(intMax)


        ' Merging needs both arrays and at least one scanned network; otherwise the available
        ' array is used as it is.
        If Not (IsNothing(gaudtWIFIPreferred)) AndAlso Not IsNothing(gaudtWIFIAvailable) AndAlso gaudtWIFIAvailable.Length > 0 Then
            ' intIdx is fixed at the last scanned index, so later comparisons never match
            ' preferred entries appended in this same pass.
            intIdx2 = gaudtWIFIAvailable.Length - 1  ' Original index in gaudtWIFIAvailable

            intIdx = intIdx2
            If gaudtWIFIPreferred.Length > 0 Then
                For intIdx1 = 0 To gaudtWIFIPreferred.Length - 1
                    blnFound = False
                    For intI = 0 To intIdx
                        If gaudtWIFIPreferred(intIdx1).strName = gaudtWIFIAvailable(intI).strName Then
                            blnFound = True
                            gaudtWIFIAvailable(intI).blnPreferred = True
                            ' A preferred network seen in the scan is marked as in range on the
                            ' preferred entry itself.
                            gaudtWIFIPreferred(intIdx1).blnOutOfRange = False ' We have just detected it!
                        End If
                    Next

                    If Not blnFound Then
                        ' A preferred network missing from the scan is appended as a copy of its
                        ' preferred entry, keeping that entry's out-of-range flag and signal.
                        intIdx2 = intIdx2 + 1 ' IndexMax in gaudtWIFIAvailable
                        ReDim Preserve gaudtWIFIAvailable(intIdx2)
                        gaudtWIFIAvailable(intIdx2) = gaudtWIFIPreferred(intIdx1)

                    End If
                Next

            End If
        End If


        If Not IsNothing(gaudtWIFIAvailable) Then
            If gaudtWIFIAvailable.Length > 0 Then
                lstM.ItemsClear()
                ' Sorted strongest signal first; the row indices stored in intdat refer to this
                ' sorted order.
                Array.Sort(Of UDT_WIFISSID)(gaudtWIFIAvailable, AddressOf PerSegnaleDeCrescente)

                intI = 0
                intIdx = 0
                For intIdx1 = 0 To gaudtWIFIAvailable.Length - 1
                    ReDim Preserve aulstMdata(intI)
                    aulstMdata(intI).des = gaudtWIFIAvailable(intIdx1).strName
                    GetWiFiSSID = True
                    aulstMdata(intI).intdat = intIdx1
                    aulstMdata(intI).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    If gaudtWIFIAvailable(intIdx1).blnPreferred Then
                        aulstMdata(intI).des1 = "Preferred"
                        ' A connected preferred network gets a ChrW(169) mark and sets the title;
                        ' an out-of-range one gets a dagger. When several match, the last one in
                        ' sorted order sets the title.
                        If gstrWFSSIDConnected = gaudtWIFIAvailable(intIdx1).strName Then
                            aulstMdata(intI).app = ChrW(169)
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Unit_connected_to) & " " & _
                                gaudtWIFIAvailable(intIdx1).strName    ' ©
                        End If
                        If gaudtWIFIAvailable(intIdx1).blnOutOfRange Then
                            aulstMdata(intI).app = "†"
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Unit_associated_with) & " " & _
                            gaudtWIFIAvailable(intIdx1).strName '    "†"
                        End If
                    End If
                    ' Out-of-range entries show "(-)" and "0 dBm" instead of a signal bar.
                    If gaudtWIFIAvailable(intIdx1).blnOutOfRange Then
                        aulstMdata(intI).dat = "(-)"
                        aulstMdata(intI).dat1 = "0 dBm"
                    Else


                        ' Bar length from dBm: -60 gives 100 - 60 = 40, then 40 / 10 + 1 = 5 bars.
                        ' -65 gives 4.5, which the conversion rounds to the even 4. At -100 or
                        ' below there is 1 bar, and 0 dBm gives 11.
                        intSignal = -1 * gaudtWIFIAvailable(intIdx1).intSignal
                        If (intSignal >= 100) Then
                            intSignal = 1
                        Else
                            intSignal = 100 - intSignal
                            intSignal = CType((intSignal / 10) + 1, Int32)
                        End If

                        msign = New String(ChrW(124), intSignal) ' |


                        aulstMdata(intI).dat = msign
                        aulstMdata(intI).dat1 = CStr(gaudtWIFIAvailable(intIdx1).intSignal) & "dBm"


                    End If


                    intI = intI + 1
                Next

            End If
        End If

        ' Rows are added only when some were built; with an empty array the list keeps its old
        ' items.
        If GetWiFiSSID Then
            lstM.ItemsAdd(aulstMdata)

        Else

            GetWiFiSSID = False


        End If


    End Function
End Module
'----------------------------------------------------------------------------------------
'   End of file
'----------------------------------------------------------------------------------------
