' Shows the Ethernet settings page, where the IP address, subnet mask and default gateway are
' edited and saved as a static configuration. uLanConfig_Automa is a state machine driven by
' repeated calls: mode 1 restarts it, mode 2 forces a state, mode 3 delivers a pressed control
' index, and mode 4 delivers an IO message. The layout state loads the current settings into
' gstrLanConfig, builds the controls through CtlSetup and copies the values into astrLanConfig. On
' OK, OnChangeValues refreshes that copy from the text boxes, only the changed fields are written
' to FEC1.cfg, and the settings are applied before returning to the setup menu.
Option Strict Off
Option Explicit On



Imports gIni = AC788app.modIniFile
Imports gCtl = AC788app.modAppLayout
Imports gLng = AC788app.modLingue
Imports gGrp = AC788app.modrbGruppo
Imports AC788app.modAlarm


Module uLanConfig


    ''' <summary>
    ''' Working copy with four slots, 0 to 3: address type, IP, subnet and gateway. It is filled
    ''' from gstrLanConfig on layout and from the text boxes by OnChangeValues.
    ''' </summary>
    Dim astrLanConfig(3) As String

    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' CtlSetup places LBLIPADDRESS through TXTGATEWAY as label/input pairs by index, so each label
    ''' must keep an even value directly before its text box. last is the control count, 9.
    ''' </summary>
    Private Enum CTL
        LBLIPADDRESS = 0
        TXTIPADDRESS
        LBLSUBNET
        TXTSUBNET
        LBLGATEWAY
        TXTGATEWAY

        BTNESC
        BTNOK
        LBLTITLE

        last

    End Enum

    Const LAY_YBASE = 75
    Const LAY_YBOTTOM = 205
    Const LAY_NUMxCOL = 5

    Const LAY_CTLDX = 3
    Const LAY_CTLX = 112 + 48

    Private intSts As STS
    Dim str As String
    Private Function CtlSetup() As Integer
        Dim y0, dy, ictl As Integer
        Dim riga, colonna, yy As Integer
        Dim i As Integer

        y0 = LAY_YBASE
        ' With base 75, bottom 205 and 5 rows, the row spacing is (205 - 75) \ 5 = 26 pixels.
        dy = (LAY_YBOTTOM - y0) \ LAY_NUMxCOL
        ' ----> setup controls
        app_InitCtls(CTL.last - 1)
        ' LINGUA

        ictl = CTL.LBLIPADDRESS
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ip_Address)

        ictl = CTL.TXTIPADDRESS
        ' The boxes read gstrLanConfig 1 to 3, which app_LoadNetworkSetting refreshes in the
        ' layout state just before CtlSetup runs.
        gCtl.Ctl(ictl).Text = gstrLanConfig(1)

        ictl = CTL.LBLSUBNET
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Subnet_Mask)

        ictl = CTL.TXTSUBNET
        gCtl.Ctl(ictl).Text = gstrLanConfig(2)

        ictl = CTL.LBLGATEWAY
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Default_Gateway)

        ictl = CTL.TXTGATEWAY
        gCtl.Ctl(ictl).Text = gstrLanConfig(3)

        For ictl = CTL.LBLIPADDRESS To CTL.TXTGATEWAY
            ' For example, ictl 3 (TXTSUBNET) gives row 3 \ 2 = 1, so y = 75 + 26 = 101, and
            ' column 3 Mod 2 = 1, the input column at x 160. The six controls use only rows 0 to
            ' 2.
            yy = y0 + ((ictl \ 2) Mod LAY_NUMxCOL) * dy
            colonna = (ictl) Mod 2
            Select Case colonna
                Case 0 ' descrizione
                    app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.DES, LAY_CTLDX, yy, 150)

                Case 1 ' controllo
                    app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, yy, 140, 13)

            End Select
        Next


        ictl = CTL.LBLTITLE
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ethernet_Configuration)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.TITLE, 10, 35, , 25, col:=CODCOLOR.BLUE)

        '-----------
        ictl = CTL.BTNOK
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, btnmap:=BTNHORMAP.OK)
        '-----------
        ictl = CTL.BTNESC
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, btnmap:=BTNHORMAP.ESC)

      
        ' ---> add controls to form
        fMain.SuspendLayout()

        ' All nine controls, including the title and buttons, are added while form layout is
        ' suspended.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function

    Public Sub uLanConfig_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = PARAM_NONE, Optional intOption As Integer = PARAM_NONE)
        ' -2 matches no state, so the first pass always logs the state; done resets it to -2 for
        ' the next visit.
        Static sgintSts As Integer = -2
        Dim blnExit As Boolean
        Dim i As Integer
        Static gPag As PAG = PAG.init ' kept across calls: done may run in a call nested by DoEvents (a queued IDLE message)
        Dim IntMsg, intPAram_ As Integer
        Dim iop As IOMSG
        IntMsg = -1
        iop = PARAM_NONE
        intPAram_ = PARAM_NONE
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then IntMsg = intParam
        If intMode = 4 Then
            iop = intParam
            intPAram_ = intOption
        End If

        ' blnExit True means run another pass, not leave. A state sets it to chain into the next
        ' state within the same call; otherwise the loop ends after one pass and waits for the
        ' next call.
        While True

            blnExit = False
            'applicazione di gestione eventi di windows     
            Application.DoEvents()

            ' debug: se intSTS cambia..visualizzo il msg'
            If intSts <> sgintSts Then
                sgintSts = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If


            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain)
                    blnExit = True
                    ' Init goes on to the layout in the same call.
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    ' This must run before CtlSetup, which reads gstrLanConfig into the text
                    ' boxes.
                    app_LoadNetworkSetting()

                    ' ----> setup controls
                    CtlSetup()


                    gblnOnChangePag = False

                    ' ----> fill form

                    For i = 0 To UBound(gstrLanConfig)
                        astrLanConfig(i) = gstrLanConfig(i)
                    Next

                    gMultiEdit = True
                   
                    gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Focus()

                    ' ----> goto next
                    intSts = STS.USERINPUT
                    ' blnExit stays False, so the call returns here; later calls bring the button
                    ' and IO messages.
                    io_GoProcedure(IOPROC.IDLE, 1000)

                Case STS.USERINPUT

                    ' evento da IO
                    If iop = IOMSG.IDLE Then
                        Dim blnRet As Boolean
                        blnRet = OnChangeValues()

                    End If


                    ' bottoni di comando

                    If IntMsg > -1 Then

                        Select Case IntMsg

                            Case CTL.BTNESC
                                ' A press is ignored while the button is disabled.
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then

                                    ' exci dalla funzione
                                    blnExit = True

                                    intSts = STS.done
                                    ' Leaves for the previous page gPagp without writing anything;
                                    ' blnExit is True, so done runs in this same call.
                                    gPag = app_GotoPag(gPagp)
                                End If

                            Case CTL.BTNOK
                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then

                                    ' This refresh ensures the comparisons below see the latest
                                    ' edits.
                                    OnChangeValues()

                                    app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "TYPE", "AddressType", "Static")
                                    ' AddressType is always written, but each address key only
                                    ' when its trimmed box text differs from the loaded value. For
                                    ' example, if only the gateway was edited, only Gateway is
                                    ' written.
                                    If astrLanConfig(1) <> gstrLanConfig(1) Then
                                        app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "IPInformation", "Ip", gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Text.ToString())
                                    End If
                                    If astrLanConfig(2) <> gstrLanConfig(2) Then
                                        app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "IPInformation", "Subnet", gCtl.Ctl(CTL.TXTSUBNET).ctl.Text.ToString())
                                    End If
                                    If (astrLanConfig(3) <> gstrLanConfig(3)) Then
                                        app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "IPInformation", "Gateway", gCtl.Ctl(CTL.TXTGATEWAY).ctl.Text.ToString())
                                    End If

                                    ' The settings are applied only after the ini keys have been
                                    ' written.
                                    app_ChangeNetworkSetting()
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Static_IP_set_correctly), 2500)
                                    ' exci dalla funzione
                                    blnExit = True

                                    intSts = STS.done
                                    ' done runs in this same call and starts MENUSETUP.
                                    gPag = app_GotoPag(PAG.MENUSETUP)

                                End If

                        End Select

                    End If

                Case STS.done
                    blnExit = False
                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                    ' PARAM_NONE matches no Case, so later calls do nothing until mode 1 restarts
                    ' the page.
                    intSts = PARAM_NONE
                    sgintSts = -2

                    io_GoProcedure(IOPROC.IDLE)

                    ' gPag carries the page chosen by ESC or OK.
                    app_StartPag(modApp.gPag, PARAM_NONE, gPag)


            End Select

            If Not blnExit Then Exit While

            ' A button message is handled once; states chained in the same call see -1.
            IntMsg = -1


        End While
    End Sub
    Private Function OnChangeValues() As Boolean
        Dim blnRet As Boolean
        Dim i As Integer

        blnRet = False
        astrLanConfig(0) = "Static"

        astrLanConfig(1) = gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Text.TrimEnd(" "c)
        astrLanConfig(2) = gCtl.Ctl(CTL.TXTSUBNET).ctl.Text.TrimEnd(" "c)
        astrLanConfig(3) = gCtl.Ctl(CTL.TXTGATEWAY).ctl.Text.TrimEnd(" "c)

        For i = 0 To UBound(astrLanConfig)
            If astrLanConfig(i) <> gstrLanConfig(i) Then
                blnRet = True
                Exit For
            End If
        Next


        Return blnRet

    End Function

End Module
