''' <summary>
''' Runs a service screen that lists live analog readings: either two oil-capacity channels or three
''' pressure channels, chosen by gModeServiceDisplay. wServiceDisplay_Automa is a state machine that
''' callers re-enter with a mode argument. It builds the title, buttons and a three-column list
''' through CtlSetup, fills the rows through Setup_Display, then asks the I/O layer for one channel
''' per one-second tick until every row has been requested. ADC change messages update the matching
''' row's converted and raw text, and on English metric a unit-change event relabels rows. Esc
''' removes the list, sets the I/O back to idle and hands the result of app_GotoPag(gPagp) to
''' app_StartPag.
''' </summary>
Module wServiceDisplay


    ''' <summary>
    ''' Chooses the title in CtlSetup and the set of rows in Setup_Display; both read it in the
    ''' LAYOUT state, so it must be set before the automaton is started with mode 1.
    ''' </summary>
    Public gModeServiceDisplay As GIDSERVICEDISPLAY

    ''' <summary>
    ''' Current state, kept at module level so it persists between calls; done sets it to -1, so no
    ''' case matches until a mode 1 or mode 2 call.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Created in CtlSetup and disposed in done; OnEvent_AppLayout and the ADC update write to it
    ''' in between.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Row data shown by lstM, where row index equals list item index; intdat holds the ADC channel
    ''' used to find a row when a reading arrives.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM

#Region " LAY "
    Private Const LAY_SPUNTAW As Integer = 20
    Private Const LAY_SPUNTAX As Integer = 10
    Private Const LAY_MENUYBASE As Integer = 60
    Private Const LAY_MENUYBOTTOM As Integer = 210

    Private Const LAY_MENUNUMxCOL As Integer = 5
    Private Const LAY_MENUHCTL As Integer = 20
    Private Const LAY_MENUWCTL As Integer = 50
    Private Const LAY_MENUXCTL As Integer = 30
    Private Const LAY_MENUXPIC As Integer = 5
    Private Const LAY_MENUHPIC As Integer = 20
    Private Const LAY_MENUWPIC As Integer = 20

    Private y0, y1, h0, h1, w, l0, t0, w0 As Integer


#End Region

#Region " VAR "


    ''' <summary>
    ''' Channel of the last reading handled; Setup_Display sets it to 0 through its ByRef argument.
    ''' </summary>
    Private idIoAdc As ADCVAL

#End Region

#Region " ENUM "
    ''' <summary>
    ''' States run in the order init, LAYOUT, WAITPROCOK, USERINPUT, done.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        WAITPROCOK
        done
    End Enum
    Public Enum GIDSERVICEDISPLAY
        OILINOUT
        PRESSURE
        TRANSDUCERTEST
    End Enum
    ''' <summary>
    ''' Indexes into gCtl.Ctl; last is the control count, not a control.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
#End Region

