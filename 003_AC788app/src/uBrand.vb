' Lets the user pick a layout (brand) from the .lay files in App.strPath and applies it to the
' shared settings. uBrand_Automa is a state machine driven by repeated calls. INIT calls
' app_TogliControlli on fMain. LAYOUT builds the title, the Esc and OK buttons and the lstM list
' through CtlSetup, then fills the list through GetBrands. USERINPUT waits for a key, and done
' tears down the list and starts the next page. Choosing a file copies its keys into gauIni and
' persists them, while choosing row 0 blanks them; either way the form colours, logo and key
' bitmaps are then refreshed from the reloaded settings.
Imports System.IO
Module uBrand
    ''' <summary>
    ''' Control indices used both for gCtl.Ctl slots and as the key codes compared with OKEY in
    ''' USERINPUT; last is the count sentinel, 3 here, so CtlSetup loops over 0 to 2.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNESC
        BTNOK

        last
    End Enum

    Private Enum STS                                'stato principale
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' Current state, kept between calls; done sets it to -1, which matches no case, so nothing
    ''' runs until the next INIT or EXEC call.
    ''' </summary>
    Private intSts As STS
#Region "method user"
    'dichiarazione subset controlli
    Private lstM As clsLstMobile                     'listbox
    ''' <summary>
    ''' Row 0 is the default layout and rows 1 onward hold one .lay file each, with des as the shown
    ''' upper-case name and dat as the file name; GetBrands rebuilds it and OK reads it.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM          'array flag x popolamento controllo
#End Region

#Region " uBrand_SetupCtl "
    ''' <summary>
    ''' Creates the three page controls and a fresh lstM, hidden until LAYOUT shows it; it must run
    ''' before GetBrands, which clears and fills lstM. Layout of fMain is suspended while the
    ''' controls are added.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim intCtlIndex As Integer
        '----------------
        Call app_InitCtls(CTL.last - 1)
        '----------------
        intCtlIndex = CTL.LBLTITLE
        gCtl.Ctl(intCtlIndex).Text = lng_Gets(IDS.Brand)
        Call app_LayoutAndSetCtl(intCtlIndex, _
                                        CTLLAYOUTTYPE.MSG, _
                                         10, 38, -1, 35, _
                                         BTNHORMAP.last, CODCOLOR.BLUE, -1)
        '----------------
        intCtlIndex = CTL.BTNESC
        gCtl.Ctl(intCtlIndex).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(intCtlIndex, CTLLAYOUTTYPE.BTNH, _
                                        -1, -1, -1, -1, _
                                           BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        '----------------
        intCtlIndex = CTL.BTNOK
        gCtl.Ctl(intCtlIndex).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(intCtlIndex, CTLLAYOUTTYPE.BTNH, _
                                        -1, -1, -1, -1, _
                                           BTNHORMAP.OK, CODCOLOR.BLACK, -1)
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

        ' Indices 0 to CTL.last - 1 cover exactly the three CTL entries set up above.
        For intCtlIndex = 0 To CTL.last - 1
            gCtl.Ctl(intCtlIndex).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(intCtlIndex).ctl)
        Next

        '---riabilito ridisegno parent
        fMain.ResumeLayout(False)

    End Function
#End Region

