' Shows one list row for each IOSETUPVAL entry from fCompressorRunTime up to the key before last,
' each with a readable name and the value read from the device. uContatori_Automa is a state
' machine: INIT hands over to LAYOUT in the same call. LAYOUT builds the controls with CtlSetup,
' fills auCounters with SetupPage and turns them into list rows with GetCounters, in that order
' because GetCounters reads auCounters. In USERINPUT each OK acts on the selected row and the page
' stays open for further choices, while Esc tears down the list in done and returns to gPagp.
Imports System.IO
Imports System.Text  'StringBuilder
Imports System.Globalization 'NumberStyles
''' <summary>
''' Screen that lists the setup values from fCompressorRunTime to the last one. On OK, the chosen one
''' is reset to its current value, sent back to the device and saved to AC788lib_values.ini.
''' </summary>
Module uContatori
#Region " DimMacchina "
    ''' <summary>
    ''' Control indices, also the key codes compared with OKEY; here BTNOK is 1 and BTNESC is 2, and
    ''' last gives the count, 3.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNOK
        BTNESC

        last
    End Enum

    ''' <summary>
    ''' Page states; done sets intSts to -1 so no state runs until the next INIT or EXEC.
    ''' </summary>
    Private Enum STS                                'stato principale
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum
    Private intSts As STS

    ''' <summary>
    ''' Cache filled by SetupPage: des holds the enum name and val the setup value as text.
    ''' </summary>
    Private Structure UDT_COUNTERS
        Public des As String
        Public val As String
        Public nf As String
    End Structure
    ''' <summary>
    ''' Indexed directly by IOSETUPVAL, so every value from fCompressorRunTime to the last one must
    ''' lie in 0..37.
    ''' </summary>
    Private auCounters(37) As UDT_COUNTERS
#End Region

#Region "method user"
    'dichiarazione subset controlli
    Private lstM As clsLstMobile                     'listbox
    ''' <summary>
    ''' List rows built by GetCounters; intdat maps each row back to its IOSETUPVAL so OK knows
    ''' which value to act on.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM          'array flag x popolamento controllo


#End Region

#Region " uContatori_SetupPag "
    ''' <summary>
    ''' Reads every setup value in range through io_GetData with TYPEDATA.SETUP. Only the Single
    ''' result is kept, converted to text with CStr, and the Integer output is discarded.
    ''' </summary>
    Private Sub SetupPage()
        Dim intVal As Integer
        Dim sngVal As Single
        For g As IOSETUPVAL = IOSETUPVAL.fCompressorRunTime To IOSETUPVAL.last - 1
            auCounters(g).des = g.ToString
            Call io_GetData(TYPEDATA.SETUP, g, sngVal, intVal)
            auCounters(g).val = CStr(sngVal)
        Next
    End Sub
#End Region

