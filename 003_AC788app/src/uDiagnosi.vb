' Runs the diagnosis page as a state machine driven by uDiagnosi_Automa. CtlSetup builds a
' four-row form that takes ambient temperature, high pressure, low pressure and fan temperature.
' On Ok the four values are validated and passed to db_Read_AreaDiagnostica, and the returned
' pairs of texts are shown in a list that Stampa can print. Module fields carry data from the
' input step to the list and the printout: asngDiag holds the entered values, and intNumMsg,
' astrFault and astrRect hold the lookup results. The done state restores the text fields'
' keypads, disposes the list and starts the page chosen earlier.
Option Strict On
Option Explicit On

Imports AC788app.modDb

Module uDiagnosi

    ''' <summary>
    ''' Outer page states: init clears the screen, LAYOUT builds the controls, USERINPUT waits for
    ''' button messages, and done tears the page down and leaves.
    ''' </summary>
    Private Enum STS
        init = 0
        LAYOUT = 1
        USERINPUT = 2
        done = 3
    End Enum
    ''' <summary>
    ''' Sub-state used only inside USERINPUT: INPUT while values are typed, PAGEDATI while the
    ''' result list is shown, and USCITA after Esc has asked for exit confirmation.
    ''' </summary>
    Private Enum STSINTERNO
        INPUT = 0
        PAGEDATI = 1
        USCITA = 2
    End Enum
    ''' <summary>
    ''' Indexes into gCtl.Ctl. The first twelve form four groups of input, description and unit, so
    ''' index Mod 3 gives the column and index \ 3 the row. The layout loop and the fixed field
    ''' indexes 0, 3, 6 and 9 rely on this order.
    ''' </summary>
    Private Enum CTL
        TXT0 = 0
        LBL0DES
        LBL0UDM
        TXT1
        LBL1DES
        LBL1UDM
        TXT2
        LBL2DES
        LBL2UDM
        TXT3
        LBL3DES
        LBL3UDM
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Positions in asngDiag, in the same order as the form rows: TAMB is row 0, HP row 1, LP row 2
    ''' and TVENT row 3.
    ''' </summary>
    Private Enum IDDIAG
        TAMB = 0
        HP
        LP
        TVENT
        last
    End Enum

    ''' <summary>
    ''' Kept between calls, because each call to uDiagnosi_Automa runs only until the page waits for
    ''' the next button message.
    ''' </summary>
    Private intSts As STS
    Private intStsPageData As STSINTERNO
    ''' <summary>
    ''' Created anew in each CtlSetup and hidden until results exist, then removed and disposed in
    ''' the done state.
    ''' </summary>
    Private lstcolDb As clsLstMobile

    Private audata() As UDT_LSTCOLITEM
    Private Const LAY_YBASE As Integer = 60
    Private Const LAY_YBOTTOM As Integer = 200
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 190
    Private Const LAY_CTLUX As Integer = 280
    ''' <summary>
    ''' The upper bound is IDDIAG.last - 1, which gives four elements (0 to 3), one per form row.
    ''' </summary>
    Private asngDiag(-1 + CInt(IDDIAG.last)) As Single

    ''' <summary>
    ''' Scratch fields shared by uDiagnosi_Automa and Stampa; i is the loop counter in both.
    ''' </summary>
    Private str As String
    Private i As Integer
    Private sng As Single
    Private bln As Boolean
    ''' <summary>
    ''' Stays -1 until the first lookup. After that it holds the number of returned entries, and
    ''' both the list fill and Stampa read that many elements from astrFault and astrRect.
    ''' </summary>
    Private intNumMsg As Integer = -1
    Private astrFault() As String = Nothing
    Private astrRect() As String = Nothing

    ''' <summary>
    ''' Fills the texts of all fifteen controls, positions them, and adds them and a new result list
    ''' to fMain. The title is left hidden until results are shown.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim ictl As Integer
        Dim IRow As Integer
        Dim ICol As Integer
        Dim nrow As Integer = 4
        Dim hCtl As Integer


        'Layout degli oggetti sullo schermo
        'inizializzazione della struttura dei controlli
        app_InitCtls(CInt(CTL.last) - 1)

        ictl = CInt(CTL.TXT0)
        gCtl.Ctl(ictl).Text = ""
        ictl = CInt(CTL.LBL0DES)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Temp_ambiente)
        ictl = CInt(CTL.LBL0UDM)
        ' The same unit string is used for both temperature rows, with "Gradi C" shortened to "°C"
        ' so it fits in the unit column.
        gCtl.Ctl(ictl).Text = app_GetsUdm(DIMENSION.TEMPERATURA).Replace("Gradi C", "°C")

        ictl = CInt(CTL.TXT1)
        gCtl.Ctl(ictl).Text = ""
        ictl = CInt(CTL.LBL1DES)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.HP)
        ictl = CInt(CTL.LBL1UDM)
        gCtl.Ctl(ictl).Text = app_GetsUdm(DIMENSION.PRESSIONE)

        ictl = CInt(CTL.TXT2)
        gCtl.Ctl(ictl).Text = ""
        ictl = CInt(CTL.LBL2DES)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.LP)
        ictl = CInt(CTL.LBL2UDM)
        gCtl.Ctl(ictl).Text = app_GetsUdm(DIMENSION.PRESSIONE)

        ictl = CInt(CTL.TXT3)
        gCtl.Ctl(ictl).Text = ""
        ictl = CInt(CTL.LBL3DES)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Temp_ventola)
        ictl = CInt(CTL.LBL3UDM)
        gCtl.Ctl(ictl).Text = app_GetsUdm(DIMENSION.TEMPERATURA).Replace("Gradi C", "°C")

        ictl = CInt(CTL.LBLTITLE)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Diagnosi)
        ' The title is placed at (10, 34) here but hidden at the end of this method, and shown
        ' only when the result list appears.
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.TITLE, 10, 34, , , , CODCOLOR.BLACK)


        Dim yBase As Integer = LAY_YBASE
        Dim yBottom As Integer = LAY_YBOTTOM

        Dim y As Integer
        '--------------------------------------------------------
        yBase += 5
        ' The 5-pixel margin at each end narrows the band to 65..195.
        yBottom -= 5

        Dim dy As Integer

        ' Worked example: dy = (195 - 65) \ 4 = 32, so the rows sit at y = 65, 97, 129 and 161.
        dy = (yBottom - yBase) \ nrow
        y = yBase


        For ictl = 0 To 11
            ' For ictl 0..11, ictl \ 3 already gives rows 0..3; the Mod keeps the row inside nrow.
            IRow = (ictl \ 3) Mod nrow
            y = yBase + (IRow * dy)

            ICol = ictl Mod 3 '<-----show/not show
            Select Case ICol
                Case 0 'ingresso user
                    app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, y, 70, hCtl)
                    ' Each digit key of the input field is set to produce only its digit, and key
                    ' 1 also offers "." so decimal values can be typed. The done state puts back
                    ' the fuller key sets.
                    For i2 As Integer = 0 To 9
                        If i2 = 1 Then
                            CType(gCtl.Ctl(ictl).ctl, clsTxtMobile).myKeys(i2) = i2.ToString & "."
                        Else
                            CType(gCtl.Ctl(ictl).ctl, clsTxtMobile).myKeys(i2) = i2.ToString()
                        End If
                    Next
                Case 1
                    app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.DES, LAY_CTLDX, y, 180)
                Case 2
                    ' The unit label is moved 7 pixels below the row top so it lines up beside the
                    ' taller input field.
                    app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.UDM, LAY_CTLUX, y + 7)
            End Select
        Next ictl


        '--------------------------------------------------------
        ictl = CInt(CTL.BTNOK)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ictl = CInt(CTL.BTNESC)
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        '----------------------------------------------------------------------------
        'aggiungo i controlli da gestire alla finestra principale
        fMain.SuspendLayout()

        ' The list overlaps the input area (310x150 at 5,58) and stays invisible until PAGEDATI
        ' makes it visible in place of the hidden input rows.
        lstcolDb = New clsLstMobile
        lstcolDb.BackColor = System.Drawing.Color.White
        lstcolDb.ColFrame = System.Drawing.Color.Black
        lstcolDb.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        lstcolDb.FontMini = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular)
        lstcolDb.ForeColor = System.Drawing.Color.Blue
        lstcolDb.ForecolorMini = System.Drawing.Color.Green
        lstcolDb.Grid = False
        lstcolDb.HeightItem = 50
        lstcolDb.LeftTextItem = 1
        lstcolDb.Location = New System.Drawing.Point(5, 58)
        lstcolDb.Name = "lstcolDb"
        lstcolDb.ScrollVerticalVisible = True
        lstcolDb.SelectedIndex = -1
        lstcolDb.Size = New System.Drawing.Size(310, 150)
        lstcolDb.Text = ""
        lstcolDb.TopTextItem = 0
        lstcolDb.Visible = False
        fMain.Controls.Add(lstcolDb)


        ' Every control is added to the form visible, and then the title alone is hidden again.
        For ictl = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(ictl).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(ictl).ctl)
        Next
        gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = False
        fMain.ResumeLayout(False)

    End Function


    ''' <summary>
    ''' Entry point for the page. With intMode, initonly restarts from init, forcests jumps to the
    ''' state in intParam, sendmsg passes the index of a pressed control in intParam, and
    ''' sendinputmsg passes an input message that is only logged here.
    ''' </summary>
    Public Sub uDiagnosi_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        ' Holds the last logged state so that only state changes reach the debug log. It is reset
        ' to -2 in done so the next visit logs its first state.
        Static dx As Integer = -2
        Dim cmq As Boolean

        'qui momentaneamente inserire la gestione intermedia
        Dim ipagp As Integer
        Dim imsg As IOMSG = CType(-1, IOMSG)
        Dim iOpz As Integer = -1
        Dim IPag As PAG = Nothing

        ipagp = -1
        If intMode = CInt(umod.initonly) Then intSts = STS.init
        If intMode = CInt(umod.forcests) Then intSts = CType(intParam, STS)
        If intMode = CInt(umod.sendmsg) Then ipagp = intParam
        If intMode = CInt(umod.sendinputmsg) Then
            imsg = CType(intParam, IOMSG)
            iOpz = intOption
        End If
        If imsg > -1 Then
            io_DebugString("     !app MSG: " & imsg.ToString())
        End If

        ' Each pass handles the current state. Setting cmq to True asks for another pass in the
        ' same call, so init runs straight into LAYOUT and then USERINPUT. Because ipagp is
        ' cleared after the first pass, a button message is acted on only once.
        Do
            cmq = False
            Application.DoEvents()
            If CInt(intSts) <> dx Then
                dx = CInt(intSts)
                io_DebugString("   #app STS: " & intSts.ToString())

            End If


            Select Case intSts
                Case STS.init
                    'imposto lo schermo , tolgo tutti i controlli
                    app_TogliControlli(fMain)
                    'visualizzo i controlli previsti dalla pagina

                    cmq = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()


                    gblnOnChangePag = False
                    intStsPageData = STSINTERNO.INPUT

                    gMultiEdit = True
                    ' gMultiEdit stays True while the four fields are edited and is cleared when
                    ' the result list takes focus.
                    gCtl.Ctl(0).ctl.Focus()

                    cmq = True
                    intSts = STS.USERINPUT
                Case STS.USERINPUT
                    If ipagp > -1 Then
                        Select Case ipagp
                            Case CInt(CTL.BTNESC)
                                'conferma=no del messaggio, oppure torno indietro senza far nulla
                                If gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled Then
                                    Select Case intStsPageData
                                        ' Esc in INPUT or USCITA leaves the page. The page
                                        ' returned by app_GotoPag(gPagp) is kept in IPag for
                                        ' app_StartPag in the done state.
                                        Case STSINTERNO.INPUT, STSINTERNO.USCITA
                                            'annullo l'inserimento dati torno alla pag precedente
                                            cmq = True
                                            intSts = STS.done

                                            'torno indietro alla pag precedente
                                            IPag = app_GotoPag(gPagp)
                                        ' Esc while results are shown does not leave at once. It
                                        ' asks for confirmation and moves to USCITA, where either
                                        ' Esc or Ok then leaves.
                                        Case STSINTERNO.PAGEDATI
                                            'com5 : devo uscire 
                                            fMain.lblMsgBottom.Visible = False 'aggiornamento del messaggio di conferma
                                            intStsPageData = STSINTERNO.USCITA
                                            str = lng_Gets(IDS.Cancellare_dati_veicolo)
                                            str &= "?"
                                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Text = lng_Gets(IDS.Ok)
                                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True

                                            app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                            Exit Select
                                    End Select

                                End If
                            Case CInt(CTL.BTNOK)
                                If gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled Then
                                    Select Case intStsPageData
                                        Case STSINTERNO.INPUT
                                            'leggo i campi User, se Ok cerco le info e ritorno indietro ad elencarle
                                            'posso aggiungere la scrittura del file dati compensazione AC788 solo dopo accettazione dati
                                            'procedo con la acquisizione dati successivi
                                            bln = False
                                            ' The fields are read in the order 0, 3, 6, 9, and
                                            ' each one only if the previous field was numeric, so
                                            ' the first bad field stops the chain and leaves bln
                                            ' False. Values already stored in asngDiag before the
                                            ' failure keep their new contents.
                                            str = gCtl.Ctl(0).ctl.Text.TrimEnd(" "c)
                                            If app_IsNumericString(str) Then
                                                sng = CSng(str)
                                                asngDiag(0) = sng
                                                bln = True
                                            End If

                                            If bln Then
                                                bln = False
                                                str = gCtl.Ctl(3).ctl.Text.TrimEnd(" "c)
                                                If app_IsNumericString(str) Then
                                                    sng = CSng(str)
                                                    asngDiag(1) = sng
                                                    bln = True
                                                End If
                                            End If


                                            If bln Then
                                                bln = False
                                                str = gCtl.Ctl(6).ctl.Text.TrimEnd(" "c)
                                                If app_IsNumericString(str) Then
                                                    sng = CSng(str)
                                                    asngDiag(2) = sng
                                                    bln = True
                                                End If
                                            End If

                                            If bln Then
                                                bln = False
                                                str = gCtl.Ctl(9).ctl.Text.TrimEnd(" "c)
                                                If app_IsNumericString(str) Then
                                                    sng = CSng(str)
                                                    asngDiag(3) = sng
                                                    bln = True
                                                End If
                                            End If


                                            If bln = False Then
                                                str = lng_Gets(IDS.Dati_errati)
                                                app_MsgBox(True, MSGBOXTYP.INFO, str, 2000)
                                                Exit Select
                                            End If

                                            ' Only the ambient temperature is range-checked, and
                                            ' 15..40 inclusive is accepted: for example, 14.5 is
                                            ' rejected and 40 is accepted. On either error the
                                            ' sub-state stays INPUT so the user can correct the
                                            ' entry.
                                            If asngDiag(0) < 15 Or asngDiag(0) > 40 Then
                                                str = lng_Gets(IDS.Dati_fuori_range) 'e' insensata la temperatura ambiente
                                                app_MsgBox(True, MSGBOXTYP.INFO, str, 2000)
                                                Exit Select
                                            End If

                                            ' Passes the four values and
                                            ' uDati.IdTabellaDiagnostica, and gets back the number
                                            ' of entries. The code that follows reads astrFault
                                            ' and astrRect up to that count.
                                            intNumMsg = db_Read_AreaDiagnostica(asngDiag(CInt(IDDIAG.TAMB)), _
                                                                                asngDiag(CInt(IDDIAG.HP)), _
                                                                                asngDiag(CInt(IDDIAG.LP)), _
                                                                                asngDiag(CInt(IDDIAG.TVENT)), _
                                                                                uDati.IdTabellaDiagnostica, _
                                                                                astrFault, _
                                                                                astrRect)
                                            'Cerco le informazioni.  
                                            If intNumMsg > 0 Then
                                                'passo alla pag di stampa
                                                intStsPageData = STSINTERNO.PAGEDATI

                                                ' Hides the twelve input, description and unit
                                                ' controls. The Ok and Esc buttons stay, and the
                                                ' bottom prompt offers printing.
                                                For i = 0 To 11
                                                    gCtl.Ctl(i).ctl.Visible = False
                                                Next i
                                                fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
                                                fMain.lblMsgBottom.Visible = True
                                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Text = lng_Gets(IDS.Ok)
                                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True

                                                gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

                                                ' Copies each returned pair into audata (des from
                                                ' astrFault, dat from astrRect) so the list shows
                                                ' one item per entry.
                                                ReDim audata(intNumMsg - 1)

                                                For i = 0 To CInt(intNumMsg - 1)
                                                    audata(i).des = astrFault(i)
                                                    audata(i).dat = astrRect(i)
                                                Next i
                                                lstcolDb.ItemsClear()
                                                lstcolDb.ItemsAdd(audata)
                                                lstcolDb.Visible = True
                                                ' Selects the first item and scrolls it into view
                                                ' before the list takes focus.
                                                lstcolDb.SelectedIndex = 0
                                                lstcolDb.ItemVisible(lstcolDb.SelectedIndex)
                                                lstcolDb.Focus()
                                                gMultiEdit = False

                                            Else
                                                'msg nessun messaggio
                                                str = lng_Gets(IDS.Nessun_messaggio)
                                                str &= vbLf & lng_Gets(IDS.Diagnosi)
                                                app_MsgBox(True, MSGBOXTYP.INFO, str, 2000)
                                            End If

                                        Case STSINTERNO.PAGEDATI
                                            ' Both buttons are disabled during printing, so
                                            ' presses handled during DoEvents fail the Enabled
                                            ' checks. DoEvents lets the disabled state repaint
                                            ' before the print starts.
                                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = False
                                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = False
                                            Application.DoEvents()

                                            'Stampa ********
                                            Stampa()
                                            'Stampa ********
                                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = True
                                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = True
                                            Application.DoEvents()
                                        Case STSINTERNO.USCITA
                                            ' gblnDbAutoSelected is cleared before the page
                                            ' returns to IPag through the done state.
                                            gblnDbAutoSelected = False
                                            cmq = True
                                            intSts = STS.done
                                            'torno indietro alla pag precedente
                                            IPag = app_GotoPag(gPagp)

                                    End Select


                                End If

                        End Select
                    End If

                Case STS.done
                    ' Runs once per visit: it restores the controls and starts the page held in
                    ' IPag.
                    cmq = False
                    'chiudo la pag
                    For i = 0 To CInt(CTL.last)
                        ' Fields 0, 3, 6 and 9 are the text inputs. Their keypads go back to the
                        ' multi-character key sets that CtlSetup replaced with digits.
                        If i = 0 Or i = 3 Or i = 6 Or i = 9 Then
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(0) = "0 ;:_!?*#"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(1) = "1.,@-+()"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(2) = "2ABCabcÄä"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(3) = "3DEFdef"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(4) = "4GHIghi"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(5) = "5JKLjkl"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(6) = "6MNOmnoÖö"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(7) = "7PQRSpqrsß"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(8) = "8TUVtuvÜü"
                            CType(gCtl.Ctl(i).ctl, clsTxtMobile).myKeys(9) = "9WXYZwxyz"
                        End If
                    Next i
                    ' The list belongs to this page only, and the next CtlSetup creates a new one.
                    fMain.Controls.Remove(lstcolDb)
                    lstcolDb.Dispose()

                    If fMain.lblMsgBottom.Visible Then fMain.lblMsgBottom.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    ' A state of -1 matches no Case, so later calls do nothing until initonly or
                    ' forcests sets a real state.
                    intSts = CType(-1, STS)
                    dx = -2

                    'torno indietro alla pag precedente secondo il msg
                    app_StartPag(CInt(gPag), -1, CInt(IPag))

            End Select
            ' The loop ends as soon as a state asks for no further pass, and control returns to
            ' the caller to wait for the next message.
            If cmq = False Then Exit Do
            ipagp = -1
        Loop

    End Sub

    ''' <summary>
    ''' Prints the header, vehicle data, the four entered values with their labels and units, and
    ''' then every entry pair from the last lookup, before the footer and the print call.
    ''' </summary>
    Private Sub Stampa()
        Dim str As String

        '*******
        prn_Intestazione(True)
        prn_DatiVeicolo()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        prn_AddLine(128, "1")
        prn_AddLine(9, lng_Gets(IDS.Diagnosi))
        prn_AddLine(128, "1")

        ' The on-screen labels are reused as print descriptions. Each value gets two decimals and
        ' is padded to five characters with zeros: 3.5 becomes "3.50" and then "03.50", while
        ' 12.25 stays "12.25". Lines are printed in the order LP, HP, TAMB, TVENT.
        str = prn_FormattaDes_Dat_Udm_pad(24, gCtl.Ctl(CInt(CTL.LBL2DES)).ctl.Text, String.Format("{0:F2}", asngDiag(CInt(IDDIAG.LP))).PadLeft(5, "0"c), gCtl.Ctl(CInt(CTL.LBL2UDM)).ctl.Text, 15, ".")
        prn_AddLine(8, str)
        str = prn_FormattaDes_Dat_Udm_pad(24, gCtl.Ctl(CInt(CTL.LBL1DES)).ctl.Text, String.Format("{0:F2}", asngDiag(CInt(IDDIAG.HP))).PadLeft(5, "0"c), gCtl.Ctl(CInt(CTL.LBL1UDM)).ctl.Text, 15, ".")
        prn_AddLine(8, str)
        str = prn_FormattaDes_Dat_Udm_pad(24, gCtl.Ctl(CInt(CTL.LBL0DES)).ctl.Text, String.Format("{0:F2}", asngDiag(CInt(IDDIAG.TAMB))).PadLeft(5, "0"c), gCtl.Ctl(CInt(CTL.LBL0UDM)).ctl.Text, 15, ".")
        prn_AddLine(8, str)
        str = prn_FormattaDes_Dat_Udm_pad(24, gCtl.Ctl(CInt(CTL.LBL3DES)).ctl.Text, String.Format("{0:F2}", asngDiag(CInt(IDDIAG.TVENT))).PadLeft(5, "0"c), gCtl.Ctl(CInt(CTL.LBL3UDM)).ctl.Text, 15, ".")
        prn_AddLine(8, str)
        prn_AddLine(128, "1")
        If intNumMsg > 0 Then
            For i = 0 To CInt(intNumMsg - 1)
                ' If an array holds fewer elements than intNumMsg, the exception ends the loop and
                ' printing carries on with the footer.
                Try
                    prn_AddLine(33, astrFault(i))
                    prn_AddLine(32, astrRect(i))
                Catch ex As Exception
                    Exit For 'errori di accesso agli array
                End Try
            Next i
        End If
        ' The footer is added before prn_Print sends the accumulated lines.
        prn_PiePagina(True, True)
        prn_Print()

    End Sub


End Module