#Region " uBrand_Machine "

    ''' <summary>
    ''' intMode tells how the call is read: INIT restarts at init, EXEC jumps to the state in
    ''' intParam, USERINPUT passes the pressed control index in intParam, TOKEN carries an IO result
    ''' and option. Within one call the loop runs again while a state sets blnloop, so init flows
    ''' straight into LAYOUT, and Esc or OK flow into done.
    ''' </summary>
    Public Sub uBrand_Automa(Optional ByVal intMode As Integer = PAG_WFI.NOP, _
                    Optional ByVal intParam As Integer = WFI_ITM.NOP, _
                    Optional ByVal intOption As Integer = WFI_OPT.NOP)
        ' Static keeps the last logged state across calls so io_DebugString fires only on a
        ' change; done resets it to -2 so the next visit logs again.
        Static intStsOld As Integer = -2
        Dim blnCambioStato As Boolean
        Dim blnloop As Boolean
        Dim intResult As Integer
        Dim ioret As IOMSG
        Dim paginarrivo As PAG = PAG.init
        Dim nuovalingua As Integer
        Dim OKEY As Integer
        Dim VX As Integer
        Dim VY As Integer
        Dim StrPath As String

        'PAG_WFI.INIT 
        'PAG_WFI.EXEC  idem assume param
        'PAG_WFI.NOP
        'WFI_ITM.USERINPUT  
        'WFI_ITM.FARMACORETURN  
        'IO_MSG.TOKEN  
        'IO_MSG.BAR ---> pass
        'PAG_WFI.DONE 

        OKEY = -1
        ioret = -1
        VX = -1                    'init
        '----------------
        If intMode = PAG_WFI.INIT Then intSts = STS.init
        If intMode = PAG_WFI.EXEC Then intSts = intParam
        If intMode = WFI_ITM.USERINPUT Then OKEY = intParam
        If intMode = IO_MSG.TOKEN Then
            ioret = intParam
            VX = intOption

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

                    ' init draws nothing; blnloop makes LAYOUT run in the same call.
                    Call app_TogliControlli(fMain, False)
                    blnloop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    '----------------
                    Call CtlSetup()
                    '----------------
                    gblnOnChangePag = False
                    '----------------
                    blnCambioStato = GetBrands(nuovalingua)
                    '----------------
                    If blnCambioStato Then
                        lstM.Visible = True
                        ' nuovalingua is the row whose name matches the saved LBLTITLE, or 0 for
                        ' the default, so the list opens on the layout currently in use.
                        lstM.SelectedIndex = nuovalingua
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.USERINPUT
                    Else
                        ' If no list could be built, an alarm shows for 2000 and the page ends,
                        ' returning to gPagp.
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
                        ' A key press while a message box is up only closes it; the state stays
                        ' USERINPUT and the next press is handled normally.
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Sub 'attesa uscita
                        Else
                            Select Case OKEY
                                Case CTL.BTNESC
                                    blnloop = True
                                    '----->> DONE
                                    intSts = STS.done
                                    paginarrivo = app_GotoPag(gPagp)
                                Case CTL.BTNOK
                                    blnCambioStato = False
                                    ' A negative SelectedIndex (nothing chosen) is treated as the
                                    ' default row 0.
                                    nuovalingua = lstM.SelectedIndex
                                    If nuovalingua < 0 Then
                                        nuovalingua = 0
                                        lstM.SelectedIndex = nuovalingua
                                    End If
                                    Dim Index As GINIKEY
                                    Dim strini As String = aulstMdata(nuovalingua).dat
                                    Dim ValIni As String
                                    ' Rows above 0 name a .lay file in App.strPath. Each setting
                                    ' from GINIKEY.LOGO up to the key before last is read from
                                    ' that file and written through gauIni, then LBLTITLE takes
                                    ' the row name so GetBrands preselects it next time; picking
                                    ' 'blue.lay' stores 'BLUE'.
                                    If nuovalingua > 0 Then
                                        strini = App.strPath & strini
                                        If File.Exists(strini) Then
                                            For Index = GINIKEY.LOGO To GINIKEY.last - 1
                                                ValIni = app_IniGetVal(Index, strini)
                                                gauIni(Index).Val = ValIni
                                                app_IniWriteVal(Index)
                                            Next
                                            gauIni(GINIKEY.LBLTITLE).Val = aulstMdata(nuovalingua).des
                                            app_IniWriteVal(GINIKEY.LBLTITLE)
                                            blnCambioStato = True
                                        Else
                                            ' When the file is missing, nothing in gauIni changes
                                            ' and blnCambioStato stays False, so no refresh runs,
                                            ' but the page still ends.
                                            Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Brand) & vbLf & strini & vbLf & lng_Gets(IDS.non_disponibile), 2500, False, "")
                                        End If
                                    Else
                                        ' The default row blanks every key in the same range and
                                        ' LBLTITLE, so no file name matches and GetBrands selects
                                        ' row 0 again.
                                        blnCambioStato = True
                                        For Index = GINIKEY.LOGO To GINIKEY.last - 1
                                            ValIni = ""
                                            gauIni(Index).Val = ValIni
                                            app_IniWriteVal(Index)
                                        Next
                                        gauIni(GINIKEY.LBLTITLE).Val = ""
                                        app_IniWriteVal(GINIKEY.LBLTITLE)
                                    End If

                                    ' Runs only after settings changed: it reloads the layout
                                    ' globals from the ini and redraws what depends on them.
                                    If blnCambioStato Then


                                        'aggiorna gstr volatile da ini
                                        Call app_GetIniLayout()

                                        'aggiorna colore form
                                        fMain.BackColor = gColBackground
                                        ' The background brush is rebuilt so later painting uses
                                        ' the new colour.
                                        gBruBack = New SolidBrush(gColBackground)

                                        'set logo
                                        If Not (IsNothing(gBmpLogo)) Then
                                            ' Centres the logo horizontally; a form width of 320
                                            ' and a logo width of 200 give Left = 60.
                                            fMain.picLogo.Left = (fMain.Width - gBmpLogo.Width) / 2
                                            fMain.picLogo.Width = gBmpLogo.Width
                                            fMain.picLogo.Image = gBmpLogo
                                        End If


                                        ' VX is reused as the loop index, and each bmpKeyNum(VX)
                                        ' is recoloured from m(VX+1).gif, so entry 0 uses m1.gif.
                                        ' The last argument is False only for the default layout.
                                        For VX = 0 To bmpKeyNum.Length - 1

                                            Call app_ChangeColBmp("m" & CStr(VX + 1) & ".gif", bmpKeyNum(VX) _
                                                                , gcolBmpButton _
                                                                , gColBackButton _
                                                                , gcolBmpBackButton _
                                                                , gColBackground _
                                                                , True _
                                                                , IIf(nuovalingua = 0, False, True))

                                        Next

                                        Call app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Brand) & vbLf & lng_Gets(IDS.impostata), 2000, False, "")

                                    End If

                                    '----->> DONE
                                    blnloop = True
                                    intSts = STS.done
                                    paginarrivo = app_GotoPag(gPagp)

                            End Select
                        End If
                    End If


                Case STS.done

                    ' lstM was created by CtlSetup on this visit, so it is removed and disposed
                    ' here; the next visit creates a new one.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnloop = False
                    ' Any message box or progress bar still open is closed before handing over to
                    ' the next page.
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
                    ' app_StartPag then opens the page that app_GotoPag returned.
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