#Region " uContatori_SetupCtl "
    ''' <summary>
    ''' Builds the title and the OK and Esc buttons, then a new lstM that stays hidden until LAYOUT
    ''' shows it. The controls are added to fMain while its layout is suspended.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim intCtlIndex As Integer
        '----------------
        Call app_InitCtls(CTL.last - 1)
        '----------------
        intCtlIndex = CTL.LBLTITLE
        gCtl.Ctl(intCtlIndex).Text = lng_Gets(IDS.Manutenzione_contatori)
        Call app_LayoutAndSetCtl(intCtlIndex, _
                                        CTLLAYOUTTYPE.MSG, _
                                         10, 38, -1, 35, _
                                         BTNHORMAP.last, CODCOLOR.BLUE, -1)
        '----------------
        intCtlIndex = CTL.BTNOK
        gCtl.Ctl(intCtlIndex).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(intCtlIndex, CTLLAYOUTTYPE.BTNH, _
                                        -1, -1, -1, -1, _
                                           BTNHORMAP.OK, CODCOLOR.BLACK, -1)
        '----------------
        intCtlIndex = CTL.BTNESC
        gCtl.Ctl(intCtlIndex).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(intCtlIndex, CTLLAYOUTTYPE.BTNH, _
                                        -1, -1, -1, -1, _
                                           BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        '------------
        '---nstanzio oggetto
        lstM = New clsLstMobile

        '---proprieta
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font("Arial", 12, FontStyle.Bold)
        lstM.FontMini = New Font("Courier New", 9, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Green
        lstM.ColorBackSel = gColBackButton
        lstM.Grid = True
        lstM.HeightItem = 20
        lstM.LeftTextItem = 1
        lstM.Location = New Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 120)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False

        '---disabilito ridisegno parent
        fMain.SuspendLayout()

        '---init array
        fMain.Controls.Add(lstM)

        ' Covers the three CTL entries, 0 to 2.
        For intCtlIndex = 0 To CTL.last - 1
            gCtl.Ctl(intCtlIndex).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(intCtlIndex).ctl)
        Next

        '---riabilito ridisegno parent
        fMain.ResumeLayout(False)

    End Function
#End Region

#Region " uContatori_Machine "

    ''' <summary>
    ''' intMode tells how the call is read: INIT restarts at init, EXEC jumps to the state in
    ''' intParam, USERINPUT passes the pressed control index in intParam. The loop repeats within
    ''' one call only while a state sets blnloop.
    ''' </summary>
    Public Sub uContatori_Automa(Optional ByVal intMode As Integer = PAG_WFI.NOP, _
                    Optional ByVal intParam As Integer = WFI_ITM.NOP, _
                    Optional ByVal intOption As Integer = WFI_OPT.NOP)
        ' Static keeps the last logged state across calls; done resets it to -2 so the next visit
        ' logs again.
        Static intStsOld As Integer = -2
        Dim blnCambioStato As Boolean
        Dim blnloop As Boolean
        Dim intResult As Integer
        Dim ioret As IOMSG
        Dim paginarrivo As PAG = PAG.init
        ' Holds a list row index after GetCounters and an IOSETUPVAL once OK is pressed.
        Dim nuovalingua As IOSETUPVAL
        Dim OKEY As Integer
        Dim nuovovalor As Single
        Dim newVal As Integer
        Dim strFilePath As String = Nothing
        Dim str As String

        'PAG_WFI.INIT 
        'PAG_WFI.EXEC  idem assume param
        'PAG_WFI.NOP
        'WFI_ITM.USERINPUT  
        'IO_MSG.TOKEN  
        'IO_MSG.BAR ---> pass
        'PAG_WFI.DONE 

        OKEY = -1
        ioret = -1
        newVal = -1
        '----------------
        If intMode = PAG_WFI.INIT Then intSts = STS.init
        If intMode = PAG_WFI.EXEC Then intSts = intParam
        If intMode = WFI_ITM.USERINPUT Then OKEY = intParam
        If intMode = IO_MSG.TOKEN Then
            ioret = intParam
            newVal = intOption
        End If
        Do
            blnloop = False
#If DEBUG Then
                Application.DoEvents()
#End If
            'per debug
            If intSts <> intStsOld Then
                intStsOld = intSts
                Call io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            '-------------------------
            '-------------------------
            '      MAIN SWITCH
            '-------------------------
            '-------------------------
            Select Case intSts
                Case STS.init

                    Call app_TogliControlli(fMain, False)
                    blnloop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    '----------------
                    Call CtlSetup()
                    '----------------
                    gblnOnChangePag = False
                    '----------------
                    'init 
                    SetupPage()
                    ' GetCounters does not assign its argument, so nuovalingua keeps its starting
                    ' value 0 and the list opens on its first row.
                    blnCambioStato = GetCounters(nuovalingua)
                    '----------------
                    If blnCambioStato Then
                        lstM.Visible = True
                        lstM.SelectedIndex = nuovalingua
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.USERINPUT

                    Else
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, _
                                         lng_Gets(IDS.Item_non_disponibile), 2000, False, "")

                        blnloop = True
                        '----->> DONE
                        intSts = STS.done
                        paginarrivo = app_GotoPag(gPagp)

                    End If

                Case STS.USERINPUT
                    'aspetta scelta utente qui solo se premuto softkey 
                    'o menu bar
                    If OKEY > -1 Then
                        ' A key press while a message box is up only closes it and leaves the page
                        ' in USERINPUT.
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Sub 'attesa uscita
                        Else
                            Select Case OKEY
                                Case CTL.BTNOK
                                    'id item pressed
                                    OKEY = lstM.SelectedIndex
                                    ' Rows that GetCounters marked NOACTIVE are ignored on OK.
                                    If aulstMdata(OKEY).itemtype = LSTITEM.STANDARD Then
                                        'set contatori 
                                        nuovalingua = aulstMdata(OKEY).intdat
                                        ' Reads the live value with TYPEDATA.VALUE and writes the
                                        ' same value straight back.
                                        Call io_GetData(TYPEDATA.VALUE, nuovalingua, nuovovalor, intResult)
                                        Call io_SetData(TYPEDATA.VALUE, nuovalingua, nuovovalor, intResult)
                                        ' Two decimals for the ini, so 3.456 becomes '3.46', with
                                        ' the decimal mark of the current culture; the key is the
                                        ' enum name, with no section.
                                        str = String.Format("{0:F2}", nuovovalor)
                                        Call io_IniWriteValueString("AC788lib_values.ini", Nothing, nuovalingua.ToString, str)
                                        ' The row is addressed by the IOSETUPVAL value rather than
                                        ' by OKEY; the two agree only while fCompressorRunTime is
                                        ' 0, since rows start at that value. The list shows CStr
                                        ' of the value, not the two-decimal text saved to the ini.
                                        aulstMdata(nuovalingua).dat = CStr(nuovovalor)
                                        lstM.ItemDoppioModify(nuovalingua, aulstMdata(nuovalingua).dat, aulstMdata(nuovalingua).itemtype)
                                        ' The message names the row found by OKEY; blnloop stays
                                        ' False, so the call ends and the page waits in USERINPUT
                                        ' for another choice.
                                        Call app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valore_reimpostato) & vbLf & aulstMdata(OKEY).des, 2000, False, "")
                                    End If

                                ' Esc loops into done in the same call and returns to gPagp.
                                Case CTL.BTNESC
                                    'ignora
                                    '----->> DONE
                                    blnloop = True
                                    intSts = STS.done
                                    paginarrivo = app_GotoPag(gPagp)
                            End Select
                        End If
                    End If


                Case STS.done

                    ' lstM was created by CtlSetup on this visit, so it is removed and disposed
                    ' here.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnloop = False
                    ' Any message box or progress bar still open is closed before the next page
                    ' starts.
                    If gblnMsgBoxView Then
                        Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If
                    '----------------
                    intSts = -1
                    intStsOld = -2
                    ' intSts -1 matches no case, so further calls do nothing until INIT or EXEC;
                    ' app_StartPag opens the page that app_GotoPag returned.
                    app_StartPag(gPag, WFI_ITM.NOP, paginarrivo)

            End Select
            '-----------------
            '-----------------
            If Not blnloop Then Exit Do   'gestione eloop
            ' Clears the key after the first pass so a state reached by looping does not see the
            ' same press again.
            OKEY = -1
        Loop

    End Sub
