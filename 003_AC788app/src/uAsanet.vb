' Runs the Asanetwork service page as a state machine. It requests the order list, waits for the
' reply, shows the orders in a three-column list and lets the operator start a service on a new
' order before passing control to another page. uAsanet_Automa is the single entry point: its mode
' argument resets the state, forces a state, delivers a key or delivers an I/O message. While
' blnBypass is set, states chain within one call by jumping back to LBLstart. CtlSetup builds the
' title, the buttons and, through Draw_listBox_init, the list. Setup_Asanet_ListBox fills
' aulstMdata from AsanetServices.txt, and the chosen row is copied into the public
' AsanetRunningService for the next page.
Imports System.Drawing

Module uAsanet
    'Const
    Private Const TIME_WAIT_ASANET = 250000L
    Private Enum IDFLAG
        REPORTS = 0
        BUZZER = 1
        OIL = 2
        PAGPOE = 3
        STKIT = 4
        ASANETWORK = 5
    End Enum
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    Private Enum STS
        init
        init_wait
        LAYOUT
        USERINPUT
        USERWAIT
        done
    End Enum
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
    'My Var
    Private intSts As STS
    ''' <summary>
    ''' List control, recreated by Draw_listBox_init on every init and disposed in the done state;
    ''' any use before CtlSetup or after done has no list to work on.
    ''' </summary>
    Private lstM As clsLstMobile
    Private y0, y1, h0, h1, w, l0, t0, w0 As Integer
    ''' <summary>
    ''' Row data behind lstM, so lstM.SelectedIndex indexes straight into it when OK is pressed.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    Private str As String
    'extern


    Public AsanetRunningService As New AsanetServiceRunning
    ''' <summary>
    ''' Shared with other pages: USERINPUT fills it from the chosen row, and the done state leaves
    ''' it as it is, so the destination page can still read it.
    ''' </summary>
    Public Structure AsanetServiceRunning
        Public ordine As String
        Public targa As String
        Public marca As String
        Public type As String
        Public km As String
        Public other_data As String ' created by concatenation of ASANET_OTHERDATA: is necessary to decode it as below
        Public ora_inizio_test As String
        Public ora_fine_test As String
    End Structure
    Private Enum ASANETFILEFIELD
        TARGA
        MARCA
        MODELLO
        TYPE
        KBA1
        KBA23
        KM
        VIN
        ORDINE
        POSITION
        ORDERSTATE
        CUSTOMER_TITLE
        CUSTOMER_FIRSTNAME
        CUSTOMER_LASTNAME
        CUSTOMER_ADDRESS
        CUSTOMER_CITY
        CUSTOMER_ZIP
        CUSTOMER_TEL
        DATA

        'list of other data available from asanet file
        last
    End Enum
    ''' <summary>
    ''' Order of the values matches the order in which Setup_Asanet_ListBox joins des2, so each
    ''' value is the index of its field after splitting other_data on ";".
    ''' </summary>
    Public Enum ASANET_OTHERDATA
        CUSTOMER_TITLE
        CUSTOMER_FIRSTNAME
        CUSTOMER_LASTNAME
        CUSTOMER_ADDRESS
        CUSTOMER_CITY
        CUSTOMER_ZIP
        CUSTOMER_TEL
        VIN
        TYPE
        KBA1
        KBA23
    End Enum
    ''' <summary>
    ''' Must run before the list is used, because it calls Draw_listBox_init. The controls from
    ''' LBLTITLE up to the one before CTL.last are then added to fMain inside one
    ''' SuspendLayout/ResumeLayout pair.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim c As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' With the constants given, (210 - 60) \ 5 gives a row height of 30.
        h1 = ((y1 - y0) \ 5)
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        app_InitCtls(CTL.last - 1)

        'CTL: LblTitle
        c = CTL.LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Asanetwork_Service)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        'BTN esc
        c = CTL.BTNESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        'BTN ok
        c = CTL.BTNOK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        Draw_listBox_init()

        'Show
        fMain.SuspendLayout()
        For c = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function
    Private gblnReadyToAsanetTest As Boolean = False, blnAsanetWaiting As Boolean = False
    Private blnListBoxDrawing As Boolean = False

    'EXTERN
    Public Sub uAsanet_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Remembers the last state logged, so a debug line is written only when the state changes;
        ' the done state resets it to -2.
        Static stsOld As Integer = -2
        Dim pagDest As PAG = PAG.init
        Dim inputKey As Integer = -1, inputMsg As IOMSG = -1, ctlM As Integer = -1
        Static ct As Long = 0
        ' Set by init, so the STOP files are removed only on the first successful layout after a
        ' fresh list request, not on every rebuild.
        Static blnAsanetFileReload As Boolean = False

        '-----------------------
        'Codice Eseguito 1 sola volta
        '-----------------------
        If (intMode = 1) Then
            ' Mode 1 restarts the page from init, and mode 2 forces whatever state is passed in
            ' intParam.
            intSts = STS.init
        End If

        If (intMode = 2) Then
            intSts = intParam
        End If

        ' Mode 3 delivers a control index as a key press, which the USERINPUT and USERWAIT states
        ' read.
        If (intMode = 3) Then
            inputKey = intParam
        End If

        If (intMode = 4) Then
            inputMsg = intParam
            ctlM = intOption
        End If

        ' Mode 4 carries I/O messages. OK means the list reply has arrived, and SERVER_AUTOMA_END
        ' marks the server side as ready for the test.
        If (intMode = 4) Then
            Select Case intParam
                Case IOMSG.OK
                    ' Closes the "connecting" box only if it was opened by init, so a message box
                    ' opened by another step stays up.
                    If blnAsanetWaiting Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        blnAsanetWaiting = False
                    End If

                    ' If a message box is still shown here, the layout is not triggered and the
                    ' state is left unchanged.
                    If gblnMsgBoxView Then
                        Exit Select
                    End If

                    ' Clear_listBox is skipped while a clear is already pending, because it sets
                    ' blnListBoxDrawing itself and only a successful layout resets it.
                    If blnListBoxDrawing = False Then
                        Clear_listBox()
                    End If
                    intSts = STS.LAYOUT

                Case IOMSG.SERVER_AUTOMA_END
                    gblnReadyToAsanetTest = True

            End Select
        End If
