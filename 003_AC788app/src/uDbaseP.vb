''' <summary>
''' Runs one screen that browses, selects, adds and deletes records of a personal vehicle database.
''' Everything goes through the state machine uDbaseP_Automa. It clears the form, builds the
''' controls with CtlSetup, then picks insert, selection or delete mode from gPag. Button presses
''' then drive it until the done state frees the list box and starts the next page. Selection and
''' delete both search astrRecords, the record set last loaded by GetRecords, to find the record
''' behind the chosen list entry. A successful insert joins the input boxes into one ";"-separated
''' line and passes it to app_DBpInsertRecord.
''' </summary>
Module uDbaseP
    ' The gastrCliente slots under the names this page gives them.
    Private Enum CLIDBP
        MARCA = IDCLI.MARCA
        MODELLO = IDCLI.MODELLO
        CARICA = IDCLI.CARICA
    End Enum

    ''' <summary>
    ''' Upper bound for the CARICA value, 19999; the insert check accepts values from 0 through this
    ''' number.
    ''' </summary>
    Private Const DB_REF_UPLIMIT As Integer = 20000 - 1
#Region "fsm data"
    ''' <summary>
    ''' States run in this order: init clears the form, LAYOUT builds it, INPUTUSER waits for
    ''' buttons, and done tears it down; done leaves intSts at -1, which no Case matches.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT
        INPUTUSER
        done
    End Enum
    ''' <summary>
    ''' Current state, kept between calls so each call continues where the last one stopped.
    ''' </summary>
    Private intSts As STS
    Private Enum MODE As Integer
        INSERT = 0
        SELECTION
        DELETE
    End Enum
    ''' <summary>
    ''' Set in LAYOUT from gPag and read by the OK handler to choose between select, insert and
    ''' delete.
    ''' </summary>
    Private idMode As MODE
    ''' <summary>
    ''' Index into gCtl.Ctl: each label comes right before its text box, and the buttons come last,
    ''' so "0 To BTNESC - 1" covers all label and text controls.
    ''' </summary>
    Private Enum CTL As Integer
        LBLMARCADES = 0
        TXTMARCA
        LBLMODELLODES
        TXTMODELLO
        LBLOLIODES
        TXTOLIO
        LBLCARICADES
        TXTCARICA
        LBLNOTEDES
        TXTNOTE
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Field order of a record built on insert; astrRecord is indexed by these values.
    ''' </summary>
    Private Enum FIELDDBP As Integer
        MARCA = 0
        MODELLO
        CARICA
        OLIO
        NOTE
        last
    End Enum
    ''' <summary>
    ''' List of stored records, created anew by each CtlSetup call and disposed in the done state.
    ''' </summary>
    Friend WithEvents lstLoghi As ListBox
#End Region

#Region "fsm costanti"
    ''' <summary>
    ''' Rows start at Y 50; (180 - 50) \ 5 gives a 26-pixel step, so the five rows sit at Y 50, 76,
    ''' 102, 128 and 154.
    ''' </summary>
    Private Const LAY_YBASE As Integer = 50
    Private Const LAY_YBOTTOM As Integer = 180
    Private Const LAY_NUMxCOL As Integer = 5
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 130
#End Region

    ''' <summary>
    ''' Scratch values shared by the state machine's branches; they keep no meaning from one call to
    ''' the next.
    ''' </summary>
    Private str As String
    Private bln As Boolean
    Private i, idx, j, k As Integer
    Private sng As Single
    ''' <summary>
    ''' Five slots, 0 to FIELDDBP.last - 1, one per input field.
    ''' </summary>
    Private astrRecord(FIELDDBP.last - 1) As String
    ''' <summary>
    ''' Records from the last GetRecords call; the selection and delete searches read it to map a
    ''' list entry's value back to a record line.
    ''' </summary>
    Private astrRecords() As String = Nothing
    Private astrApp() As String = Nothing

