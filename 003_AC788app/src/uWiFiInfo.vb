' Shows the WiFi card name, SSID, IP address, subnet mask, gateway and DHCP state on fMain, then
' waits for OK or Esc to leave the page. uWiFiInfo_Automa is a state machine driven by repeated
' calls, and the module field intSts carries its state between them through init, LAYOUT, GETINFO,
' USERINPUT and done. CtlSetup builds the controls in LAYOUT. GETINFO fills the value labels from
' gstrWFCardName, gstrWFSSIDConnected and gaudtTCPInfo. A later call with mode 3 delivers the
' pressed button, and done starts the page returned by app_GotoPag(gPagp).
Imports System.Threading

Module uWiFiInfo
    Private Enum STS
        init
        LAYOUT
        GETINFO
        USERINPUT
        done
    End Enum
    ' ---- costanti di layout ----
    Private Const LAY_YBASE As Integer = 70
    ''' <summary>
    ''' The six caption/value rows are spread evenly between LAY_YBASE and LAY_YBOTTOM, giving a row
    ''' spacing of (205 - 70) \ 6 = 22.
    ''' </summary>
    Private Const LAY_YBOTTOM As Integer = 205
    Private Const LAY_NUMxCOL As Integer = 6
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 160
    ''' <summary>
    ''' Persists across calls, so each call resumes the page where the previous one stopped.
    ''' </summary>
    Private intSts As STS
    Private str As String

    ' ---- elenco dei controlli ----
    Private Enum CTL
        ''' <summary>
        ''' The first twelve members must stay in caption/value pairs with captions at even indexes,
        ''' because CtlSetup lays out indexes 0 to 11 by parity and by pair number.
        ''' </summary>
        LBLCARD = 0
        LBLCARDVALUE
        LBLSSID
        LBLSSIDVALUE
        LBLIPADDRESS
        LBLIPADDRESSVALUE
        LBLSUBNET
        LBLSUBNETVALUE
        LBLGATEWAY
        LBLGATEWAYVALUE
        LBLDHCP
        LBLDHCPVALUE
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum

    ''' <summary>
    ''' Set for the whole GETINFO block, so a call that reaches GETINFO while the block is still
    ''' running skips it and leaves intSts unchanged.
    ''' </summary>
    Private inGetInfo As Boolean = False

    ''' <summary>
    ''' Creates every control from index 0 to CTL.last - 1, places it and adds it to fMain. It is
    ''' called only from the LAYOUT state.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim intY0 As Integer
        Dim intDY As Integer
        Dim ix As Integer
        Dim intYcoord As Integer
        Dim intCol As Integer

        intY0 = LAY_YBASE
        intDY = (LAY_YBOTTOM - intY0) \ LAY_NUMxCOL


        app_InitCtls(CTL.last - 1)
        ' layout righe dei testi
        ix = CTL.LBLCARD
        gCtl.Ctl(ix).Text = "Card"
        ix = CTL.LBLCARDVALUE
        gCtl.Ctl(ix).Text = "-"
        ix = CTL.LBLSSID
        gCtl.Ctl(ix).Text = lng_Gets(IDS.WIFI_SSID)
        ix = CTL.LBLSSIDVALUE
        gCtl.Ctl(ix).Text = "-"
        ix = CTL.LBLIPADDRESS
        gCtl.Ctl(ix).Text = lng_Gets(IDS.Ip_Address)
        ix = CTL.LBLIPADDRESSVALUE
        gCtl.Ctl(ix).Text = "-"
        ix = CTL.LBLSUBNET
        gCtl.Ctl(ix).Text = lng_Gets(IDS.Subnet_Mask)
        ix = CTL.LBLSUBNETVALUE
        gCtl.Ctl(ix).Text = "-"
        ix = CTL.LBLGATEWAY
        gCtl.Ctl(ix).Text = lng_Gets(IDS.Default_Gateway)
        ix = CTL.LBLGATEWAYVALUE
        gCtl.Ctl(ix).Text = "-"
        ix = CTL.LBLDHCP
        gCtl.Ctl(ix).Text = "DHCP"
        ix = CTL.LBLDHCPVALUE
        ' The DHCP value starts blank while the other values start as "-". Either text stays if no
        ' entry in gaudtTCPInfo matches the card.
        gCtl.Ctl(ix).Text = ""

        ' Row = (ix \ 2) Mod 6, because \ binds tighter than Mod. For example, ix = 5 (IP value)
        ' is row 2, so Y = 70 + 2 * 22 - 5 = 109, and the value is drawn at x 160, y 114.
        For ix = 0 To 11
            ' calcola la colonna del controllo
            intCol = ix \ 2 Mod LAY_NUMxCOL
            ' calcola la posizione Y del controllo
            intYcoord = intY0 + intCol * intDY - 5
            ' Even indexes are captions at x 3 and width 150. Odd indexes are value boxes at x
            ' 160, width 140 and height 20.
            Select Case (ix And 1)
                Case 0
                    app_LayoutAndSetCtl(ix, CTLLAYOUTTYPE.DES, LAY_CTLDX, intYcoord + LAY_CTLDX, 150, , , CODCOLOR.BLACK)
                    gCtl.Ctl(ix).ctl.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
                Case 1
                    app_LayoutAndSetCtl(ix, CTLLAYOUTTYPE.VAL, LAY_CTLX, intYcoord + 5, 140, 20, , CODCOLOR.BLACK)
                    gCtl.Ctl(ix).ctl.BackColor = Color.Blue
                    gCtl.Ctl(ix).ctl.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
            End Select

        Next
        ix = CTL.LBLTITLE
        gCtl.Ctl(ix).Text = lng_Gets(IDS.WIFI_WiFi_Info)
        app_LayoutAndSetCtl(ix, CTLLAYOUTTYPE.TITLE, 10, 35, , 25, , CODCOLOR.BLUE)

        ix = CTL.BTNOK
        gCtl.Ctl(ix).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ix, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
        ix = CTL.BTNESC
        gCtl.Ctl(ix).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ix, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ' attiva i controlli creati
        fMain.SuspendLayout()
        ' SuspendLayout/ResumeLayout(False) batch the additions, so fMain does not re-layout after
        ' each control is added.
        For ix = 0 To CTL.last - 1
            gCtl.Ctl(ix).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(ix).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' intMode selects the input: 1 restarts from init, 2 jumps to the state given in intParam, 3
    ''' passes a button index in intParam, and 4 passes an IOMSG with its detail in intOption. Any
    ''' other value just resumes intSts.
    ''' </summary>
    Public Sub uWiFiInfo_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Static intStep As Integer = -2

        Dim intBtn As Integer
        Dim blnExit As Boolean
        Dim intIOMsg As IOMSG
        Dim intIODetail As Integer
        Dim ix As Integer

        Dim intNextPag As PAG = PAG.init
        Dim blnLayoutFatto As Boolean

        intBtn = -1
        intIOMsg = -1
        intIODetail = -1
        blnLayoutFatto = False

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            intBtn = intParam
        End If
        If intMode = 4 Then
            intIOMsg = CType(intParam, IOMSG)
            intIODetail = intOption
        End If

        ' A state that sets blnExit to True runs the next state in the same call and clears intBtn
        ' so the button is consumed once. A state that leaves blnExit False returns. A first call
        ' therefore runs init, LAYOUT and GETINFO and stops in USERINPUT.
        Do
            blnExit = False
            Application.DoEvents()
            Select Case intSts
                ' Removes the controls already on fMain before this page builds its own.
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnExit = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    If Not blnLayoutFatto Then
                        CtlSetup()
                        blnLayoutFatto = True
                        gblnOnChangePag = False
                        io_GoProcedure(IOPROC.IDLE, 1000)
                        intSts = STS.GETINFO
                        blnExit = True
                    End If
                Case STS.GETINFO
                    ' The card name and SSID come from globals. The IP, subnet, gateway and DHCP
                    ' values are read only after WF_Callback(7), a 200 ms pause and
                    ' WF_GetInfoTcpIp.
                    If Not inGetInfo Then
                        inGetInfo = True
                        If gblnWFIsConnected Then
                        End If
                        gCtl.Ctl(CTL.LBLCARDVALUE).ctl.Text = gstrWFCardName
                        gCtl.Ctl(CTL.LBLSSIDVALUE).ctl.Text = gstrWFSSIDConnected

                        ' information update ?
                        WF_Callback(7)
                        Thread.Sleep(200)
                        WF_GetInfoTcpIp()
                        If Not IsNothing(gaudtTCPInfo) Then
                            ' ricerca information per la scheda corrente
                            For ix = 0 To gaudtTCPInfo.Length - 1
                                ' There is no early exit from the loop, so if several entries
                                ' share the card name, the last one wins.
                                If gstrWFCardName = gaudtTCPInfo(ix).strName Then
                                    gCtl.Ctl(CTL.LBLIPADDRESSVALUE).ctl.Text = gaudtTCPInfo(ix).strIP
                                    ' Empty gateway or subnet strings are shown as "(none)".
                                    gCtl.Ctl(CTL.LBLGATEWAYVALUE).ctl.Text = CStr(IIf(gaudtTCPInfo(ix).strGateway = "", "(none)", gaudtTCPInfo(ix).strGateway))
                                    gCtl.Ctl(CTL.LBLSUBNETVALUE).ctl.Text = CStr(IIf(gaudtTCPInfo(ix).strSubnetMask = "", "(none)", gaudtTCPInfo(ix).strSubnetMask))
                                    gCtl.Ctl(CTL.LBLDHCPVALUE).ctl.Text = CStr(IIf(gaudtTCPInfo(ix).blnDhcpEnabled, "enabled", "disabled"))
                                End If
                            Next
                        End If

                        ' blnExit stays False here, so the call returns and the page waits for a
                        ' mode 3 call.
                        intSts = STS.USERINPUT
                        inGetInfo = False
                    End If
                Case STS.USERINPUT
                    ' user inout: button pressed ?
                    If intIOMsg = IOMSG.IDLE Then
                    End If

                    ' A button that is disabled is ignored, and the page stays in USERINPUT.
                    If intBtn > -1 Then
                        Select Case intBtn
                            Case CTL.BTNESC
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                    blnExit = True
                                    intSts = STS.done
                                    ' intNextPag is local, but done runs in the same call because
                                    ' blnExit is True, so the value reaches app_StartPag.
                                    intNextPag = app_GotoPag(gPagp)
                                End If

                            Case CTL.BTNOK
                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                    blnExit = True
                                    intSts = STS.done
                                    intNextPag = app_GotoPag(gPagp)
                                End If
                                blnLayoutFatto = False
                        End Select
                    End If

                ' Closes any open message box or progress bar before switching page.
                Case STS.done
                    blnExit = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False)
                    End If
                    ' -1 matches no Case, so later calls without mode 1 or 2 fall straight out of
                    ' the loop and do nothing.
                    intSts = -1
                    intStep = -2
                    io_GoProcedure(IOPROC.IDLE)
                    app_StartPag(gPag, -1, intNextPag)
            End Select

            If blnExit Then
                intBtn = -1
            Else
                Exit Do
            End If
        Loop
    End Sub

End Module