LBLstart:
        '-----------------------
        'Codice Eseguito Sempre
        '-----------------------
        Dim blnBypass As Boolean = False, res As Integer
        Dim ex As Integer
        Dim line() As String

        ' Lets pending messages run on every pass; this is what allows the list reply to arrive
        ' while init_wait loops.
        DoEvents()

        If (intSts <> stsOld) Then
            stsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString, False)
        End If

        Select Case intSts
            ' Builds the page, sends the list request and shows the connecting box, then falls
            ' straight into init_wait with the counter at zero.
            Case STS.init
                app_TogliControlli(fMain, False)
                blnBypass = True

                'PAINT SFONDO PAG
                CtlSetup()

                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' PAINT ASANETWORK LOGO
                app_PaintAsanetService(GMODEDRAW.FONDO, AsanetRunningService)

                gblnOnChangePag = False
                blnAsanetFileReload = True

                ce_SendEventData("ASANETLIST_REQUEST")
                blnAsanetWaiting = True
                str = lng_Gets(IDS.Asanetwork_Service) & vbLf & lng_Gets(IDS.Connection) & "..."
                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                ct = 0
                intSts = STS.init_wait
            Case STS.init_wait
                ' Each pass adds one to ct and loops back through LBLstart. After TIME_WAIT_ASANET
                ' passes without a reply, the page shows an alarm for 2000 ms, clears the service
                ' data and goes to the main menu through done.
                If (ct >= TIME_WAIT_ASANET) Then
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    str = lng_Gets(IDS.Asanetwork_Service) & vbLf & lng_Gets(IDS.Connection_error)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000, False, "")

                    Clear_DatiAsanet()
                    blnBypass = True
                    intSts = STS.done
                    pagDest = app_GotoPag(PAG.MENUMAIN)
                Else
                    ct = ct + 1
                    blnBypass = True
                    intSts = STS.init_wait
                End If

            Case STS.LAYOUT
                gblnOnChangePag = False
                ' Reset on every layout, so a SERVER_AUTOMA_END message counts only if it arrives
                ' after the list is shown, during USERWAIT.
                gblnReadyToAsanetTest = False
                DoEvents()

                ' On success ex is 0, so the first row, which is a New order whenever one exists,
                ' is selected and scrolled into view.
                If Not Setup_Asanet_ListBox(ex) Then
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    'PAINT TEXT
                    str = lng_Gets(IDS.order_list_empty)
                    app_MsgBox(True, MSGBOXTYP.INFO, str, 3000, False, "")
                    ' WAIT CONTINUE
                    blnBypass = True
                    intSts = STS.done
                    pagDest = app_GotoPag(PAG.MENUMAIN)
                Else
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    Clear_DatiAsanet()

                    ' Clearing the service data here means a return from USERWAIT by ESC starts
                    ' again with no order selected.
                    If blnAsanetFileReload Then
                        app_removeAllSTOPFiles()
                        blnAsanetFileReload = False
                    End If

                    lstM.SelectedIndex = ex
                    lstM.ItemVisible(lstM.SelectedIndex)

                    lstM.Visible = True
                    lstM.Focus()

                    DoEvents()
                    blnListBoxDrawing = False
                    intSts = STS.USERINPUT
                End If
            Case STS.USERINPUT
                ' A key counts only if it is a valid control index and that control is visible, so
                ' hidden buttons ignore keys.
                If inputKey > -1 And inputKey < CTL.last Then
                    If gCtl.Ctl(inputKey).ctl.Visible Then
                        Select Case inputKey
                            Case CTL.BTNESC
                                blnBypass = True
                                intSts = STS.done
                                pagDest = app_GotoPag(PAG.MENUMAIN)
                            Case CTL.BTNOK
                                ' Only rows built from "New" orders can be started; OK on any
                                ' other row does nothing and the state stays USERINPUT.
                                If aulstMdata(lstM.SelectedIndex).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                                    'BUILD MSG INPUT
                                    Dim dat(1) As String

                                    dat(0) = ""
                                    dat(1) = ""
                                    line = dat

                                    res = lstM.SelectedIndex
                                    ' des1 holds brand and model joined by a line feed, so after
                                    ' the split line(0) is the brand and line(1) is the model.
                                    line = aulstMdata(lstM.SelectedIndex).des1.Split(Chr(10))

                                    ' Confirmation text: plate, then brand and model, then
                                    ' "order/position", then the OK/ESC prompt, each on its own
                                    ' line.
                                    str = aulstMdata(lstM.SelectedIndex).des.ToString() & vbLf & line(0) & " " & line(1) & vbLf & aulstMdata(lstM.SelectedIndex).dat1 & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)

                                    AsanetRunningService.targa = aulstMdata(lstM.SelectedIndex).des.ToString()
                                    AsanetRunningService.ordine = aulstMdata(lstM.SelectedIndex).dat1.ToString()
                                    ' Stores des1 whole, so marca keeps both brand and model
                                    ' separated by the line feed.
                                    AsanetRunningService.marca = aulstMdata(lstM.SelectedIndex).des1.ToString()
                                    AsanetRunningService.km = aulstMdata(lstM.SelectedIndex).dat2.ToString()
                                    AsanetRunningService.other_data = aulstMdata(lstM.SelectedIndex).des2.ToString() ' concatenated data
                                    AsanetRunningService.ora_inizio_test = Format(Now, "dd.MM.yyyy HH:mm")
                                    gblnAsanetProcedure = True

                                    ' With ordine "4711/2", the event sent is "4711/2;START"; STOP
                                    ' events use the same prefix.
                                    ce_SendEventData(AsanetRunningService.ordine & ";" & "START")
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.USERWAIT
                                End If

                        End Select
                    End If
                End If

                '--------------------
                '--------------------
                '--------------------
            Case STS.USERWAIT
                If inputKey > -1 And inputKey < CTL.last Then
                    If gCtl.Ctl(inputKey).ctl.Visible Then
                        Select Case inputKey
                            ' ESC sends STOP for the same order and rebuilds the list straight
                            ' away by chaining into LAYOUT.
                            Case CTL.BTNESC
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                gblnAsanetProcedure = False ' NOT running
                                ce_SendEventData(AsanetRunningService.ordine & ";" & "STOP")

                                blnBypass = True

                                Clear_listBox()
                                intSts = STS.LAYOUT
                            Case CTL.BTNOK
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                DoEvents()

                                ' Moves on to the next page only if SERVER_AUTOMA_END has arrived
                                ' since the last layout; otherwise it reports a communication
                                ' error, sends STOP and restarts from init with a new request.
                                If gblnReadyToAsanetTest Then
                                    pagDest = app_GotoPag(PAG.MENURRR)
                                    blnBypass = True
                                    intSts = STS.done
                                Else
                                    'ANNULLO O ERRORE COMUNICAZIONE
                                    str = lng_Gets(IDS.Asanetwork_Service) & _
                                        vbLf & lng_Gets(IDS.Comunication_Error)

                                    app_MsgBox(True, MSGBOXTYP.ALARM, str, 2000, False, "")
                                    ce_SendEventData(AsanetRunningService.ordine & ";" & "STOP")

                                    blnBypass = True
                                    intSts = STS.init
                                End If
                        End Select
                    End If
                End If

            ' Common exit: frees the list, deletes the order file, clears the customer slots 0 to
            ' 6 and any open box or progress bar, then starts the page stored in pagDest.
            Case STS.done
                fMain.Controls.Remove(lstM)
                lstM.Dispose()
                lstM = Nothing

                blnBypass = False

                ' DELETE ASANET FILES
                Dim d As Integer
                If (System.IO.File.Exists(App.strPath & "AsanetServices.txt")) Then
                    System.IO.File.Delete(App.strPath & "AsanetServices.txt")
                End If

                For d = 0 To 6
                    gastrCliente(d) = ""
                Next
                gblnDbAutoSelected = False
                gblnDbPersonalSelected = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                ' Setting intSts to -1, which matches no state, and stsOld to -2 makes any later
                ' call do nothing until mode 1 or 2 sets a state again.
                intSts = -1
                stsOld = -2
                app_StartPag(gPag, -1, pagDest)
        End Select

        ' Clears the key so the chained state does not act on the same press again; done sets
        ' blnBypass to False, which ends the chain.
        If blnBypass Then
            inputKey = -1
            GoTo LBLstart
        End If
    End Sub
    ''' <summary>
    ''' Reads AsanetServices.txt, one order per line with ";" between fields, and fills aulstMdata
    ''' in two passes: "New" orders first as startable rows, then all other orders as inactive rows.
    ''' Returns False when there is no usable line, and otherwise sets idselect to 0.
    ''' </summary>
    Private Function Setup_Asanet_ListBox(ByRef idselect As Integer) As Boolean
        Dim i, j, res As Integer
        Dim list() As String
        Dim line() As String

        i = 0
        j = 0
        res = 0
        list = Nothing
        lstM.ItemsClear()
        idselect = -1

        'leggo file paradati e metto in lista
        res = app_ReadTextFileInLines(App.strPath & "AsanetServices.txt", list)

        ' An unreadable or empty file returns False, and so does a file whose lines all fail the
        ' field check.
        If res <= 0 Then
            Return False
        End If

        ' get last record containing ORDERSTATUS = NEW
        For i = 0 To res - 1
            If list(i) <> "" Then
                line = list(i).Split(";")
                ' A line needs at least ASANETFILEFIELD.last (19) fields. ORDERSTATE is field 10,
                ' and this test is an exact, case-sensitive match on "New", while FormatOrder
                ' compares in lower case.
                If line.Length >= ASANETFILEFIELD.last AndAlso line(ASANETFILEFIELD.ORDERSTATE) = "New" Then
                    'uAsanet file list truncate contains NEW orders
                    ReDim Preserve aulstMdata(j)
                    aulstMdata(j).des = line(ASANETFILEFIELD.TARGA)
                    aulstMdata(j).intdat = 0
                    aulstMdata(j).app = FormatOrder(line(ASANETFILEFIELD.ORDERSTATE))
                    aulstMdata(j).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    'Marca + model
                    aulstMdata(j).des1 = line(ASANETFILEFIELD.MARCA) & vbLf & line(ASANETFILEFIELD.MODELLO)
                    aulstMdata(j).dat = line(ASANETFILEFIELD.DATA)
                    ' Example: ORDINE "4711" and POSITION "2" give "4711/2", which later becomes
                    ' AsanetRunningService.ordine.
                    aulstMdata(j).dat1 = line(ASANETFILEFIELD.ORDINE) & "/" & line(ASANETFILEFIELD.POSITION)
                    aulstMdata(j).dat2 = line(ASANETFILEFIELD.KM)
                    'read customer's data if present, is a stuff of singles data delimited by ;
                    aulstMdata(j).des2 = line(ASANETFILEFIELD.CUSTOMER_TITLE) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_FIRSTNAME) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_LASTNAME) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_ADDRESS) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_CITY) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_ZIP) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_TEL) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.VIN) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.TYPE) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.KBA1) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.KBA23)
                    j += 1
                End If
            End If
        Next

        ' get other still usabled orders
        For i = 0 To res - 1
            If list(i) <> "" Then
                line = list(i).Split(";")
                ' Same field layout as the first pass, but taking every other state, so these rows
                ' always come after all New orders.
                If line.Length >= ASANETFILEFIELD.last AndAlso line(ASANETFILEFIELD.ORDERSTATE) <> "New" Then
                    ReDim Preserve aulstMdata(j)
                    aulstMdata(j).des = line(ASANETFILEFIELD.TARGA)
                    aulstMdata(j).intdat = 0
                    aulstMdata(j).app = FormatOrder(line(ASANETFILEFIELD.ORDERSTATE))
                    aulstMdata(j).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
                    'Marca + model
                    aulstMdata(j).des1 = line(ASANETFILEFIELD.MARCA) & vbLf & line(ASANETFILEFIELD.MODELLO)
                    aulstMdata(j).dat = line(ASANETFILEFIELD.DATA)
                    aulstMdata(j).dat1 = line(ASANETFILEFIELD.ORDINE) & "/" & line(ASANETFILEFIELD.POSITION)
                    aulstMdata(j).dat2 = line(ASANETFILEFIELD.KM)

                    'read customer's data if present, is a stuff of singles data delimited by ;
                    aulstMdata(j).des2 = line(ASANETFILEFIELD.CUSTOMER_TITLE) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_FIRSTNAME) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_LASTNAME) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_ADDRESS) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_CITY) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_ZIP) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.CUSTOMER_TEL) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.VIN) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.TYPE) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.KBA1) & ";"
                    aulstMdata(j).des2 += line(ASANETFILEFIELD.KBA23)

                    j += 1
                End If
            End If
        Next

        ' Reached when the file had lines but none passed the field-count check, so no rows were
        ' accepted.
        If j = 0 Then
            Return False
        End If

        'differenza da to reset cursor
        idselect = 0

        'AGGIUNGO i dati alla LST
        If aulstMdata IsNot Nothing AndAlso aulstMdata.Length > 0 Then lstM.ItemsAdd(aulstMdata)

        Return True
        'FINE
    End Function
    ''' <summary>
    ''' Creates a new list, hidden and already added to fMain; LAYOUT makes it visible once rows are
    ''' loaded.
    ''' </summary>
    Public Sub Draw_listBox_init()

        'INIT CONTROLLO LISTA PERCORSI/ORDINI
        lstM = New clsLstMobile
        ' Three-column layout: the first two columns take 187 and 75 of the 315-pixel width, which
        ' leaves 53 for the third.
        lstM.Triplo = True

        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New System.Drawing.Font("Arial", 11, System.Drawing.FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Regular)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(2, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(315, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 187
        lstM.TriploWidth2 = 75
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font("Courier New", 8, FontStyle.Regular)
        lstM.TriploFont3 = New Font("Courier New", 7, FontStyle.Bold)

        lstM.StandardTextAlignHor = System.Drawing.StringAlignment.Near
        lstM.Visible = False

        fMain.Controls.Add(lstM)
    End Sub


    Public Sub Clear_listBox()
        ' blnListBoxDrawing works as a latch: the first call clears the list and sets it, and
        ' further calls return at once until a successful LAYOUT resets it.
        If blnListBoxDrawing Then Exit Sub
        blnListBoxDrawing = True
        lstM.ItemsClear()

        ' Restores the size set in Draw_listBox_init.
        lstM.Width = 315
        lstM.Height = 140
    End Sub
    ''' <summary>
    ''' Maps an order state to a short label by comparing in lower case, so "Unfinished" gives
    ''' "Unfinish". A state not in the list returns Nothing.
    ''' </summary>
    Private Function FormatOrder(ByVal order_string As String) As String
        Dim ret As String
        Dim order As String = Nothing
        Dim uorder As String = order_string.ToLower.Substring(0)
        If uorder = "new" Then
            order = "NEW"
        ElseIf uorder = "unfinished" Then
            order = "Unfinish"
        ElseIf uorder = "active" Then
            order = "Active"
        ElseIf uorder = "finished" Then
            order = "Finish"
        ElseIf uorder = "interrupted" Then
            order = "Interr"
        ElseIf uorder = "terminated" Then
            order = "Term"
        ElseIf uorder = "aborted" Then
            order = "Abort"
        End If

        ret = order
        Return ret
    End Function
    ''' <summary>
    ''' Empties every field of AsanetRunningService and marks the procedure as not running. It is
    ''' called on a successful layout and on a connection timeout, not in the done state.
    ''' </summary>
    Private Sub Clear_DatiAsanet()
        gblnAsanetProcedure = False
        ' NOT running
        AsanetRunningService.ordine = ""
        AsanetRunningService.targa = ""
        AsanetRunningService.marca = ""
        AsanetRunningService.type = ""
        AsanetRunningService.km = ""
        AsanetRunningService.other_data = ""
        AsanetRunningService.ora_inizio_test = ""
        AsanetRunningService.ora_fine_test = ""
    End Sub

End Module