#Region " uBrand_Method "

    ''' <summary>
    ''' Fills lstM and aulstMdata from the .lay files in App.strPath and returns in idselect the row
    ''' to preselect. It is 0 (default) unless a file's upper-cased name equals the saved LBLTITLE
    ''' value; if several match, the last one wins. Returns True once the list is built.
    ''' </summary>
    Private Function GetBrands(ByRef idselect As Integer) As Boolean
        Dim Result As Boolean = False
        Dim fi As FileInfo
        dim di as DirectoryInfo 
        '----------------
        lstM.ItemsClear()
        '----------------
        idselect = -1
        di = new DirectoryInfo(App.strPath)
        Dim Files() as FileInfo = di.GetFiles("*.lay")
        Result = True
        Dim n As Integer = 0
        ' Row 0 is always the default entry, so the list is never empty even when there are no
        ' .lay files.
        Redim aulstMdata(n)
        aulstMdata(n).des = "default"
        aulstMdata(n).dat = "-"
        idselect = n
        For Each fi in Files           'per tutti gli item
            With fi
            n = n + 1
            ' Grows the array by one row per file, keeping earlier rows.
            redim preserve aulstMdata(n)
            ' Display name is the file name with '.lay' removed (case-sensitive match) and
            ' upper-cased, so 'blue.lay' gives 'BLUE'.
            aulstMdata(n).des = .name.replace(".lay","").toupper
            aulstMdata(n).dat = .name
            if gauIni(GINIKEY.LBLTITLE).Val = aulstMdata(n).des Then idselect = n
            End With
        Next
        '----------------
        lstM.ItemsAdd(aulstMdata)
        '----------------
        GetBrands = Result
    End Function
#End Region

End Module
