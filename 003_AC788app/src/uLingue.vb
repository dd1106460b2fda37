' Shows the language selection page: a list of the languages whose resource files are present,
' plus OK and ESC buttons. uLingue_Automa is the state machine, taking the same call modes as the
' other pages. Its layout state builds the controls with CtlSetup, fills gastrLnggDes through
' SetupPageLngg, and fills the list through GetLanguages, which also selects the row of the
' current language. On OK, the chosen id is stored in ini slot 0 and in gidLngg and the texts are
' reloaded; if the language really changed, the printer is reprogrammed, and on the non-mPLUS2
' path a failure restores the previous language. The done state disposes of the list and starts
' the next page.
Option Strict Off
Option Explicit On

Imports gCtl = AC788app.modAppLayout
Imports gLng = AC788app.modLingue

Imports System.Drawing

Module uLingue

    ''' <summary>
    ''' Language names indexed by LNGG value, 0 to 20, in the current UI language. GetLanguages
    ''' reads entries up to index 20.
    ''' </summary>
    Public gastrLnggDes(20) As String

    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum

    Private Enum CTL
        LBLTITLE = 0
        BTNESC
        BTNOK
        last
    End Enum

    Private intSts As STS

    ''' <summary>
    ''' Created anew in CtlSetup on each visit and disposed in done.
    ''' </summary>
    Private lstM As clsLstMobile

    ''' <summary>
    ''' One entry per language file found, in ascending id order; list row n maps to
    ''' aulstMdata(n).intdat.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM

    ''' <summary>
    ''' The names come from lng_Gets, so they are in the current language. After a change, this is
    ''' called again so the confirmation message shows the name in the new language.
    ''' </summary>
    Public Sub SetupPageLngg()
        Dim idLngg As LNGG

        idLngg = LNGG.IT
        gastrLnggDes(idLngg) = lng_Gets(IDS.Italiano)
        idLngg = LNGG.CR
        gastrLnggDes(idLngg) = lng_Gets(IDS.Croato)
        idLngg = LNGG.DE
        gastrLnggDes(idLngg) = lng_Gets(IDS.Tedesco)
        idLngg = LNGG.EN
        gastrLnggDes(idLngg) = lng_Gets(IDS.Inglese)
        idLngg = LNGG.ES
        gastrLnggDes(idLngg) = lng_Gets(IDS.Spagnolo)
        idLngg = LNGG.FR
        gastrLnggDes(idLngg) = lng_Gets(IDS.Francese)
        idLngg = LNGG.GR
        gastrLnggDes(idLngg) = lng_Gets(IDS.Greco)
        idLngg = LNGG.HU
        gastrLnggDes(idLngg) = lng_Gets(IDS.Ungherese)
        idLngg = LNGG.NL
        gastrLnggDes(idLngg) = lng_Gets(IDS.Olandese)
        idLngg = LNGG.PL
        gastrLnggDes(idLngg) = lng_Gets(IDS.Polacco)
        idLngg = LNGG.PR
        gastrLnggDes(idLngg) = lng_Gets(IDS.linguaPR)
        idLngg = LNGG.RU
        gastrLnggDes(idLngg) = lng_Gets(IDS.Russo)
        idLngg = LNGG.CZ
        gastrLnggDes(idLngg) = lng_Gets(IDS.Ceco)
        idLngg = LNGG.SL
        gastrLnggDes(idLngg) = lng_Gets(IDS.Sloveno)
        idLngg = LNGG.SW
        gastrLnggDes(idLngg) = lng_Gets(IDS.Svedese)


        idLngg = LNGG.FI
        gastrLnggDes(idLngg) = lng_Gets(IDS.Finlandese)
        idLngg = LNGG.NO
        gastrLnggDes(idLngg) = lng_Gets(IDS.Norvegese)
        idLngg = LNGG.DA
        gastrLnggDes(idLngg) = lng_Gets(IDS.Danese)

        idLngg = LNGG.TK
        gastrLnggDes(idLngg) = lng_Gets(IDS.Turco)

        idLngg = LNGG.BG
        gastrLnggDes(idLngg) = lng_Gets(IDS.Bulgaro)

        idLngg = LNGG.RO
        gastrLnggDes(idLngg) = lng_Gets(IDS.Romeno)

    End Sub

    Private Function CtlSetup() As Integer
        Dim i As Integer

        ' ----> setup controls
        app_InitCtls(CTL.last - 1)

        ' TITOLO
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Selezionare_lingua)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, , 35, col:=CODCOLOR.BLUE)

        ' bUTTONS INFERIORI

        ' ESC
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, btnmap:=BTNHORMAP.ESC)

        ' OK
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, btnmap:=BTNHORMAP.OK)

        'SETUP listBOX'
        lstM = New clsLstMobile
        lstM.Standard = True
        lstM.StandardTextAlignHor = StringAlignment.Center
        lstM.StandardTextAlignVer = StringAlignment.Center
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font("Arial", 16, FontStyle.Bold)
        lstM.ForeColor = Color.Black
        lstM.ColorBackSel = gColBackButton
        lstM.Grid = True
        ' With a height of 120 and rows of 28, about four rows are visible at once; the vertical
        ' scroll bar reaches the rest.
        lstM.HeightItem = 28
        lstM.LeftTextItem = 1 'rapportare
        lstM.Location = New Point(16, 70)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(293, 120)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False

        ' ---> add controls to form
        fMain.SuspendLayout()

        fMain.Controls.Add(lstM)

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function

    Public Sub uLingue_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = PARAM_NONE, Optional intOption As Integer = PARAM_NONE)
        Static sgintSts As Integer = -2
        ' Holds the language in effect before OK, so the new id can be compared with it and
        ' restored if printer programming fails. It is always set before it is read.
        Static lngSrv As LNGG = -1
        Dim blnExit As Boolean, blnRet As Boolean
        ' Local, so it is reset to init on every call; only branches that chain into done within
        ' the same call set it.
        Dim gPag As PAG = PAG.init
        Dim IntMsg, intPAram_ As Integer
        Dim iop As IOMSG
        Dim idLngg As LNGG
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
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    ' ----> setup controls
                    CtlSetup()

                    gblnOnChangePag = False

                    ' Must run before GetLanguages, which copies its names into the list rows.
                    SetupPageLngg()

                    ' ----> fill form
                    ' lingua'
                    blnRet = GetLanguages(idLngg)
                    

                    If blnRet Then

                        lstM.Visible = True
                        lstM.SelectedIndex = idLngg
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.USERINPUT

                    Else

                        ' No language file was found, so an alarm shows for 2000 ms and the page
                        ' is left.
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Lingua_non_disponibile), 2000)

                        ' exci dalla funzione
                        blnExit = True

                        intSts = STS.done
                        gPag = app_GotoPag(gPagp)

                    End If

                Case STS.USERINPUT

                    ' bottoni di comando
                    If IntMsg > -1 Then

                        ' While a message box is showing, a button press only closes it and
                        ' returns; the press must be repeated.
                        If gblnMsgBoxView Then
                            app_MsgBox(False)
                            Exit Sub
                        End If

                        Select Case IntMsg


                            Case CTL.BTNESC

                                blnExit = True

                                intSts = STS.done
                                gPag = app_GotoPag(gPagp)

                            Case CTL.BTNOK
                                Dim lLngg As Integer

                                ' This needs a selected row, whose index picks the entry
                                ' GetLanguages built in aulstMdata.
                                lLngg = lstM.SelectedIndex
                                idLngg = aulstMdata(lLngg).intdat

                                ' The new id is saved in ini slot 0 before switching; lngSrv keeps
                                ' the old id.
                                gauIni(0).Val = idLngg.ToString
                                app_IniWriteVal(0)
                                lngSrv = gidLngg
                                gidLngg = idLngg

                                lLngg = lng_ChangeLanguage()

                                SetupPageLngg()


                                app_MsgBox(True, 1, lng_Gets(IDS.Lingua) & " " & lng_Gets(IDS.impostata) & vbLf & gastrLnggDes(idLngg), 3000)

                                ' reprogrammo la stampante
                                If lngSrv <> gidLngg Then
                                    'nascondo'
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    ' Both buttons are hidden and disabled so they can't be
                                    ' pressed while the printer is being programmed.
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False

                                    If gPrinter_mPLUS2 Then
                                        ' On the mPLUS2 path, a failure is only reported and the
                                        ' new language is kept.
                                        If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000)
                                        End If
                                    Else

                                        If app_VerifyAndProgramPrinter() <> 0 Then
                                            ' On failure, the language goes back to the
                                            ' previous one.
                                            gidLngg = lngSrv
                                            ' The ini value, gidLngg, the strings and the names
                                            ' all go back to lngSrv. Exit Select skips re-showing
                                            ' the buttons because the page is being left.
                                            gauIni(0).Val = lngSrv.ToString
                                            app_IniWriteVal(0)
                                            lng_ChangeLanguage()
                                            SetupPageLngg()
                                            ' exci dalla funzione
                                            blnExit = True

                                            intSts = STS.done
                                            gPag = app_GotoPag(gPagp)
                                            Exit Select
                                        End If
                                    End If

                                    'rendo visibili
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True

                                End If

                                ' exci dalla funzione
                                blnExit = True

                                intSts = STS.done
                                gPag = app_GotoPag(gPagp)

                        End Select
                    End If

                Case STS.done
                    ' The list is removed and disposed; CtlSetup creates a new one on the next
                    ' visit.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnExit = False
                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                    ' PARAM_NONE matches no Case, so the page stays idle until mode 1 restarts it.
                    intSts = PARAM_NONE
                    sgintSts = -2

                    app_StartPag(modApp.gPag, PARAM_NONE, gPag)


            End Select

            If Not blnExit Then Exit While

            IntMsg = -1

        End While
    End Sub


    'Controllo e carica l'elenco delle lingue sulla MiniSD'
    Private Function GetLanguages(ByRef idselect As LNGG) As Boolean
        Dim idLngg As LNGG
        Dim strPath As String
        Dim intcnt As Integer
        Dim blnRet As Boolean

        blnRet = False

        lstM.ItemsClear()

        idselect = LNGG.IT


        ' Row 0 is the default when the current language's file is missing.
        idselect = 0
        intcnt = -1

        ' The upper bound 20 matches the last index of gastrLnggDes.
        For idLngg = LNGG.IT To 20

            ' For an enum, ToString gives the member name when one is defined, otherwise the
            ' number. So the member EN looks for strPath followed by "EN.dll".
            strPath = App.strPath & idLngg.ToString & ".dll"

            If System.IO.File.Exists(strPath) Then

                intcnt = intcnt + 1

                ' The array grows by one per file found. Because intcnt starts at -1, the first
                ' hit lands at index 0 and the final length equals the number of files found.
                ReDim Preserve aulstMdata(intcnt)
                blnRet = True
                aulstMdata(intcnt).des = gastrLnggDes(idLngg)
                aulstMdata(intcnt).intdat = idLngg
                ' The current language is matched by its ToString text. For example, if files for
                ' IT and EN exist and the current language is EN, idselect becomes 1, the second
                ' row.
                If idLngg.ToString = gidLngg.ToString Then idselect = intcnt

            End If

        Next

        lstM.ItemsAdd(aulstMdata)

        ' True only when at least one language file exists.
        Return blnRet

    End Function

End Module