#Region " OE "


    ''' <summary>
    ''' Registered only on English metric; on a unit change it rewrites the unit text of one row and
    ''' keeps that row's value, type and raw text.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Dim inti As Integer
        Select Case code
            Case EVNT.UDMPRESSIONI
                'permesso cambiare misura solo in server display
                Select Case param2
                    Case 0
                        inti = 1
                    Case 1
                        inti = 2
                    Case 2
                        inti = 0
                End Select
                lstM.ItemTriploModify(inti, aulstMdata(inti).dat, aulstMdata(inti).itemtype, aulstMdata(inti).dat1, app_GetsUdm(param1))
        End Select
    End Sub

#End Region

#Region " FU "

    ''' <summary>
    ''' Creates the title and two buttons in gCtl, then builds the list control hidden and adds
    ''' everything to fMain inside one suspended layout pass.
    ''' </summary>
    Private Function CtlSetup() As Integer
        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' With these constants, h1 = (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ (LAY_MENUNUMxCOL)
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0
        Dim inti As Integer
        ' CTL.last - 1 is 2, the highest control index.
        app_InitCtls(CTL.last - 1)


        Dim titolo As String = ""
        Select Case gModeServiceDisplay
            Case GIDSERVICEDISPLAY.OILINOUT
                titolo = lng_Gets(IDS.Display_cells)
            Case GIDSERVICEDISPLAY.PRESSURE
                titolo = lng_Gets(IDS.Display_pressures)
            Case GIDSERVICEDISPLAY.TRANSDUCERTEST
                titolo = lng_Gets(IDS.Transducer_test)
        End Select

        inti = CTL.LBLTITLE
        gCtl.Ctl(inti).Text = titolo
        app_LayoutAndSetCtl(inti, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 40, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)
        inti = CTL.BTNESC
        gCtl.Ctl(inti).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(inti, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)
        inti = CTL.BTNOK
        gCtl.Ctl(inti).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(inti, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

        'LSTMOBILE
        lstM = New clsLstMobile
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font("Arial", 12.0F, FontStyle.Bold)
        lstM.FontMini = New Font("Courier New", 8.0F, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        ' The list sits at (5, 80) and is 310 by 140, which shows 5 full 26-pixel rows.
        lstM.Location = New Point(0 + LAY_MENUXCTL - 25, 60 + 20)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(280 + 30, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = LAY_MENUYBOTTOM
        lstM.TriploWidth2 = 70
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font("Courier New", 8.0F, FontStyle.Bold)
        lstM.TriploFont3 = New Font("Courier New", 8.0F, FontStyle.Regular)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Kept hidden until Setup_Display has filled it in the LAYOUT state.
        lstM.Visible = False

        '-----------------------------------------------------------------------------------------CONTROLLI
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        For inti = 0 To CTL.last - 1
            gCtl.Ctl(inti).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(inti).ctl)
        Next inti
        ' Esc is shown only after every channel has been requested; nothing in this module makes
        ' OK visible.
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        fMain.ResumeLayout(False)
        ' The handler is added only on English metric, and done removes it under the same check.
        If gidMetrica = GMETRICA.EN Then
            Dim intEv As Integer = 0
            app_EventLayout(intEv, AddressOf OnEvent_AppLayout, True)
        End If
    End Function
    ''' <summary>
    ''' Each call handles at most one input, then runs the current state; states that set blnExit
    ''' loop back at once instead of waiting for the next call.
    ''' </summary>
    Public Sub wServiceDisplay_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
#Region " VAR "
        Const kLblTraceMe As String = "wServiceDisplay.Automa"
        ' -2 matches no state, so the first pass always traces; done resets it.
        Static intSTSold As Integer = -2
        Dim blnExit, blnNoBtnNext, blnFirstStep As Boolean
        Dim inti, intj As Integer
#End Region
        Dim pagret As PAG = PAG.init
        Dim intselect As Integer = -1
        ' -1 means no I/O message came with this call.
        Dim msg As IOMSG = CType(-1, IOMSG)
        Dim intOpt As Integer = -1
        ' Index of the next row to request; Static so it survives between tick calls, and reset to
        ' 0 in LAYOUT.
        Static x As Integer = 0
        ' Mode 1 restarts from init, mode 2 forces a state, mode 3 passes the clicked control, and
        ' mode 4 passes an I/O message with its option.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intselect = intParam
        If intMode = 4 Then
            msg = intParam
            intOpt = intOption
        End If

LoopAutoma:
        blnExit = False
        Application.DoEvents()


        'TRACE ------------------------------------------------------------------------------
        If intSts <> intSTSold Then
            intSTSold = intSts
            io_DebugString("   #app STS: " & intSts.ToString())
        End If
        'END TRACE --------------------------------------------------------------------------
        If msg > -1 Then
            'NUOVO DATO DA IOMMANAGER
            Select Case msg
                ' Handled before the state switch, so readings update rows whatever the current
                ' state is.
                Case IOMSG.ADCVALUECHANGED
                    idIoAdc = intOption
                    'cerco indice
                    For inti = 0 To aulstMdata.Length - 1
                        If aulstMdata(inti).intdat = idIoAdc Then
                            Exit For
                        End If
                    Next inti
                    If (inti >= 0 And inti < aulstMdata.Length) Then
                        aulstMdata(inti).dat = io_AdcValGets(idIoAdc)
                        ' dat holds the converted text and dat1 the raw .a field, matching the
                        ' Val/Raw labels set in des1.
                        aulstMdata(inti).dat1 = CStr(gauAdc(idIoAdc).a)
                        lstM.ItemTriploModify(inti, aulstMdata(inti).dat, aulstMdata(inti).itemtype, aulstMdata(inti).dat1)
                    End If
            End Select
        End If
        Select Case intSts
            Case wServiceDisplay.STS.init
                ' Clears the previous page's controls, then blnExit loops straight into LAYOUT.
                app_TogliControlli(fMain)
                blnExit = True
                intSts = STS.LAYOUT

            Case wServiceDisplay.STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False
                intSts = STS.WAITPROCOK
                ' Passing idIoAdc ByRef leaves it at 0 once the rows are built.
                Setup_Display(idIoAdc)
                lstM.SelectedIndex = -1
                lstM.Visible = True
                ' Starts the service procedure and shows a wait box that WAITPROCOK closes after
                ' the last request.
                io_GoProcedure(IOPROC.SERVICE)
                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere))
                x = 0

            Case wServiceDisplay.STS.WAITPROCOK
                If msg > -1 Then
                    'NUOVO DATO DA IOMMANAGER
                    Select Case msg
                        Case IOMSG.ORARIO1SEC
                            ' Each one-second tick sends one row's channel. With three pressure
                            ' rows, ticks at x = 0, 1, 2 send P1_LP, P3_BOMBOLA and P2_SEPARATORE,
                            ' and the third tick closes the wait box and moves to USERINPUT.
                            idIoAdc = CInt(aulstMdata(x).intdat)
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdc)
                            If x = aulstMdata.Length - 1 Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                intSts = STS.USERINPUT
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If
                            x += 1
                    End Select
                End If
            Case wServiceDisplay.STS.USERINPUT
                If intselect > -1 Then
                    Select Case intselect
                        Case CTL.BTNESC
                            blnExit = True
                            intSts = wServiceDisplay.STS.done
                            ' The result is kept for app_StartPag in done, which runs on this same
                            ' call because blnExit is set.
                            pagret = app_GotoPag(gPagp)
                    End Select
                End If

            Case wServiceDisplay.STS.done
                If gidMetrica = GMETRICA.EN Then
                    Dim intEv As Integer = 0
                    ' Unregisters the handler added in CtlSetup, under the same metric check.
                    app_EventLayout(intEv, AddressOf OnEvent_AppLayout, False)
                End If
                'togli controlli inseriti da noi non associati a ctl globale
                fMain.Controls.Remove(lstM)
                lstM.Dispose()
                blnExit = False

                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                ' -1 matches no state, so later calls do nothing until a mode 1 or mode 2 call;
                ' resetting intSTSold makes the next start trace again.
                intSts = CType(-1, STS)
                intSTSold = -2
                io_GoProcedure(IOPROC.IDLE)
                app_StartPag(gPag, , pagret)
        End Select

        If blnExit Then
            'ATTENZIONE RIENTRO NELL'AUTOMA
            intselect = -1
            GoTo LoopAutoma
        End If
    End Sub

#End Region

#Region " FU "

    ''' <summary>
    ''' Rebuilds aulstMdata for the current mode with placeholder text until the first reading, then
    ''' loads it into lstM; it returns True and sets idselect to 0.
    ''' </summary>
    Private Function Setup_Display(ByRef idselect As Integer) As Boolean
        Dim inti, intu, inim, inic, inia, inir As Integer
        Dim adc As ADCVAL
        Dim blnRet As Boolean = False

        lstM.ItemsClear()
        idselect = -1



        blnRet = True
        Select Case gModeServiceDisplay
            Case GIDSERVICEDISPLAY.OILINOUT
                inti = 0
                adc = ADCVAL.B2_OLIOIN
                ' ReDim starts a new one-row array, and each ReDim Preserve grows it by one while
                ' keeping earlier rows.
                ReDim aulstMdata(inti)
                aulstMdata(inti).des = lng_Gets(IDS.Olio_nuovo)
                aulstMdata(inti).intdat = CInt(adc)
                aulstMdata(inti).dat = "-.-"
                aulstMdata(inti).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(inti).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                ' des1 and dat1 fill the small extra column with labels and the raw reading.
                aulstMdata(inti).des1 = "Val" & vbLf & "Raw"
                aulstMdata(inti).dat1 = "-"

                inti += 1
                ReDim Preserve aulstMdata(inti)
                adc = ADCVAL.B3_OLIOOUT
                aulstMdata(inti).des = lng_Gets(IDS.Olio_usato)
                aulstMdata(inti).intdat = CInt(adc)
                aulstMdata(inti).dat = "-.-"
                aulstMdata(inti).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(inti).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(inti).des1 = "Val" & vbLf & "Raw"
                aulstMdata(inti).dat1 = "-"


            ' Both modes show the same three pressure rows; their order fixes the row mapping used
            ' in OnEvent_AppLayout.
            Case GIDSERVICEDISPLAY.PRESSURE, GIDSERVICEDISPLAY.TRANSDUCERTEST

                inti = 0

                ReDim aulstMdata(inti)
                adc = ADCVAL.P1_LP
                aulstMdata(inti).des = lng_Gets(IDS.Pressione_LP)
                aulstMdata(inti).intdat = CInt(adc)
                aulstMdata(inti).dat = "-.-"
                aulstMdata(inti).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(inti).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(inti).des1 = "Val" & vbLf & "Raw"
                aulstMdata(inti).dat1 = "-"

                inti += 1
                ReDim Preserve aulstMdata(inti)
                adc = ADCVAL.P3_BOMBOLA
                aulstMdata(inti).des = lng_Gets(IDS.Pressione_Bombola)
                aulstMdata(inti).intdat = CInt(adc)
                aulstMdata(inti).dat = "-.-"
                aulstMdata(inti).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(inti).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(inti).des1 = "Val" & vbLf & "Raw"
                aulstMdata(inti).dat1 = "-"

                inti += 1
                ReDim Preserve aulstMdata(inti)
                adc = ADCVAL.P2_SEPARATORE
                aulstMdata(inti).des = lng_Gets(IDS.Pressione_Separatore)
                aulstMdata(inti).intdat = CInt(adc)
                aulstMdata(inti).dat = "-.-"
                aulstMdata(inti).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(inti).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(inti).des1 = "Val" & vbLf & "Raw"
                aulstMdata(inti).dat1 = "-"


        End Select

        idselect = 0
        ' Loaded in one call after all rows are set, so list item i shows aulstMdata(i).
        lstM.ItemsAdd(aulstMdata)

        Return blnRet
    End Function


#End Region


End Module