#Region "layout"
    ''' <summary>
    ''' Builds five rows, each a label at X 3 and a text box at X 130, sets up the OK and Esc
    ''' buttons and creates a new list box. It adds them all hidden to fMain, except the two
    ''' buttons, and leaves it to the caller to show the rows or the list for the current mode.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim iY1, iCCol, iC, iY As Integer
        iY1 = LAY_YBASE
        iCCol = (LAY_YBOTTOM - iY1) \ LAY_NUMxCOL
        app_InitCtls(CTL.last - 1)
        iY = iY1
        iC = CTL.LBLMARCADES
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Marca)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.DES, LAY_CTLDX, iY, 120, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iC = CTL.TXTMARCA
        gCtl.Ctl(iC).Text = ""
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, iY, 170, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iY = iY + iCCol
        iC = CTL.LBLMODELLODES
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Modello)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.DES, LAY_CTLDX, iY, 120, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iC = CTL.TXTMODELLO
        gCtl.Ctl(iC).Text = ""
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, iY, 170, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iY = iY + iCCol
        iC = CTL.LBLOLIODES
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Olio)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.DES, LAY_CTLDX, iY, 120, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iC = CTL.TXTOLIO
        gCtl.Ctl(iC).Text = ""
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, iY, 170, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        ' The oil and charge boxes are marked numeric; of the two, only the charge is
        ' range-checked on OK.
        CType(gCtl.Ctl(iC).ctl, clsTxtMobile).IsNumeric = True
        iY = iY + iCCol
        iC = CTL.LBLCARICADES
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Refrigerante)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.DES, LAY_CTLDX, iY, 120, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iC = CTL.TXTCARICA
        gCtl.Ctl(iC).Text = ""
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, iY, 170, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        CType(gCtl.Ctl(iC).ctl, clsTxtMobile).IsNumeric = True
        iY = iY + iCCol
        iC = CTL.LBLNOTEDES
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Note)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.DES, LAY_CTLDX, iY, 120, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iC = CTL.TXTNOTE
        gCtl.Ctl(iC).Text = ""
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, iY, 170, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        iC = CTL.BTNOK
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)
        iC = CTL.BTNESC
        gCtl.Ctl(iC).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(iC, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        ' A new list box is created on every layout; its items are filled in by GetRecords.
        lstLoghi = New ListBox
        lstLoghi.Font = New Font("Arial", 11, FontStyle.Bold)
        lstLoghi.ForeColor = System.Drawing.Color.FromArgb(CType(0, Byte), CType(0, Byte), CType(192, Byte))
        lstLoghi.Location = New System.Drawing.Point(16, 65)
        lstLoghi.Name = "lstLoghi"
        lstLoghi.Size = New System.Drawing.Size(293, 140)
        lstLoghi.TabIndex = 0
        lstLoghi.DisplayMember = "Display"
        lstLoghi.ValueMember = "Value"
        lstLoghi.Visible = False
        With fMain
            .SuspendLayout()
            .Controls.Add(lstLoghi)
            ' Layout is suspended while controls are added, so the form is redrawn only once, at
            ' ResumeLayout.
            For iC = 0 To CTL.last - 1
                gCtl.Ctl(iC).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(iC).ctl)
            Next iC
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
            .ResumeLayout(False)
        End With
    End Function
