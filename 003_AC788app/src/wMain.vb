' Drives the machine's standby page: it builds the screen of live readings (refrigerant weight,
' oil in, oil out, tracer, cylinder pressure and temperature) and runs the state machine that
' decides what happens next. Callers feed wStby_Automa an init, goto-state, key or IO-message
' event. It loops over states through pag_entry, keeping its progress in intStsMain, the module
' flags and the gCtl controls that CtlSetup fills. The normal path is init, layoutinit and
' waitpaint, then okpaint and CtlSetup, then STBYENTRY, STARTPROCEDURE, RUNPROCEDURE and INPUT.
' From INPUT, a key, a remote request or a one-second check moves to done, which tears the page
' down and starts the requested page; CloseApp performs the full program shutdown.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports AC788app.modMain

Module wMain
    ' The start-up pressure warnings under the names this page gives them.
    Private Enum IOERR
        ''' <summary>
        ''' The values are the EWID codes themselves, so the option number carried by an
        ''' IOMSG._WARNING message can be matched directly in the ONSTARTUP branch.
        ''' </summary>
        bombola_bassa = EWID.STARTUP_P3_BOMBOLA_LO
        bombola_alta = EWID.STARTUP_P3_BOMBOLA_HI
        LP_bassa = EWID.STARTUP_P1_LP_LO
        LP_alta = EWID.STARTUP_P1_LP_HI
        separatore_bassa = EWID.STARTUP_P2_SEP_LO
        separatore_alta = EWID.STARTUP_P2_SEP_HI
    End Enum


    ''' <summary>
    ''' Current state of wStby_Automa. The done branch sets it to -1, and while it is -1 or done
    ''' every IO message is dropped on entry, so a finished page ignores late traffic.
    ''' </summary>
    Public intStsMain As STSMAIN
    ''' <summary>
    ''' Only cleared in the reset state.
    ''' </summary>
    Private blnEsci As Boolean
    Private lngTimeEsc As Long
    Private lng As Long
    ''' <summary>
    ''' Set by CtlSetup to the inverse of gblnIde and passed to app_ValVideo for the refrigerant,
    ''' oil-in, oil-out and tracer readings. In IDE mode the unit labels change colour to show its
    ''' value.
    ''' </summary>
    Private blnUsareTara As Boolean
    ''' <summary>
    ''' Shared scratch text: it holds the start-up warning message and, during a password prompt,
    ''' the text read back from txtMobInput.
    ''' </summary>
    Private str As String

    '---------------------------------------------------------------------------------------
    ' controlli
    '---------------------------------------------------------------------------------------
    Private Enum CTL
        ''' <summary>
        ''' Indices into gCtl.Ctl for this page. Readings come in triples of value, description and
        ''' unit, so in the full layout i Mod 3 picks the column and i \ 3 picks the row.
        ''' </summary>
        LBLRF = 0
        LBLRFDES = 1
        LBLRFUDM = 2

        LBLOI = 3
        LBLOIDES = 4
        LBLOIUDM = 5

        LBLTR = 6
        LBLTRDES = 7
        LBLTRUDM = 8

        LBLOO = 9
        LBLOODES = 10
        LBLOOUDM = 11

        LBLPB = 12
        LBLPBDES = 13
        LBLPBUDM = 14

        LBLTB = 15
        LBLTBDES = 16
        LBLTBUDM = 17

        ''' <summary>
        ''' The buttons follow every label, so loops over 0 To BTNOK add all controls and the test i
        ''' &gt;= BTNESC picks out just the two buttons.
        ''' </summary>
        BTNESC = 18
        BTNOK = 19
        last = 20   ' *** da allineare all'ultimo controllo ***
    End Enum

    ''' <summary>
    ''' Negative indices for the shared base controls, kept apart from this page's non-negative CTL
    ''' indices. Some names share a value: PICLOGO and BTNESC are both -1, LBLDBGSTRING and PICDXP
    ''' are both -19.
    ''' </summary>
    Public Enum CTLBASE
        PICLOGO = -1
        BTNESC = -1
        BTNTEST = -2
        LBLCOUNT = -4
        LBLMSGBOTTOM = -5
        LBLDBG = -10
        PNLMSGBOX = -11
        LBLMSGBOX = -14
        PGB = -15
        TXTHELP = -16
        LBLDBG1 = -17
        LBLDBG2 = -18
        LBLDBGSTRING = -19
        PICDXP = -19
    End Enum

#Region " layout "

    ''' <summary>
    ''' Pixel grid for the full layout. The row pitch d is (180 - 70) \ 4 = 27, so the four rows
    ''' start at y 70, 97, 124 and 151; values sit at x 167, descriptions at x 3 and units at x 264.
    ''' </summary>
    Private Const LAY_YBASE As Integer = 70
    Private Const LAY_YBOTTOM As Integer = 180
    Private Const LAY_NUMxCOL As Integer = 4
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 167
    Private Const LAY_CTLUX As Integer = 264
    '---------------------------------------------------------------------------------------
    ' Eventi di layout
    '---------------------------------------------------------------------------------------
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        ' Layout-event handler; CtlSetup registers it only for the EN metric and the done state
        ' unregisters it. It acts only on EVNT.UDMPRESSIONI with param2 = 0, and then relabels the
        ' cylinder-pressure unit from param1 read as a DIMENSION.
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        ' Only the pressure unit label is touched; every other label keeps the
                        ' unit text CtlSetup gave it.
                        gCtl.Ctl(CTL.LBLPBUDM).ctl.Text = app_GetsUdm(CType(param1, DIMENSION))
                End Select
        End Select
    End Sub

    '---------------------------------------------------------------------------------------
    ' setup controlli
    '---------------------------------------------------------------------------------------
    Private Function CtlSetup() As Integer
        ' Fills and places this page's controls for one of two layouts, chosen by gblnOilInEnable,
        ' then adds them to fMain. It must run after app_InitCtls has sized gCtl up to BTNOK; it
        ' runs in okpaint and again in reset after app_TogliControlli has removed the old
        ' controls.
        Dim y As Integer
        Dim yRow As Integer
        Dim i As Integer
        Dim col As Integer
        Dim d As Integer
        y = LAY_YBASE
        ' With the constants above this gives d = 27.
        d = (LAY_YBOTTOM - y) \ LAY_NUMxCOL

        '---------------------------------------------------------------------------------------
        '   CTLBASE più in alto dei controlli standard
        '---------------------------------------------------------------------------------------
        app_InitCtls(CTL.BTNOK)

        '---------------------------------------------------------------------------------------
        '   data/ora della macchina
        '---------------------------------------------------------------------------------------
        gstrData = String.Format("{0:00}-{1:00}-{2:00}", Now.Day, Now.Month, Now.Year)
        ' Both strings pad each field to two digits; "00" pads but does not cut, so the year
        ' prints in full. The ORARIO1SEC branch rebuilds the same strings when the minute changes.
        gstrOra = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)

        ' Cylinder-pressure triple at fixed pixel positions in the lower right, the same in both
        ' layouts.
        i = CTL.LBLPBDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Bombola)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 218, 199, 102, 18, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CTL.LBLPB
        ' An .a of -9999 marks a reading that is not available yet, and dots are shown instead.
        ' IIf evaluates both branches, so app_ValVideo still runs even when the dots are used.
        gCtl.Ctl(i).Text = IIf(gauAdc(6).a = -9999, "....", app_ValVideo(DIMENSION.PRESSIONE, gauAdc(6).s, False, -1, 0))
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 222, 219, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CTL.LBLPBUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDMMINI, 287, 223, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        i = CTL.LBLTBDES
        ' The temperature triple mirrors the pressure one in the lower left, with a fixed,
        ' untranslated description.
        gCtl.Ctl(i).Text = "T1"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, -2, 199, 102, 18, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CTL.LBLTB
        gCtl.Ctl(i).Text = IIf(gauAdc(9).a = -9999, "....", app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(9).s, False, -1, 0))
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 2, 219, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CTL.LBLTBUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDMMINI, 67, 223, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)

        i = CTL.LBLRF
        ' Refrigerant shows six dots instead of four while unavailable. Its value uses PESOK05
        ' formatting while the unit label uses PESOK.
        gCtl.Ctl(i).Text = IIf(gauAdc(0).a = -9999, "......", app_ValVideo(DIMENSION.PESOK05, gauAdc(0).s, False, -1, 0))

        i = CTL.LBLRFDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Refrigerante)
        i = CTL.LBLRFUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)

        Dim col_reset As Color


        ' Without oil-in there is a single large centred refrigerant reading. The oil and tracer
        ' triples still get a layout but stay hidden.
        If Not gblnOilInEnable Then

            '---------------------------------------------------------------------------------------
            ' MODE VUOTO
            '---------------------------------------------------------------------------------------

            '   configura display usando la grid di uno schermo standard
            i = CTL.LBLRFDES
            ' col_reset is passed with its default Color value because it is never assigned.
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VERTVALTBND_H40, New Point(20, 90), New Size(280, 30), Color.Black, gColBackground, False, False, col_reset, StringAlignment.Center, StringAlignment.Center, 20, False, BTNHORMAP.last)

            '   utilizza vertical layout
            i = CTL.LBLRF
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VERTVALTBND_H40, New Point(85, 125), New Size(150, 40), gColForeValuesUdm, gColBackValuesUdm, False, False, col_reset, StringAlignment.Center, StringAlignment.Center, 30, False, BTNHORMAP.last)

            '   usa grid 4 colonne
            i = CTL.LBLRFUDM
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 240, 149, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)

            ' LBLOI through LBLOOUDM span the three hidden triples (oil in, tracer, oil out),
            ' placed with default coordinates.
            For i = CTL.LBLOI To CTL.LBLOOUDM
                app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, -1, -1, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
            Next


            '----------------------------------------------
            i = CTL.BTNESC
            ' Both buttons get their horizontal slots. The Esc button gets translated text, the OK
            ' button is left blank, and the loop below hides both.
            gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
            '----------------------------------------------
            i = CTL.BTNOK
            gCtl.Ctl(i).Text = ""
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)
            '----------------------------------------------

            fMain.SuspendLayout()

            ' Every control from index 0 to BTNOK is added to the form. Worked example: i = 4
            ' (LBLOIDES) is hidden as part of the oil rows, and i = 12 (LBLPB) is shown.
            For i = 0 To CTL.BTNOK
                If (i >= CTL.BTNESC) Or (i >= CTL.LBLOI And i <= CTL.LBLOOUDM) Then
                    gCtl.Ctl(i).ctl.Visible = False
                Else
                    gCtl.Ctl(i).ctl.Visible = True
                End If
                fMain.Controls.Add(gCtl.Ctl(i).ctl)
            Next
            ' Tare is applied to the readings only outside IDE mode; the ADC update branch in
            ' wStby_Automa reads this flag.
            blnUsareTara = Not gblnIde
            CType(gCtl.Ctl(CTL.LBLTBDES).ctl, Label).TextAlign = ContentAlignment.TopCenter
            CType(gCtl.Ctl(CTL.LBLPBDES).ctl, Label).TextAlign = ContentAlignment.TopCenter
            ' Layout was suspended so that adding the controls one by one does not relayout the
            ' form each time; ResumeLayout(False) skips an immediate pass.
            fMain.ResumeLayout(False)

        Else

            '---------------------------------------------------------------------------------------
            ' MODE PIENO RECUPERO/CARICA
            '---------------------------------------------------------------------------------------

            '   configura display usando la grid di 4 righe con tre colonne
            i = CTL.LBLOI
            ' Full mode: oil in, tracer and oil out get live text. With gblnPoe the two upper
            ' descriptions name oil types instead of new oil and tracer.
            gCtl.Ctl(i).Text = IIf(gauAdc(1).a = -9999, "....", app_ValVideo(DIMENSION.CAPACITA, gauAdc(1).s, False, -1, 0))
            i = CTL.LBLOIDES
            gCtl.Ctl(i).Text = IIf(gblnPoe, lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio), lng_Gets(IDS.Olio_nuovo))
            i = CTL.LBLOIUDM
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)

            i = CTL.LBLTR
            gCtl.Ctl(i).Text = IIf(gauAdc(3).a = -9999, "....", app_ValVideo(DIMENSION.CAPACITA, gauAdc(3).s, False, -1, 0))
            i = CTL.LBLTRDES
            gCtl.Ctl(i).Text = IIf(gblnPoe, lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio), lng_Gets(IDS.Tracciante))
            i = CTL.LBLTRUDM
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)

            i = CTL.LBLOO
            gCtl.Ctl(i).Text = IIf(gauAdc(2).a = -9999, "....", app_ValVideo(DIMENSION.CAPACITA, gauAdc(2).s, False, -1, 0))
            i = CTL.LBLOODES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Olio_usato)
            i = CTL.LBLOOUDM
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)


            ' Places the twelve triple controls on the 4-row grid. Worked examples: i = 0 is row
            ' 0, column 0, a value at (167, 70); i = 4 is row 1, column 1, a description at (3,
            ' 97); i = 11 is row 3, column 2, a unit at (264, 151 + 7 = 158).
            For i = 0 To CTL.LBLOOUDM

                ' The Mod LAY_NUMxCOL wraps back to row 0 after four rows; twelve controls fill
                ' rows 0 to 3 exactly, so no wrap happens here.
                yRow = y + ((i \ 3) Mod LAY_NUMxCOL) * d
                col = i Mod 3

                Select Case col
                    Case 0
                        ' Valori
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, LAY_CTLX, yRow, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
                    Case 1
                        ' Descrizioni
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, yRow, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
                    Case 2
                        ' unità di misura
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, LAY_CTLUX, yRow + 7, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)

                End Select

            Next


            '----------------------------------------------
            i = CTL.BTNESC
            gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
            '----------------------------------------------
            i = CTL.BTNOK
            gCtl.Ctl(i).Text = ""
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)
            '----------------------------------------------

            fMain.SuspendLayout()

            ' In this layout every label is visible and only the two buttons are hidden.
            For i = 0 To CTL.BTNOK
                If i >= CTL.BTNESC Then
                    gCtl.Ctl(i).ctl.Visible = False
                Else
                    gCtl.Ctl(i).ctl.Visible = True
                End If
                fMain.Controls.Add(gCtl.Ctl(i).ctl)
            Next
            blnUsareTara = Not gblnIde
            ' Unit labels start green in IDE mode and white otherwise. ADC updates later recolour
            ' them in IDE mode to show whether tare is applied.
            If gblnIde Then
                gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.Green
                gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.Green
                gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.Green
                gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.Green
            Else
                gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.White
                gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.White
                gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.White
                gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.White
            End If
            CType(gCtl.Ctl(CTL.LBLTBDES).ctl, Label).TextAlign = ContentAlignment.TopCenter
            CType(gCtl.Ctl(CTL.LBLPBDES).ctl, Label).TextAlign = ContentAlignment.TopCenter
            ' logo BT
            If gblnBTFunctionEnable Then
                picLogoBT = New PictureBox
                picLogoBT.Width = 16
                picLogoBT.Height = 20
                picLogoBT.Image = ce_GetBitmapFromFile(App.strPath & "logoBT.bmp")
                picLogoBT.Left = 250
                picLogoBT.Top = 5
                picLogoBT.SizeMode = PictureBoxSizeMode.StretchImage
                picLogoBT.Visible = False
                fMain.Controls.Add(picLogoBT)
            End If
            fMain.ResumeLayout(False)

        End If

        ' Registered only for the EN metric. The done state makes the matching unregister call
        ' under the same test, so the handler is not left attached after the page ends.
        If gidMetrica = GMETRICA.EN Then
            app_EventLayout(EVNT.UDMMOLTIPLICATORE, AddressOf OnEvent_AppLayout, True)
        End If

    End Function

#End Region

    '---------------------------------------------------------------------------------------
    ' automa
    '---------------------------------------------------------------------------------------
    Public Enum STSMAIN
        ''' <summary>
        ''' States in the order the page normally goes through them. done tears the page down, and
        ''' afterwards intStsMain holds -1, which is outside this list.
        ''' </summary>
        init
        layoutinit
        waitpaint
        okpaint
        airpurgeoff
        reset
        STARTUP
        ONSTARTUP
        ONSTARTUP_USER
        STBYENTRY
        STARTPROCEDURE
        RUNPROCEDURE
        INPUT
        idle
        done
    End Enum

    ''' <summary>
    ''' Which protected menu the open password prompt belongs to; idPwdsel is -1 when no prompt is
    ''' open.
    ''' </summary>
    Private Enum PWDSEL
        SERVICE
        PRODUZIONE
        DEVELOPMENT
    End Enum
    Private idPwdsel As PWDSEL = -1
    ''' <summary>
    ''' Last minute for which the clock was painted. -1 forces a repaint on the first tick after
    ''' STBYENTRY.
    ''' </summary>
    Private intMinut As Integer = -1
    Private lngOrario As Long = -1

    Private blnEulaVisible As Boolean = False
    ''' <summary>
    ''' Set when the EULA is accepted; the next one-second tick consumes it and moves to the INSTALL
    ''' page.
    ''' </summary>
    Private blnGoInstall As Boolean = False
    ''' <summary>
    ''' blnOnPassword is true while a password box is open. blnPwdVerified is set by the one-second
    ''' tick once the typed text matches, and the re-sent key then opens the menu.
    ''' </summary>
    Private blnOnPassword As Boolean = False
    Private blnPwdVerified As Boolean = False
    Private blnOnAirPurge As Boolean = False
    ''' <summary>
    ''' One-second ticks counted since the last air purge. STBYENTRY and purge completion reset it
    ''' to 0, and above 300 a new purge starts.
    ''' </summary>
    Private intCountAirPurge As Integer = -1

    Public picLogoBT As PictureBox = Nothing

    ''' <summary>
    ''' Entry point for every event on this page. Mode INIT restarts at init, GOTOSTS jumps to the
    ''' state in intParam, KEYPC supplies a key code, and IOMESSAGE supplies an IO message plus
    ''' option. Any state that sets blnEvent runs the next state in the same call, with the same id
    ''' and msgid still in hand.
    ''' </summary>
    Public Sub wStby_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Records the state that was last left; it is kept across calls.
        Static intStsPrev As STSMAIN = STSMAIN.init
        Dim blnEvent As Boolean
        Dim intReqPag As PAG = PAG.init
        Dim id As Integer = -1
        Dim msgid As IOMSG = -1
        Dim option1 As Integer = -1
        ' Calls spent in waitpaint. After more than five, each call forces frmMain to repaint.
        ' Nothing here leaves waitpaint; a GOTOSTS call must set the next state.
        Static cntpaint As Integer = 0
        ' Keeps the message-box tint applied only once across a series of start-up warnings; it is
        ' cleared when the procedure completes.
        Static blnWarning As Boolean = False
        Static cnt As Integer = 0

        Dim intStsOld As Integer
        Dim i As Integer
        Dim s As String
        Dim p As String
        Dim j As String

        If intMode = AUTOMA.INIT Then intStsMain = STSMAIN.init
        If intMode = AUTOMA.GOTOSTS Then intStsMain = CType(intParam, STSMAIN)
        If intMode = AUTOMA.KEYPC Then id = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            ' Messages that arrive after done has run (state -1), or while done is current, are
            ' dropped before they can change any state.
            If intStsMain = STSMAIN.done Or intStsMain = -1 Then Exit Sub
            msgid = CType(intParam, IOMSG)
            option1 = intOption
        End If

pag_entry:

        blnEvent = False
        ' Each pass through the loop pumps the message queue, so chained state changes keep the UI
        ' responsive.
        Application.DoEvents()

        ' Completion of an air purge is caught in any state, before the state switch runs. The
        ' message is consumed, the counter restarts, and control goes to airpurgeoff, which starts
        ' the standby procedure again.
        If (msgid = IOMSG.PROCEDURECOMPLETE) And (blnOnAirPurge) Then
            msgid = -1
            intCountAirPurge = 0
            blnOnAirPurge = False

            intStsMain = STSMAIN.airpurgeoff

        End If

        ' Saved so the previous state can be recorded after the switch.
        intStsOld = intStsMain

        Select Case intStsMain

            ' The IO thread is started only when gblnIoOk is set. The chain then continues into
            ' layoutinit in the same call.
            Case STSMAIN.init

                SetPag(PAG.STBY)

                fMain.Init()
                If gblnIoOk Then io_VaiThread(True)
                blnEvent = True

                intStsMain = STSMAIN.layoutinit

            ' Hides every control already on the form before fMain.LayoutInit builds the
            ' application layout, then waits in waitpaint.
            Case STSMAIN.layoutinit

                fMain.SuspendLayout()
                For Each c As Control In fMain.Controls
                    c.Visible = False
                Next
                fMain.ResumeLayout(True)

                '-----------------------------------
                ' inizializzo il layout applicazione
                '-----------------------------------
                fMain.LayoutInit()

                blnEvent = True
                intStsMain = STSMAIN.waitpaint

            Case STSMAIN.waitpaint

                cntpaint += 1
                If cntpaint > 5 Then frmMain.Update()

            ' Controls that are enabled become visible. Disabled ones are only enabled on this
            ' pass and stay hidden until a later pass shows them.
            Case STSMAIN.okpaint

                fMain.SuspendLayout()
                For Each c As Control In fMain.Controls
                    If c.Enabled Then
                        c.Visible = True
                    Else
                        c.Enabled = True
                    End If
                Next
                fMain.ResumeLayout(True)

                CtlSetup()

                blnEulaVisible = False
                blnGoInstall = False

                '-----------------------------------
                ' pag STARTUP
                '-----------------------------------
                blnEvent = True
                intStsMain = STSMAIN.STARTUP

                '* 14/11/2008 eulaok
                If (gblnChecksumError = True) Or (gblnSNError = True) Then
                    intStsMain = STSMAIN.STBYENTRY
                End If
                ' Both branches end in STBYENTRY, so from here the page skips the STARTUP sensor
                ' check; STARTUP is reached only through GOTOSTS.
                intStsMain = STSMAIN.STBYENTRY


            ' Starts service procedure 2 and moves to ONSTARTUP. Its warnings and completion then
            ' arrive as IOMESSAGE calls.
            Case STSMAIN.STARTUP

                blnWarning = False

                intStsMain = STSMAIN.ONSTARTUP

                blnEvent = True

                io_GoProcedure(IOPROC.SERVICE, 2)

            ' Handles messages from the start-up procedure while it runs.
            Case STSMAIN.ONSTARTUP

                Select Case msgid

                    Case IOMSG._WARNING

                        ' Any warning code outside IOERR is shown as "?" followed by the number.
                        ' Example: an option1 equal to EWID.STARTUP_P3_BOMBOLA_LO shows the low
                        ' cylinder pressure text.
                        str = "? " & CStr(option1)

                        Select Case option1

                            Case IOERR.bombola_bassa
                                str = lng_Gets(IDS.Pressione_bombola_bassa)

                            Case IOERR.bombola_alta
                                str = lng_Gets(IDS.Pressione_bombola_alta)

                            Case IOERR.LP_bassa
                                str = lng_Gets(IDS.Pressione_LP_bassa)

                            Case IOERR.LP_alta
                                str = lng_Gets(IDS.Pressione_LP_alta)

                            Case IOERR.separatore_bassa
                                str = lng_Gets(IDS.Pressione_separatore_bassa)

                            Case IOERR.separatore_alta
                                str = lng_Gets(IDS.Pressione_separatore_alta)

                        End Select

                        ' The splash is hidden so that the message box can be seen; ONSTARTUP_USER
                        ' shows the splash again.
                        fSplash.Visible = False
                        Application.DoEvents()

                        If Not blnWarning Then
                            blnWarning = True
                            fMain.pnlMsgBox.BackColor = gcolApplication
                        End If

                        ' The sensor-check heading goes on the first line and the specific warning
                        ' on the second.
                        str = lng_Gets(IDS.Controllo_sensori) & vbLf & str

                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, lng_Gets(IDS.Premere_OK_per_continuare))
                        Application.DoEvents()

                        ' The page waits for the user; the start-up procedure receives no reply
                        ' until a key arrives.
                        intStsMain = STSMAIN.ONSTARTUP_USER

                    ' The message-box colour is restored only if a warning tinted it, then standby
                    ' begins.
                    Case IOMSG.PROCEDURECOMPLETE

                        If blnWarning Then
                            blnWarning = False
                            fMain.pnlMsgBox.BackColor = Color.White
                        End If

                        blnEvent = True
                        intStsMain = STSMAIN.STBYENTRY

                    Case IOMSG._ERROR

                End Select

            ' Any key closes the box and sends AD_USER = 1 to the IO layer so the start-up
            ' procedure can go on. The state returns to ONSTARTUP without chaining, so the next
            ' warning or completion arrives as a new message.
            Case STSMAIN.ONSTARTUP_USER

                If id > -1 Then

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                    '   OK con l'utente
                    io_SetValue(IOTODLL.AD_USER, 1)

                    intStsMain = STSMAIN.ONSTARTUP

                    fSplash.Visible = True
                    Application.DoEvents()

                    fMain.Focus()

                    Application.DoEvents()

                End If

            ' Clears both abort flags, repaints the service background, removes all controls and
            ' rebuilds them with CtlSetup before going back to standby.
            Case STSMAIN.reset

                gblnAbortUser = False
                gblnAbortProc = False

                app_PaintIXTEVIOService(GMODEDRAW.FONDO)

                app_TogliControlli(fMain, False)


                CtlSetup()

                blnEvent = True
                intStsMain = STSMAIN.STBYENTRY
                blnEsci = False

            ' Undoes the gray background that the air purge gave the four main readings, clears
            ' the abort flags and restarts the standby procedure.
            Case STSMAIN.airpurgeoff

                i = CTL.LBLRF
                gCtl.Ctl(i).ctl.BackColor = gColBackValuesUdm
                i = CTL.LBLOI
                gCtl.Ctl(i).ctl.BackColor = gColBackValuesUdm
                i = CTL.LBLOO
                gCtl.Ctl(i).ctl.BackColor = gColBackValuesUdm
                i = CTL.LBLTR
                gCtl.Ctl(i).ctl.BackColor = gColBackValuesUdm

                gblnAbortUser = False
                gblnAbortProc = False

                blnEvent = True
                intStsMain = STSMAIN.STARTPROCEDURE


            ' Standby entry clears all password and EULA-prompt state. It also forces a clock
            ' repaint on the next tick and restarts the air-purge count from 0.
            Case STSMAIN.STBYENTRY

                gblnOnChangePag = False
                blnOnPassword = False
                blnPwdVerified = False
                idPwdsel = -1
                intMinut = -1
                lngOrario = -1
                blnOnAirPurge = False
                intCountAirPurge = 0
                cnt = 0

                blnEvent = True
                intStsMain = STSMAIN.STARTPROCEDURE

            ' The state is set to RUNPROCEDURE before the standby procedure is started, and the
            ' loop reaches it in the same call.
            Case STSMAIN.STARTPROCEDURE

                blnEvent = True
                intStsMain = STSMAIN.RUNPROCEDURE

                io_GoProcedure(IOPROC.STANDBY, 0)

            Case STSMAIN.RUNPROCEDURE

                ' Stays here until the IO layer reports that the procedure has started; only then
                ' are keys and messages handled.
                If msgid = IOMSG.PROCEDURESTART Then intStsMain = STSMAIN.INPUT

            ' Keys are handled first, when id > -1. Otherwise the IO message in msgid, if any, is
            ' handled.
            Case STSMAIN.INPUT

                If id > -1 Then

                    ' In ship mode every key except 18 is turned into a restart notice and
                    ' discarded; key 18 still goes through the checks below.
                    If gblnShipMode And (id <> 18) Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Impostazione_Ship_Mode) & vbLf & lng_Gets(IDS.Riavviare_l_unita), 800, False, "")
                        id = -1
                    End If

                    ' While the EULA is shown, the next key answers it: 18 closes the application,
                    ' and 19 stores 1 in ini entry 3 and schedules the install page. Any other key
                    ' is consumed and clears the flag, so the next tick loads and shows the EULA
                    ' again.
                    If blnEulaVisible Then
                        blnEulaVisible = False
                        Select Case id
                            Case 18
                                intStsMain = STSMAIN.done : CloseApp()
                            Case 19
                                '* 10/11/2008 eulaok
                                gauIni(3).Val = CStr(1)
                                app_IniWriteVal(3)
                                fMain.txtHelp.Visible = False
                                gblnEulaOk = True
                                blnGoInstall = True
                        End Select
                        id = -1
                    End If

                    ' Key 18 cancels an open password prompt and closes the input box; the key is
                    ' then consumed.
                    If blnOnPassword Then
                        If (id = 18) Then
                            blnOnPassword = False
                            blnPwdVerified = False
                            idPwdsel = -1
                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                            id = -1
                        End If
                    End If

                    Select Case id

                        Case 18

                        ' Each page key sets done with blnEvent, so the done branch runs in this
                        ' same call and hands intReqPag to app_StartPag.
                        Case 112
                            intStsMain = STSMAIN.done
                            intReqPag = app_GotoPag(PAG.RECUPERO)
                            blnEvent = True

                        Case 113
                            intStsMain = STSMAIN.done
                            intReqPag = app_GotoPag(PAG.VUOTO)
                            blnEvent = True

                        Case 114
                            intStsMain = STSMAIN.done
                            intReqPag = app_GotoPag(PAG.CARICA)
                            blnEvent = True

                        Case 115
                            intStsMain = STSMAIN.done
                            intReqPag = app_GotoPag(PAG.AUTOMATICA)
                            blnEvent = True

                        Case 116
                            intStsMain = STSMAIN.done
                            intReqPag = app_GotoPag(PAG.FLUSHING)
                            blnEvent = True

                        Case 117

                            ' A missing database only produces an alarm; the database menu is
                            ' opened anyway, with STBY as its return page.
                            If Not (gblnDbOnLine) Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Nessun_DB_presente), 800, False, "")
                            End If
                            gblnBrowseDbRequest = True
                            gPagReturn = PAG.STBY
                            intReqPag = app_GotoPag(PAG.MENUDBASE)
                            intStsMain = STSMAIN.done
                            blnEvent = True

                        Case 118
                            intReqPag = app_GotoPag(PAG.MENUMAIN)
                            blnEvent = True
                            intStsMain = STSMAIN.done

                        ' Two-press protocol: the first press opens an input box limited to the
                        ' length of the expected entry. Once the one-second tick matches the text,
                        ' it sends the same key again, and that second press, with blnPwdVerified
                        ' set and a matching selection, opens the menu.
                        Case 124, 125

                            If Not (blnOnPassword) Then
                                blnOnPassword = True
                                blnPwdVerified = False
                                idPwdsel = IIf(id = 124, PWDSEL.SERVICE, PWDSEL.PRODUZIONE)
                                str = lng_Gets(IDS.Inserire_password)
                                ' The length argument is the length of the entry that the tick
                                ' compares against.
                                app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, str, IIf(id = 124, "12345".Length, "54321".Length), True)
                            ElseIf blnPwdVerified AndAlso ((id = 124 And idPwdsel = PWDSEL.SERVICE) Or (id = 125 And idPwdsel = PWDSEL.PRODUZIONE)) Then
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                                blnOnPassword = False
                                blnPwdVerified = False
                                idPwdsel = -1
                                intStsMain = STSMAIN.done
                                intReqPag = app_GotoPag(IIf(id = 124, PAG.MENUSERVICE, PAG.MENUPRODUCTION))
                                blnEvent = True
                            End If

                        Case 126

                            ' Same two-press protocol as above for the development menu.
                            If Not (blnOnPassword) Then
                                blnOnPassword = True
                                blnPwdVerified = False
                                idPwdsel = PWDSEL.DEVELOPMENT
                                str = lng_Gets(IDS.Inserire_password)
                                app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, str, "54321".Length, True)
                            ElseIf blnPwdVerified AndAlso idPwdsel = PWDSEL.DEVELOPMENT Then
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                                blnOnPassword = False
                                blnPwdVerified = False
                                idPwdsel = -1
                                intStsMain = STSMAIN.done
                                intReqPag = app_GotoPag(PAG.MENUDEVELOPMENT)
                                blnEvent = True
                            End If

                    End Select

                Else

                    If msgid > -1 Then

                        ' Counts ADC updates received between one-second ticks; the ORARIO1SEC
                        ' branch sets it back to 0.
                        Static cntAdc As Integer = 0

                        Select Case msgid

                            Case IOMSG.DXPAUTOMATICA
                                ' A remote IXTEVIO request that arrives while a message box is open is
                                ' dropped, not deferred.
                                If Not gblnMsgBoxView Then
                                    ' A remote request marks the task as remote, clears the
                                    ' previous remote data and leaves for the matching page; the
                                    ' next four cases follow the same pattern.
                                    gblnIXTEVIOTask = True
                                    Clear_DatiIXTEVIO()
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.AUTOMATICA)
                                    blnEvent = True
                                End If

                            Case IOMSG.DXPCARICA
                                If Not gblnMsgBoxView Then
                                    gblnIXTEVIOTask = True
                                    Clear_DatiIXTEVIO()
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.CARICA)
                                    blnEvent = True
                                End If

                            Case IOMSG.DXPVUOTO
                                If Not gblnMsgBoxView Then
                                    gblnIXTEVIOTask = True
                                    Clear_DatiIXTEVIO()
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.VUOTO)
                                    blnEvent = True
                                End If

                            Case IOMSG.DXPRECUPERO
                                If Not gblnMsgBoxView Then
                                    gblnIXTEVIOTask = True
                                    Clear_DatiIXTEVIO()
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.RECUPERO)
                                    blnEvent = True
                                End If

                            Case IOMSG.DXPFLUSHING
                                If Not gblnMsgBoxView Then
                                    gblnIXTEVIOTask = True
                                    Clear_DatiIXTEVIO()
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.FLUSHING)
                                    blnEvent = True
                                End If

                            ' Periodic work, run in this order: close the splash, shutdown,
                            ' serial-number error, checksum error, EULA, install, production test,
                            ' password check, air-purge count, wireless check, clock.
                            Case IOMSG.ORARIO1SEC

                                If gblnOkSplash Then
                                    gblnOkSplash = False
                                    ' The splash is moved off-screen before it is hidden and
                                    ' closed.
                                    fSplash.Left = 3000
                                    fSplash.Visible = False
                                    fSplash.Close()
                                    Application.DoEvents()
                                End If

                                ' Any shutdown reason other than NORMAL closes the application and
                                ' stops handling this tick.
                                If gShutDown <> SHUTDOWN.NORMAL Then
                                    intStsMain = STSMAIN.done : CloseApp()
                                    Exit Sub
                                End If

                                ' The alarm is shown and the shutdown reason is set. On the next
                                ' tick the check above calls CloseApp, which shows that reason on
                                ' the splash for 5.5 s.
                                If gblnSNError Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_Serial_Number), 1000, False, "")
                                    gShutDown = SHUTDOWN.ERROR_SN
                                    blnEvent = True
                                End If

                                ' Checked only when there is no serial-number error; it sends the
                                ' user to the calibration page.
                                If gblnChecksumError And Not gblnSNError Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_di_checksum) & vbLf & lng_Gets(IDS.Necessaria_calibrazione), 1000, False, "")
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.MENUTARATURE)
                                    blnEvent = True
                                End If

                                ' The EULA is shown only when no SN or checksum error is present.
                                ' It is read from a file in the application folder named after the
                                ' language id, and when the file is absent a "MISSING" line is
                                ' shown instead.
                                If (Not gblnEulaOk And Not gblnSNError And Not gblnChecksumError) AndAlso Not blnEulaVisible Then
                                    blnEulaVisible = True
                                    p = App.strPath & gidLngg.ToString() & ".eula"
                                    If Not System.IO.File.Exists(p) Then
                                        s = "File " & gidLngg.ToString() & ".eula MISSING"
                                    Else
                                        s = app_ReadTextFile(p, True)
                                    End If
                                    fMain.txtHelp.BackColor = Color.Black
                                    fMain.txtHelp.ForeColor = Color.White
                                    fMain.txtHelp.Height = 150
                                    fMain.txtHelp.Text = s
                                    fMain.txtHelp.Visible = True
                                    fMain.txtHelp.Focus()
                                    fMain.txtHelp.ReadOnly = True
                                End If

                                ' Set when the EULA is accepted with key 19; it moves to the
                                ' install page one tick later.
                                If blnGoInstall Then
                                    blnGoInstall = False
                                    intStsMain = STSMAIN.done
                                    intReqPag = app_GotoPag(PAG.INSTALL)
                                    blnEvent = True
                                End If

                                ' The boot production test runs only if nothing else requested a
                                ' page this tick and every check has passed. The flag is cleared
                                ' whatever gintProductionTest holds; for values other than 1 and
                                ' 2, intReqPag stays PAG.init but the page still goes to done.
                                If gblnProductionTestOnBoot AndAlso (intReqPag = PAG.init And Not gblnSNError And Not gblnChecksumError And gblnEulaOk) Then
                                    Select Case gintProductionTest
                                        Case 1
                                            intReqPag = app_GotoPag(PAG.PRODUCTIONTEST2)
                                        Case 2
                                            intReqPag = app_GotoPag(PAG.PRODUCTIONTEST3)
                                    End Select
                                    gblnProductionTestOnBoot = False
                                    intStsMain = STSMAIN.done
                                    blnEvent = True
                                End If

                                ' Compares the typed text with the entry expected for the selected
                                ' prompt. On a match it clears the field, marks the prompt
                                ' verified, waits 100 ms and sends the same key code back through
                                ' io_Notify to finish the two-press protocol.
                                If blnOnPassword Then
                                    str = txtMobInput.Text
                                    If str = "12345" And idPwdsel = PWDSEL.SERVICE Then
                                        txtMobInput.Text = ""
                                        blnPwdVerified = True
                                        System.Threading.Thread.Sleep(100)
                                        io_Notify(IONOTIFY.KEYB, 124, 0, 0)
                                    End If
                                    If str = "54321" And idPwdsel = PWDSEL.PRODUZIONE Then
                                        txtMobInput.Text = ""
                                        blnPwdVerified = True
                                        System.Threading.Thread.Sleep(100)
                                        io_Notify(IONOTIFY.KEYB, 125, 0, 0)
                                    End If
                                    If str = "54321" And idPwdsel = PWDSEL.DEVELOPMENT Then
                                        txtMobInput.Text = ""
                                        blnPwdVerified = True
                                        System.Threading.Thread.Sleep(100)
                                        io_Notify(IONOTIFY.KEYB, 126, 0, 0)
                                    End If
                                End If

                                ' Worked count: after STBYENTRY the counter is 0, and the 301st
                                ' tick starts the air-purge procedure and grays the four main
                                ' readings. The counter stops until PROCEDURECOMPLETE is caught at
                                ' the top of the loop.
                                If Not blnOnAirPurge Then
                                    intCountAirPurge += 1
                                    If intCountAirPurge > 300 Then
                                        blnOnAirPurge = True
                                        io_GoProcedure(IOPROC.AIRPURGE, 0)
                                        i = CTL.LBLRF
                                        gCtl.Ctl(i).ctl.BackColor = Color.Gray
                                        i = CTL.LBLOI
                                        gCtl.Ctl(i).ctl.BackColor = Color.Gray
                                        i = CTL.LBLOO
                                        gCtl.Ctl(i).ctl.BackColor = Color.Gray
                                        i = CTL.LBLTR
                                        gCtl.Ctl(i).ctl.BackColor = Color.Gray
                                    End If
                                End If

                                cntAdc = 0
                                app_CheckWireless()

                                ' The date and clock text is rebuilt and repainted only when the
                                ' minute changes, not on every tick.
                                i = Now.Minute
                                If i <> intMinut Then
                                    intMinut = i
                                    gstrData = String.Format("{0:00}-{1:00}-{2:00}", Now.Day, Now.Month, Now.Year)
                                    gstrOra = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)
                                    app_PaintDataOra(GMODEDRAW.FONDOTESTO)
                                End If

                            Case IOMSG.ADCVALUECHANGED

                                cntAdc += 1

                                ' The option selects the ADC channel. Channels 0 to 3 are shown
                                ' with tare handling and their ADCVAL id, 6 is cylinder pressure
                                ' and 9 is temperature; other channels are ignored.
                                Select Case intOption
                                    Case 0
                                        j = app_ValVideo(DIMENSION.PESOK05, gauAdc(0).s, blnUsareTara, ADCVAL.B1_REFRIGERANTE, 0)
                                        gCtl.Ctl(CTL.LBLRF).ctl.Text = j
                                        ' In IDE mode the unit colour shows the tare state: white
                                        ' when tare is applied, yellow when it is not.
                                        If gblnIde Then
                                            If blnUsareTara Then
                                                gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.White
                                            Else
                                                gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.Yellow
                                            End If
                                        End If
                                    Case 1
                                        j = app_ValVideo(DIMENSION.CAPACITA, gauAdc(1).s, blnUsareTara, ADCVAL.B2_OLIOIN, 0)
                                        gCtl.Ctl(CTL.LBLOI).ctl.Text = j
                                        If gblnIde Then
                                            If blnUsareTara Then
                                                gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.White
                                            Else
                                                gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.Yellow
                                            End If
                                        End If
                                    Case 2
                                        j = app_ValVideo(DIMENSION.CAPACITA, gauAdc(2).s, blnUsareTara, ADCVAL.B3_OLIOOUT, 0)
                                        gCtl.Ctl(CTL.LBLOO).ctl.Text = j
                                        If gblnIde Then
                                            If blnUsareTara Then
                                                gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.White
                                            Else
                                                gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.Yellow
                                            End If
                                        End If
                                    Case 3
                                        j = app_ValVideo(DIMENSION.CAPACITA, gauAdc(3).s, blnUsareTara, ADCVAL.B4_TRACCIANTE, 0)
                                        gCtl.Ctl(CTL.LBLTR).ctl.Text = j
                                        If gblnIde Then
                                            If blnUsareTara Then
                                                gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.White
                                            Else
                                                gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.Yellow
                                            End If
                                        End If
                                    Case 6
                                        j = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(6).s, False, -1, 0)
                                        gCtl.Ctl(CTL.LBLPB).ctl.Text = j
                                    Case 9
                                        j = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(9).s, False, -1, 0)
                                        ' A temperature that formats as NaN is shown as dashes.
                                        j = j.Replace("NaN", "---")
                                        gCtl.Ctl(CTL.LBLTB).ctl.Text = j
                                End Select

                        End Select

                    End If

                End If


            ' Teardown: unregisters the layout handler, repaints the version and clock areas,
            ' disposes the BT logo, puts the IO layer into idle and marks the state -1 before
            ' starting the next page.
            Case STSMAIN.done

                '-----------------------------------
                ' OUT
                '-----------------------------------

                If gidMetrica = GMETRICA.EN Then app_EventLayout(EVNT.UDMMOLTIPLICATORE, AddressOf OnEvent_AppLayout, False)
                app_PaintVersion(GMODEDRAW.FONDO)
                app_PaintDataOra(GMODEDRAW.FONDO)

                If picLogoBT IsNot Nothing Then
                    fMain.Controls.Remove(picLogoBT)
                    If picLogoBT.Image IsNot Nothing Then picLogoBT.Image.Dispose()
                    picLogoBT.Dispose()
                    picLogoBT = Nothing
                End If

                '   prg locale
                io_GoProcedure(IOPROC.IDLE, 0)

                intStsMain = -1

                ' intReqPag is whatever app_GotoPag returned earlier in this call, or PAG.init
                ' when no page was requested.
                app_StartPag(CInt(gPag), -1, CInt(intReqPag))

        End Select

        ' Only real state changes update intStsPrev; a pass that keeps the same state leaves it as
        ' it was.
        If intStsOld <> intStsMain Then intStsPrev = CType(intStsOld, STSMAIN)

        ' Chaining: any state that set blnEvent runs the next state now, without waiting for
        ' another event.
        If blnEvent Then GoTo pag_entry


    End Sub

    ''' <summary>
    ''' Program shutdown sequence. It marks a page change, draws an END marker at the top left and
    ''' shows the splash. It then closes the IO utility and idles the procedure, removes the
    ''' controls, stops the IO thread, moves the form off-screen and closes it. The order matters:
    ''' IO is closed before its thread is stopped.
    ''' </summary>
    Private Sub CloseApp()

        Dim r As Rectangle

        '-----------------------------------
        ' pag ShutDown
        '-----------------------------------

        r = New Rectangle(1, 1, 25, 10)
        gblnOnChangePag = True
        gGra.FillRectangle(gBruWhite, r)
        gGra.DrawString("END", gFnt, New SolidBrush(Color.Blue), 3, -1, New StringFormat(StringFormatFlags.NoClip))
        goSplash()

        Application.DoEvents()

        fSplash.lblVer.Text = "shutdown"
        fSplash.lblVer.Refresh()

        io_IoUtility(IOUTILITY.CLOSE, "", -1, -1, -1)
        io_GoProcedure(IOPROC.IDLE, -1)

        ' A non-normal shutdown shows its reason name on the splash for 5.5 s so it can be read
        ' before the program exits.
        If gShutDown <> SHUTDOWN.NORMAL Then
            fSplash.lblMsg.Text = gShutDown.ToString()
            fSplash.lblMsg.Refresh()
            System.Threading.Thread.Sleep(5500)
        End If

        gstrDbgLog = "close library..." : io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        System.Threading.Thread.Sleep(500)


        '    togli i controlli per evitare problemi di entry su DESK utilizzando tastiera
        Application.DoEvents()
        ' Removing the controls here keeps keyboard input from reaching them while the form
        ' closes.
        app_TogliControlli(fMain, False)

        '   chiudi il thread dlg
        io_VaiThread(False)

        ' The form is moved off-screen so that it is no longer seen during the final cleanup
        ' steps.
        fMain.Left = 30000

        Application.DoEvents()


        gstrDbgLog = "main done..." : io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()


        ' fMain.Done runs before Close, and the final 1.5 s wait follows the close.
        fMain.Done()
        Application.DoEvents()
        fMain.Close()
        System.Threading.Thread.Sleep(1500)

    End Sub

    '-------------------------------------------------------------
    ' Apre un file Bitmap dalla directory dell'applicazione
    '-------------------------------------------------------------
    Private Sub TestGetBitmap()

        ' Centres picLogo horizontally on the bitmap. Worked example: a 320-pixel form and a
        ' 201-pixel bitmap give 59.5, which CInt rounds to even, so Left is 60. Any failure, such
        ' as a missing file, is swallowed and the logo is left unchanged.
        Try

            Dim bmp As Bitmap = New Bitmap(App.strPath & "BMPS\logoBTbig.bmp")
            fMain.picLogo.Left = CInt((fMain.Width - bmp.Width) / 2)
            fMain.picLogo.Width = bmp.Width
            fMain.picLogo.Image = bmp
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Alternates on each call, starting with a read: it reads 11 characters at offset 0 into a
    ''' buffer of spaces, and the next call writes 11 fixed characters to the same offset.
    ''' </summary>
    Private Sub TestEeprom()

        Static blnAdd As Boolean = True
        Dim s As String

        If blnAdd Then
            s = Space(11)
            io_IoUtility(IOUTILITY.READ_EEPROM, s, 0, -1, -1)
        Else
            s = "XXXXXXXXXXX"
            io_IoUtility(IOUTILITY.WRITE_EEPROM, s, 0, -1, -1)
        End If

        blnAdd = Not blnAdd
    End Sub

End Module
