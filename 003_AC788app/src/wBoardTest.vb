''' <summary>
''' Runs a board test page as a state machine. Each call to wBoardTest_Automa hands it a key or an
''' IO message and advances intSts. It lays out the page, fills a three-column list with one row per
''' analog input, and then walks those inputs once per ORARIO1SEC tick, passing each id to the IO
''' layer. Incoming ADCVALUECHANGED messages refresh the matching row. After the user presses OK,
''' later ticks switch each digital output on and then off through row 0 of the list, ending with
''' the pump. The module fields carry the list, its rows and the test progress between calls.
''' </summary>
Module wBoardTest
    ''' <summary>
    ''' Current state. It persists between calls; AUTOMA_INIT and AUTOMA_SETSTS overwrite it.
    ''' </summary>
    Private intSts As STS

    Private lstM As clsLstMobile
    ''' <summary>
    ''' List rows. Row 0 is the digital-output row; each row from 1 up holds one analog input, and
    ''' its intdat is that input's ADCVAL id.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    Private Const LAY_SPUNTAW = 20
    Private Const LAY_SPUNTAX = 10


    Private Const LAY_MENUYBASE = 60
    Private Const LAY_MENUYBOTTOM = 210
    Private Const LAY_MENUNUMxCOL = 5
    Private Const LAY_MENUHCTL = 20
    Private Const LAY_MENUWCTL = 50
    Private Const LAY_MENUXCTL = 30

    Private Const LAY_MENUXPIC = 5
    Private Const LAY_MENUHPIC = 20
    Private Const LAY_MENUWPIC = 20
    Private y0 As Integer
    Private y1 As Integer
    Private h0 As Integer
    Private h1 As Integer
    Private w As Integer
    Private l0 As Integer
    Private t0 As Integer
    Private w0 As Integer
    ''' <summary>
    ''' ADC id last sent to or reported by the IO layer. Setup_Display leaves it at 0 through its
    ''' ByRef argument.
    ''' </summary>
    Private idIoAdc As modIo.ADCVAL
    ''' <summary>
    ''' Digital output under test. It is reset when OK is pressed and moves up by one at each
    ''' off-to-on toggle.
    ''' </summary>
    Private idIoDig As modIo.IODIG
    ''' <summary>
    ''' True while the on/off sweep of digital outputs is running; it stops USERINPUT from starting
    ''' a second sweep on top of it.
    ''' </summary>
    Private blnOnTest As Boolean
    ''' <summary>
    ''' Builds the title and the OK and ESC buttons, then configures lstM and adds it to fMain
    ''' hidden. It has to run before Setup_Display, which fills lstM.
    ''' </summary>
    Private Function CtlSetup() As Integer
        'LBLTITLE
        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' Row pitch of the menu area, for example (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        app_InitCtls(CTL.last - 1)

        Dim k As Integer
        Dim j As Integer
        Dim i As Integer
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_Board)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 31, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)

        lstM = New clsLstMobile
        lstM.Triplo = True
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = System.Drawing.Color.Black
        lstM.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        lstM.MagnifyFont = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.ForecolorMini = System.Drawing.Color.Green
        lstM.Grid = True

        lstM.HeightItem = 12

        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 52)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 155)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 230
        ' Gives the second column whatever remains of the width, for example 310 - 230 = 80.
        lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.TriploFont2 = New System.Drawing.Font("Courier New", 10.0!, System.Drawing.FontStyle.Bold)
        lstM.TriploFont3 = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular)
        lstM.StandardTextAlignHor = StringAlignment.Near

        ' The list stays hidden until LAYOUT has filled it.
        lstM.Visible = False


        ' Suspends layout so that all controls are added in one batch; ResumeLayout below ends the
        ' batch.
        fMain.SuspendLayout()

        fMain.Controls.Add(lstM)

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        ' OK and ESC stay hidden until the analog sweep in WAITPROCOK reaches the last row.
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Entry point for every event. The mode picks what intParam means: a new state, a key (a CTL
    ''' index) or an IO message with intOption. The loop then runs the state handler, and it runs
    ''' again only when a handler sets blnResetPollTmr, so several states can chain inside one call.
    ''' </summary>
    Public Sub wBoardTest_Automa(Optional ByVal intMode As Integer = AUTOMA_CLEAR,
                            Optional ByVal intParam As Integer = TYP_NULL,
                            Optional ByVal intOption As Integer = TYP_NULL)
        ' -2 matches no STS value, so the first pass after a reset always logs the state.
        Static sttAppo As Integer = -2
        ' Index of the next list row whose ADC id is sent on a tick; it starts at 1 to skip the
        ' digital row.
        Static xstp As Integer = 0
        Dim blnResetPollTmr As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim intPag As PAG = PAG.init

        Dim idMsgIdle As Integer = TYP_NULL
        Dim idMsgIo As IOMSG = TYP_NULL
        Dim idMsgOption As Integer = TYP_NULL


        If intMode = AUTOMA_INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA_SETSTS Then
            intSts = intParam
        End If

        If intMode = AUTOMA_SENDKEY Then
            idMsgIdle = intParam
        End If

        If intMode = AUTOMA_SENDMSG Then
            idMsgIo = intParam
            idMsgOption = intOption
        End If


        Do
            blnResetPollTmr = False

            ' Lets pending UI messages run before each state step.
            Application.DoEvents()
            If intSts <> sttAppo Then
                sttAppo = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If


            ' Handled in every state. A value change reported for an ADC id updates the list row
            ' that carries that id.
            If idMsgIo > TYP_NULL Then
                Select Case idMsgIo
                    Case IOMSG.ADCVALUECHANGED
                        idIoAdc = intOption
                        ' If no row matches, the loop leaves i equal to Length, and the guard
                        ' below skips the update.
                        For i = 1 To aulstMdata.Length - 1
                            If aulstMdata(i).intdat = idIoAdc Then Exit For
                        Next

                        If i > 0 And i < aulstMdata.Length Then
                            aulstMdata(i).dat = gauAdc(idIoAdc).a
                            lstM.ItemTriploModify(i, aulstMdata(i).dat, aulstMdata(i).itemtype)
                        End If
                End Select
            End If

            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    ' Makes the loop run again, so LAYOUT runs in this same call.
                    blnResetPollTmr = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    ' Fills aulstMdata from scratch. It must come before the WAITPROCOK sweep,
                    ' which reads aulstMdata(xstp).
                    Call Setup_Display(idIoAdc)
                    lstM.SelectedIndex = -1
                    lstM.Visible = True

                    Call io_GoProcedure(IOPROC.SERVICE)

                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere))

                    ' Starts the sweep at the first analog row and leaves the OK and ESC buttons
                    ' hidden meanwhile.
                    xstp = 1
                    blnOnTest = False
                    intSts = STS.WAITPROCOK

                Case STS.WAITPROCOK
                    If idMsgIo > TYP_NULL Then
                        If idMsgIo = IOMSG.ORARIO1SEC Then
                            ' Each tick sends one ADC id. With N analog rows, the sweep takes N
                            ' ticks and then hands over to USERINPUT.
                            idIoAdc = aulstMdata(xstp).intdat
                            Call io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdc)

                            If xstp = aulstMdata.Length - 1 Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                intSts = STS.USERINPUT
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If
                            xstp = xstp + 1

                        End If
                    End If


                Case STS.USERINPUT
                    ' ESC ends the page whether or not the sweep is running. OK starts the digital
                    ' sweep.
                    If idMsgIdle > TYP_NULL Then
                        Select Case idMsgIdle
                            Case CTL.BTNESC
                                blnResetPollTmr = True
                                intSts = STS.done
                                ' Stores the target page and loops once more, so that done runs at
                                ' once with intPag set.
                                intPag = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                ' The first off-to-on toggle raises this value to TYP_NULL + 1.
                                idIoDig = TYP_NULL
                                blnOnTest = True
                        End Select
                    End If

                    If blnOnTest Then
                        ' A key arrives with idMsgIo empty, so the first toggle waits for the next
                        ' ORARIO1SEC tick.
                        If idMsgIo > TYP_NULL Then
                            If idMsgIo = IOMSG.ORARIO1SEC Then
                                ' Two ticks per output. When the row is off, the tick advances to
                                ' the next output and switches it on; the following tick switches
                                ' that same output off.
                                If aulstMdata(0).intdat = 0 Then
                                    idIoDig = idIoDig + 1
                                End If
                                aulstMdata(0).intdat = 1 - aulstMdata(0).intdat
                                aulstMdata(0).itemtype = IIf(aulstMdata(0).intdat = 0, LSTITEM.NOACTIVE_RADIO, LSTITEM.STANDARD_RADIO)
                                aulstMdata(0).des = idIoDig.ToString & " " & io_DigNameGets(idIoDig)
                                lstM.ItemTriploModify(0, aulstMdata(0).intdat, aulstMdata(0).itemtype, aulstMdata(0).des)

                                Call io_IoUtility(IOUTILITY.TIGRE_RELE, "", idIoDig, aulstMdata(0).intdat, TYP_NULL)
                                ' The sweep ends only after the pump output has been switched off.
                                ' OK then comes back so the sweep can be repeated.
                                If idIoDig = IODIG.PUMP And aulstMdata(0).intdat = 0 Then
                                    blnOnTest = False
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                End If
                            End If
                        End If
                    End If

                Case STS.done
                    ' Removes and disposes the list. The next run must pass through LAYOUT again,
                    ' where CtlSetup creates a new lstM.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()


                    blnResetPollTmr = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    intSts = TYP_NULL
                    ' Resets the log sentinel so that the next entry logs its first state.
                    sttAppo = -2
                    Call io_GoProcedure(IOPROC.IDLE)
                    Call app_StartPag(gPag, TYP_NULL, intPag)
            End Select

            If blnResetPollTmr = False Then Exit Do
            ' Clears the key so that a chained pass does not act on it twice; idMsgIo stays set
            ' across the passes of one call.
            idMsgIdle = TYP_NULL
        Loop
    End Sub


    ''' <summary>
    ''' Rebuilds aulstMdata and loads it into lstM. Row 0 is the digital row, starting off as an
    ''' inactive radio item; one row follows per ADCVAL from B1_REFRIGERANTE up to last - 1, and
    ''' each shows "-.-" until a value arrives. It sets idselect to 0 and always returns True.
    ''' </summary>
    Private Function Setup_Display(ByRef idselect As Integer) As Boolean
        Dim blnRv As Boolean = False
        Dim idAdc As modIo.ADCVAL
        Dim k As Integer

        lstM.ItemsClear()
        idselect = -1

        blnRv = True


        k = 0
        ' ReDim without Preserve drops any rows from an earlier run.
        ReDim aulstMdata(k)
        With aulstMdata(k)
            .des = ""
            .intdat = 0
            .dat = .intdat
            .app = ""
            .itemtype = LSTITEM.NOACTIVE_RADIO
            .magnify = True
        End With

        For idAdc = modIo.ADCVAL.B1_REFRIGERANTE To modIo.ADCVAL.last - 1
            k += 1
            ReDim Preserve aulstMdata(k)
            With aulstMdata(k)
                .des = io_AdcNameGets(idAdc)
                .intdat = idAdc
                .dat = "-.-"
                .itemtype = LSTITEM.STANDARD
            End With
        Next

        idselect = 0

        lstM.ItemsAdd(aulstMdata)

        Return blnRv

    End Function

    ''' <summary>
    ''' Indices of the page controls in gCtl.Ctl; last is the count used by the setup loops.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE = 0
        BTNESC = 1
        BTNOK = 2
        last = 3
    End Enum

    ''' <summary>
    ''' States of wBoardTest_Automa. The shown code moves through them in the order init, LAYOUT,
    ''' WAITPROCOK, USERINPUT, done.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT = 1
        USERINPUT = 2
        WAITPROCOK = 3
        done = 4
    End Enum
End Module