#End Region

    ''' <summary>
    ''' intMode selects the input: 1 restarts at init, 2 jumps to state intParam, 3 passes button
    ''' index intParam, 4 passes message intParam with option intOption; 0 just runs the current
    ''' state.
    ''' </summary>
    Sub uDbaseP_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2, a value intSts never takes, so the first pass always logs the state; done
        ' resets it so the next entry logs again.
        Static sts_old As Integer = -2
        Dim sts_cur As PAG = PAG.init
        Dim blnNewIn As Boolean
        Dim iIb As Integer = -1
        Dim iMsg As IOMSG = -1
        Dim iOpt As Integer = -1
        If intMode = 1 Then
            intSts = 0
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            iIb = intParam
        End If
        If intMode = 4 Then
            iMsg = intParam
            iOpt = intOption
        End If
        If iMsg > -1 Then io_DebugString("     !app MSG: " & CType(iMsg, IOMSG).ToString, False)
        ' Each pass runs one state; the loop repeats only when a state sets blnNewIn, so init,
        ' LAYOUT and INPUTUSER run in a single call, and so do an accepted OK and done.
        Do
            blnNewIn = False
            If intSts <> sts_old Then
                sts_old = intSts
                io_DebugString("   #app STS: " & CType(intSts, STS).ToString, False)
            End If
            Select Case intSts
                ' Removes the previous page's controls before this page's layout adds its own.
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnNewIn = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    ' D21 opens selection, D22 insert and D23 delete; for any other page idMode
                    ' keeps its previous value.
                    Select Case gPag
                        Case PAG.D21
                            idMode = MODE.SELECTION
                        Case PAG.D22
                            idMode = MODE.INSERT
                        Case PAG.D23
                            idMode = MODE.DELETE
                    End Select
                    Select Case idMode
                        Case MODE.INSERT
                            ' Shows every label and text box (indexes 0 to 9) and leaves the list
                            ' hidden.
                            For i = 0 To CTL.BTNESC - 1
                                gCtl.Ctl(i).ctl.Visible = True
                            Next i
                            gMultiEdit = True
                            gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()
                        Case MODE.SELECTION, MODE.DELETE
                            ' Reloads the list; the first entry is selected only when the record
                            ' read succeeded.
                            bln = GetRecords()
                            If bln = True Then lstLoghi.SelectedIndex = 0
                            lstLoghi.Visible = True
                            lstLoghi.Focus()
                    End Select
                    blnNewIn = True
                    intSts = STS.INPUTUSER
                Case STS.INPUTUSER
                    ' A button index is handled once, because iIb is reset to -1 after the first
                    ' loop pass.
                    If iIb > -1 Then
                        Select Case iIb
                            Case CTL.BTNESC
                                blnNewIn = True
                                intSts = STS.done
                                ' Esc stores nothing and returns to the page held in gPagp.
                                sts_cur = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                Select Case idMode
                                    Case MODE.SELECTION
                                        ' The list item's val holds the record id that GetRecords
                                        ' read from field 0; records whose field 0 is not numeric
                                        ' are skipped, and the first match wins.
                                        i = lstLoghi.SelectedIndex
                                        If i > -1 Then
                                            With CType(lstLoghi.Items(i), UDT_LST)
                                                idx = .val
                                            End With
                                            k = -1
                                            For i = 0 To astrRecords.Length - 1
                                                astrApp = astrRecords(i).Split(";")
                                                If app_IsNumericString(astrApp(0)) Then
                                                    j = CType(astrApp(0), Integer)
                                                    If j = idx Then
                                                        k = i
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If k > -1 Then
                                                astrApp = astrRecords(k).Split(";")
                                                ' Fields 1 to 3 of the matched record go to the
                                                ' shared customer slots, and the personal-database
                                                ' flag is set in place of the automatic one.
                                                gastrCliente(CLIDBP.MARCA) = astrApp(1)
                                                gastrCliente(CLIDBP.MODELLO) = astrApp(2)
                                                gastrCliente(CLIDBP.CARICA) = astrApp(3)
                                                gblnDbPersonalSelected = True
                                                gblnDbAutoSelected = False
                                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Modello_Selezionato), 1500, False, "")
                                                blnNewIn = True
                                                intSts = STS.done
                                                sts_cur = app_GotoPag(gPagp)
                                                ' After a browse request the return page replaces
                                                ' gPagp as the target; the request is cleared only
                                                ' when that page is STBY, so other return pages keep
                                                ' it pending.
                                                If gblnBrowseDbRequest = True Then
                                                    If gPagReturn <> PAG.init Then
                                                        sts_cur = app_GotoPag(gPagReturn)
                                                        If gPagReturn = PAG.STBY Then
                                                            gblnBrowseDbRequest = False
                                                            gPagReturn = PAG.init
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_non_disponibili), 1500, False, "")
                                            End If
                                        End If
                                    Case MODE.DELETE
                                        ' Uses the same id search as selection, so a stale list
                                        ' entry with no matching record only shows "data not
                                        ' available".
                                        i = lstLoghi.SelectedIndex
                                        If i > -1 Then
                                            With CType(lstLoghi.Items(i), UDT_LST)
                                                idx = .val
                                            End With
                                            k = -1
                                            For i = 0 To astrRecords.Length - 1
                                                astrApp = astrRecords(i).Split(";")
                                                If app_IsNumericString(astrApp(0)) Then
                                                    j = CType(astrApp(0), Integer)
                                                    If j = idx Then
                                                        k = i
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            If k > -1 Then
                                                ' Deletes by record id, not by list position, then
                                                ' reloads the list; no entry is selected afterward,
                                                ' so OK does nothing until the user picks one.
                                                i = app_DBpDeleteRecord(idx)
                                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dato_eliminato), 1500, False, "")
                                                bln = GetRecords()
                                            Else
                                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_non_disponibili), 1500, False, "")
                                            End If
                                        End If
                                    Case MODE.INSERT
                                        ' Checks brand, model, then charge, and stops at the first
                                        ' failure, with i left on the failing box; for example,
                                        ' brand "Fiat" with an empty model stops with i =
                                        ' TXTMODELLO.
                                        bln = True
                                        i = CTL.TXTMARCA
                                        str = gCtl.Ctl(i).ctl.Text.TrimEnd(" ")
                                        If str = "" Then bln = False
                                        If bln = True Then
                                            i = CTL.TXTMODELLO
                                            str = gCtl.Ctl(i).ctl.Text.TrimEnd(" ")
                                            If str = "" Then bln = False
                                        End If
                                        If bln = True Then
                                            bln = False
                                            i = CTL.TXTCARICA
                                            str = gCtl.Ctl(i).ctl.Text.TrimEnd(" ")
                                            ' For example, "25" passes, but "25000" is numeric and
                                            ' over 19999, so bln stays False and i stays
                                            ' TXTCARICA.
                                            If app_IsNumericString(str) Then
                                                sng = CType(str, Single)
                                                If sng >= 0 And sng <= DB_REF_UPLIMIT Then
                                                    bln = True
                                                End If
                                            End If
                                        End If
                                        ' On success the page change is requested first; the
                                        ' record is then built and inserted in the same pass,
                                        ' before done runs on the next loop pass.
                                        If bln = True Then
                                            blnNewIn = True
                                            intSts = STS.done
                                            sts_cur = app_GotoPag(gPagp)
                                            astrRecord(FIELDDBP.MARCA) = gCtl.Ctl(CTL.TXTMARCA).ctl.Text.TrimEnd(" ")
                                            astrRecord(FIELDDBP.MODELLO) = gCtl.Ctl(CTL.TXTMODELLO).ctl.Text.TrimEnd(" ")
                                            astrRecord(FIELDDBP.CARICA) = gCtl.Ctl(CTL.TXTCARICA).ctl.Text.TrimEnd(" ")
                                            astrRecord(FIELDDBP.OLIO) = gCtl.Ctl(CTL.TXTOLIO).ctl.Text.TrimEnd(" ")
                                            astrRecord(FIELDDBP.NOTE) = gCtl.Ctl(CTL.TXTNOTE).ctl.Text.TrimEnd(" ")
                                            ' The record is a single line with the fields joined
                                            ' by ";" in FIELDDBP order:
                                            ' marca;modello;carica;olio;note. Stored records are
                                            ' read back with Split(";"), so a ";" typed into any
                                            ' field is replaced by "," before the join.
                                            str = astrRecord(0).Replace(";", ",") & ";" & _
                                            astrRecord(1).Replace(";", ",") & ";" & _
                                            astrRecord(2).Replace(";", ",") & ";" & _
                                            astrRecord(3).Replace(";", ",") & ";" & _
                                            astrRecord(4).Replace(";", ",")
                                            i = app_DBpInsertRecord(str)
                                        Else
                                            ' i names the box that failed; since oil and notes are
                                            ' never checked, the TXTOLIO case is never reached.
                                            Select Case i
                                                Case CTL.TXTMARCA
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati) & vbLf & lng_Gets(IDS.Marca) & ": " & _
                                                                    lng_Gets(IDS.inserire_un_valore) & " " & lng_Gets(IDS.alfanumerico) & vbLf, _
                                                                    2000, False, "")
                                                Case CTL.TXTMODELLO
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati) & vbLf & lng_Gets(IDS.Modello) & ": " & _
                                                                    lng_Gets(IDS.inserire_un_valore) & " " & lng_Gets(IDS.alfanumerico) & vbLf, _
                                                                    2000, False, "")
                                                Case CTL.TXTCARICA
                                                    If app_IsNumericString(str) = False Then
                                                        If str = "" Then
                                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati) & vbLf & lng_Gets(IDS.refigerante) & ": " & _
                                                                            lng_Gets(IDS.inserire_un_valore) & vbLf, _
                                                                            2000, False, "")
                                                        Else
                                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati) & vbLf & lng_Gets(IDS.refigerante) & ": " & _
                                                                            lng_Gets(IDS.inserire_un_valore) & " " & lng_Gets(IDS.numerico) & vbLf, _
                                                                            2000, False, "")
                                                        End If
                                                    Else
                                                        ' A value that is numeric but out of range, such as
                                                        ' -5 or 25000, gets the range message built from
                                                        ' DB_REF_UPLIMIT.
                                                        If sng <= 0 Or sng >= DB_REF_UPLIMIT Then
                                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati) & vbLf & lng_Gets(IDS.refigerante) & ": " & _
                                                                            lng_Gets(IDS.inserire_un_valore) & " " & lng_Gets(IDS.compreso_tra_0_e) & " " & DB_REF_UPLIMIT.ToString & vbLf, _
                                                                            2000, False, "")
                                                        End If
                                                    End If
                                                Case CTL.TXTOLIO
                                            End Select
                                        End If
                                End Select
                        End Select
                    End If
                ' Frees the list box, hides any message box or progress bar still showing, and
                ' starts gPag with the state from the last app_GotoPag call.
                Case STS.done
                    blnNewIn = False
                    fMain.Controls.Remove(lstLoghi)
                    lstLoghi.Dispose()
                    If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' With intSts at -1, later calls fall to Case Else until intMode 1 or 2 sets a
                    ' valid state.
                    intSts = -1
                    sts_old = -2
                    app_StartPag(gPag, -1, sts_cur)
                Case Else
            End Select
            ' After a state that did not ask for another pass, the loop ends.
            If blnNewIn = False Then Exit Do
            iIb = -1
        Loop
    End Sub

#Region "functions"
    ''' <summary>
    ''' Returns True when app_DBpGetRecords reports a count of zero or more, False when it returns
    ''' -1. In both cases the list is cleared first.
    ''' </summary>
    Private Function GetRecords() As Boolean
        Dim astr() As String = Nothing
        Dim retval As Boolean = False
        Dim iRecN As Integer
        Dim str As String
        lstLoghi.Items.Clear()
        ' astrRecords is passed in to be filled; each line needs an integer in field 0 and at
        ' least six ";"-separated fields, because fields 0, 1, 2 and 5 are read.
        iRecN = app_DBpGetRecords(astrRecords)
        If iRecN > -1 Then
            retval = True
            For iRecN = 0 To astrRecords.Length - 1
                astr = astrRecords(iRecN).Split(";")
                ' The entry shows fields 1, 2 and 5 separated by spaces, and keeps field 0 as the
                ' id that the OK handlers search for.
                str = astr(1) & " " & astr(2) & " " & astr(5)
                uLstLog.des = str
                uLstLog.val = CType(astr(0), Integer)
                lstLoghi.Items.Add(uLstLog)
            Next
        End If
        Return retval
    End Function
#End Region

End Module