#End Region

#Region " uContatori_Method "

    ''' <summary>
    ''' Builds one row per setup value from auCounters, so SetupPage must run first. A leading
    ''' lowercase prefix is dropped, a space is put before each later capital, and underscores are
    ''' removed; names that start with a capital only lose underscores. 'fCompressorRunTime' becomes
    ''' 'Compressor Run Time' and 'bNoLoadCellDye' becomes 'No Load Cell Dye'. Returns True once the
    ''' list is filled and never writes idselect.
    ''' </summary>
    Private Function GetCounters(ByRef idselect As LNGG) As Boolean
        Dim cADdummy As Char
        '----------------
        Dim Result As Boolean = False
        '----------------
        lstM.ItemsClear()
        '----------------
        Dim n As Integer = -1
        For g As IOSETUPVAL = IOSETUPVAL.fCompressorRunTime To IOSETUPVAL.last - 1
            n += 1
            ' Grows by one row per value. Earlier rows keep their fields, including any itemtype
            ' set on an earlier visit, since the array is module-level and resized with Preserve.
            ReDim Preserve aulstMdata(n)
            'formatta la descrizione (stringa del file enum, dim in MAIUSCOLO, il resto minuscolo
            'e senza _)

            With auCounters(g)
                Dim sw As String = .des
                cADdummy = sw(0)
                If Char.IsLower(sw(0)) Then
                    ' toglie il primoCHAR
                    sw = sw.Remove(0, 1)
                    ' formatta il resto
                    Dim al As String = sw(0)                        ' primo  e' sempre minuscolo
                    For j As Integer = 1 To sw.Length - 1
                        If Char.IsUpper(sw(j)) Then al += " "       'cerco maiuscole e aggiumgo spazio
                        al += sw(j)                                 ' tutto il resto maiuscole o minuscole come sono nel file
                    Next
                    sw = al

                End If
                sw = sw.Replace("_", "")                    'toglie underscore
                aulstMdata(n).des = sw
                aulstMdata(n).dat = .val
                ' Keeps the enum value so OK can reach the device value behind this row.
                aulstMdata(n).intdat = g
                'attiva/disattiva secondo tipo
                Select Case g
                    ' These four entries are shown but marked NOACTIVE, so OK ignores them; other
                    ' rows keep the itemtype they already carry.
                    Case IOSETUPVAL.fPumpCapacity, IOSETUPVAL.bNoLoadCellOilOut, IOSETUPVAL.bNoLoadCellOilIn, IOSETUPVAL.bNoLoadCellDye
                        aulstMdata(n).itemtype = LSTITEM.NOACTIVE
                End Select
            End With
        Next
        '----------------
        lstM.ItemsAdd(aulstMdata)
        '----------------
        Result = True
        GetCounters = Result
    End Function
#End Region

End Module
