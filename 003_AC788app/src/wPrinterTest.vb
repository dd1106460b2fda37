' Shows a page where the user picks a language from those whose language DLL file exists, then
' prints a test sheet with the character table of that language's code page. wPrinterTest_Automa
' is a state machine that is driven by repeated calls. Mode 1 resets it, and mode 3 hands it the
' id of a pressed control. Each call runs states in a loop until one has to wait for input. LAYOUT
' builds the controls with CtlSetup, fills gastrLnggCodePageDes and lets GetLanguages fill lstM
' and aulstMdata. On OK, gidLngg is switched to the chosen language for the test, the printer is
' reprogrammed, and Stampa queues and prints the sheet. The done state puts back the language
' saved on entry, removes the list and starts the page picked through app_GotoPag.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text

Module wPrinterTest

    ''' <summary>
    ''' Indices into gCtl.Ctl for this page. last is a count sentinel: CtlSetup adds and shows every
    ''' id from 0 to last - 1, so a new control must be declared before last.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Current state of the page. It is module level, so it persists between calls to
    ''' wPrinterTest_Automa and decides what the next call does.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Language list. CtlSetup creates it hidden, GetLanguages fills it, LAYOUT shows it, and the
    ''' done state removes it from fMain and disposes it.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' One entry per list row, in row order. intdat holds the LNGG value of the row, which is how
    ''' the OK handler turns lstM.SelectedIndex back into a language.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' States of wPrinterTest_Automa. USERINPUT_MiniPlus_Selected is entered only after a test
    ''' print on the printer path where gPrinter_mPLUS2 is False.
    ''' </summary>
    Private Enum STS As Integer
        init
        LAYOUT
        USERINPUT
        USERINPUT_MiniPlus_Selected
        done
    End Enum
    ''' <summary>
    ''' Display text per language, indexed by the LNGG value, in the form of a localized name
    ''' followed by the code page tag. It is used for the list rows and for the message boxes shown
    ''' on OK.
    ''' </summary>
    Private gastrLnggCodePageDes(20) As String

    ''' <summary>
    ''' Rebuilds every entry from lng_Gets, so the names follow whatever lng_Gets returns at the
    ''' moment of the call. LAYOUT calls it before GetLanguages, because GetLanguages copies these
    ''' strings into aulstMdata.
    ''' </summary>
    Private Sub SetupPageLnggCodePage()
        gastrLnggCodePageDes(LNGG.IT) = lng_Gets(IDS.Italiano) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.CR) = lng_Gets(IDS.Croato) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.DE) = lng_Gets(IDS.Tedesco) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.EN) = lng_Gets(IDS.Inglese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.ES) = lng_Gets(IDS.Spagnolo) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.FR) = lng_Gets(IDS.Francese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.GR) = lng_Gets(IDS.Greco) & " [CP 1253]"
        gastrLnggCodePageDes(LNGG.HU) = lng_Gets(IDS.Ungherese) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.NL) = lng_Gets(IDS.Olandese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.PL) = lng_Gets(IDS.Polacco) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.PR) = lng_Gets(IDS.linguaPR) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.RU) = lng_Gets(IDS.Russo) & " [CP 1251]"
        gastrLnggCodePageDes(LNGG.CZ) = lng_Gets(IDS.Ceco) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.SL) = lng_Gets(IDS.Sloveno) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.SW) = lng_Gets(IDS.Svedese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.FI) = lng_Gets(IDS.Finlandese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.NO) = lng_Gets(IDS.Norvegese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.DA) = lng_Gets(IDS.Danese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.TK) = lng_Gets(IDS.Turco) & " [CP 1254]"
        gastrLnggCodePageDes(LNGG.BG) = lng_Gets(IDS.Bulgaro) & " [CP 1251]"
        gastrLnggCodePageDes(LNGG.RO) = lng_Gets(IDS.Romeno) & " [CP 1250]"
    End Sub
    ''' <summary>
    ''' Builds the page controls. It lays out the title, Esc and OK through app_LayoutAndSetCtl,
    ''' creates the language list hidden and shows the bottom hint. It then adds the list and every
    ''' CTL control to fMain while layout is suspended.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim ctlid As Integer

        ' CTL.last - 1 is the highest control id, 2 with the three controls declared here.
        app_InitCtls(CTL.last - 1)

        ctlid = CTL.LBLTITLE
        gCtl.Ctl(ctlid).Text = lng_Gets(IDS.PrnTest_Select_Language_for_Printer_Test)
        app_LayoutAndSetCtl(ctlid, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        ctlid = CTL.BTNESC
        gCtl.Ctl(ctlid).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ctlid, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        ctlid = CTL.BTNOK
        gCtl.Ctl(ctlid).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ctlid, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        ' oggetti specifici della pagina
        lstM = New clsLstMobile
        ' The list stays hidden with no selection here. It becomes visible only in LAYOUT, and
        ' only when GetLanguages finds at least one language.
        With lstM
            .Standard = True
            .StandardTextAlignHor = StringAlignment.Center
            .StandardTextAlignVer = StringAlignment.Center
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Drawing.Font(gstrFontUsed, 12, FontStyle.Bold)
            .ForeColor = Color.Black
            .ColorBackSel = gColBackButton
            .Grid = True
            .HeightItem = 28
            .LeftTextItem = 1
            .Location = New System.Drawing.Point(16, 70)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New System.Drawing.Size(293, 120)
            .Text = ""
            .TopTextItem = 0
            .Visible = False
        End With

        fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
        fMain.lblMsgBottom.Visible = True

        ' Layout is suspended while all the controls are added, then resumed without forcing an
        ' immediate layout pass.
        fMain.SuspendLayout()

        fMain.Controls.Add(lstM)

        ' tutti i controlli add sul form e display true
        For ctlid = 0 To CTL.last - 1
            ' Each CTL control is made visible and added to fMain. The list is added separately
            ' above and stays hidden.
            gCtl.Ctl(ctlid).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(ctlid).ctl)
        Next

        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Entry point called by the application. intMode 1 restarts the page, 2 forces the state given
    ''' in intParam, 3 passes the CTL id of a pressed control in intParam, and 4 passes an event
    ''' code and its option. With the default 0, the current state runs once with no input.
    ''' intStsOld is kept only for the debug trace. idLnggOld holds the language that was current
    ''' when the page was laid out.
    ''' </summary>
    Sub wPrinterTest_Automa(Optional ByVal intMode As Integer = 0, _
                           Optional ByVal intParam As Integer = -1, _
                           Optional ByVal intOption As Integer = -1)
        Static intStsOld As Integer = -2
        Static idLnggOld As LNGG = CType(-1, LNGG)

        Dim blnExit, blnLoop As Boolean
        Dim appE As modApp.PAG

        Dim i As Integer
        Dim msgio As IOMSG
        Dim ioparam As Integer
        Dim j As Integer
        Dim idselect As LNGG

        ' Defaults for every call: appE starts as PAG.init, and i = -1 means no control was
        ' pressed on this call.
        appE = PAG.init
        i = -1
        msgio = CType(-1, IOMSG)
        ioparam = -1

        ' la prima volta inizializzo le variabili
        If intMode = 1 Then
            ' Mode 1 always starts over from init, whatever state a previous visit left behind.
            intSts = STS.init
        End If

        ' --- chiamta dopo cambio pagina --------------------------------------------------
        If intMode = 2 Then
            ' Mode 2 jumps straight to the state number given by the caller.
            intSts = CType(intParam, STS)
        End If

        ' - chiamata x reinput -----
        If intMode = 3 Then
            ' Mode 3: i becomes the pressed control, for example CTL.BTNESC (1) or CTL.BTNOK (2),
            ' and is handled by the input states below.
            i = intParam
        End If

        ' - chiamata a seguito evento -----
        If intMode = 4 Then
            ' The event code and its option are stored in msgio and ioparam. No state below reads
            ' them.
            msgio = CType(intParam, IOMSG)
            ioparam = intOption
        End If

        ' A state sets blnLoop to True when the next state must run in the same call. For example,
        ' a mode 1 call runs init, then LAYOUT, and stops in USERINPUT with blnLoop False to wait
        ' for a press.
        Do
            blnLoop = False
            ' Lets pending window messages run so that control changes repaint between steps.
            Application.DoEvents()

            ' debug
            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                Case STS.init ' ----------------------------------------------------------------------------

                    ' The form is handed to app_TogliControlli before this page lays out its own
                    ' controls. The loop then goes on to LAYOUT in the same call.
                    app_TogliControlli(fMain, False)

                    blnLoop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT ' ----------------------------------------------------------------------------
                    CtlSetup()

                    gblnOnChangePag = False
                    ' Must run before GetLanguages, which copies these descriptions into the list
                    ' rows.
                    SetupPageLnggCodePage()

                    ' The language in effect on entry is saved here, before anything changes it.
                    ' Every exit path, and the done state, puts gidLngg back to this value.
                    idLnggOld = gidLngg
                    ' On success, idselect holds the list row of the current language, or 0 when
                    ' it is not listed. That row is selected, passed to ItemVisible and focused.
                    ' With no language file found, an alarm is shown and the page leaves through
                    ' done in the same call.
                    If GetLanguages(idselect) Then
                        lstM.Visible = True
                        lstM.SelectedIndex = CInt(idselect)
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()
                        intSts = STS.USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")

                        blnLoop = True
                        intSts = STS.done
                        ' The page returned by app_GotoPag is kept in appE and only started later
                        ' by app_StartPag in the done state.
                        appE = app_GotoPag(gPagp)
                    End If

                Case STS.USERINPUT ' ----------------------------------------------------------------------------
                    ' Calls that carry no press leave the state unchanged and return, so the page
                    ' just waits.
                    If i > -1 Then
                        ' While a message box is showing, a press only closes it. The call returns
                        ' without acting on the button, so the user must press again.
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Sub
                        End If

                        Select Case i

                            Case CTL.BTNESC
                                blnLoop = True
                                intSts = STS.done
                                appE = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                ' verziono la lingua selezionata se cambiata
                                j = lstM.SelectedIndex
                                ' The selected list row indexes aulstMdata, whose intdat gives the
                                ' LNGG value of the chosen language.
                                idselect = CType(aulstMdata(j).intdat, LNGG)
                                Dim codepage As Byte

                                Call SetupPageLnggCodePage()

                                ' Picks the table that Stampa prints. The code page numbers match
                                ' the tags in gastrLnggCodePageDes. For example, LNGG.PL gives 45,
                                ' so the Code Page 1250 table is printed. Any language not listed
                                ' here falls to 16, the 1252 table.
                                Select Case idselect
                                    Case LNGG.BG, LNGG.RU
                                        codepage = 46
                                    Case LNGG.TK ' 1254
                                        codepage = 48
                                    Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO ' 1250
                                        codepage = 45
                                    Case LNGG.GR
                                        codepage = 47 ' 1253
                                    Case Else
                                        codepage = 16 ' 1252
                                End Select

                                ' idLnggPrn is the language in effect before this press. It can
                                ' differ from idLnggOld because gidLngg keeps the tested language
                                ' when the user continues with OK. For example, entry in IT and a
                                ' first test of PL leave gidLngg at PL. A second test of PL then
                                ' finds no change and skips reprogramming the printer.
                                Dim idLnggPrn As LNGG = gidLngg
                                ' gidLngg holds the chosen language for the whole test. The mPLUS2
                                ' path restores it right after printing. The other path restores
                                ' it on Esc, on a programming failure, or in done.
                                gidLngg = idselect

                                ' The buttons and hint are hidden while the test runs, so no press
                                ' can arrive mid-print. DoEvents lets the hiding repaint before
                                ' the message boxes.
                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                                gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                                fMain.lblMsgBottom.Visible = False
                                Application.DoEvents()

                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Printer_Test) & vbLf & lng_Gets(IDS.PrnTest_Selected_Language) & vbLf & gastrLnggCodePageDes(idselect), 2000, False, "")
                                ' A second notice is shown only when the tested language is not
                                ' the one in effect on entry.
                                If gidLngg <> idLnggOld Then
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Printer_Test) & vbLf & lng_Gets(IDS.PrnTest_System_Language_remains) & vbLf & gastrLnggCodePageDes(idLnggOld) & vbLf & lng_Gets(IDS.PrnTest_Please_go_in_setup_menu_to_change_it_permanently), 6000, False, "")
                                End If

                                ' With gPrinter_mPLUS2 set, the printer is always reprogrammed for
                                ' the chosen language. A failure only shows an alarm, and printing
                                ' still goes ahead.
                                If gPrinter_mPLUS2 Then
                                    ' verifico e cambio la lingua di stampa in stampante mPLUS2
                                    If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then
                                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                                    End If
                                Else
                                    ' verifico e cambio la lingua di stampa in stampante MiniPlus
                                    If gidLngg <> idLnggPrn Then
                                        ' On the other printer path, the printer is reprogrammed
                                        ' only when the language changed since the previous press.
                                        ' A nonzero result restores the entry language and leaves
                                        ' the page. Exit Select leaves the Select Case i block, so
                                        ' Stampa is not reached.
                                        If app_VerifyAndProgramPrinter() = 0 Then

                                        Else
                                            gidLngg = idLnggOld

                                            blnLoop = True
                                            intSts = STS.done
                                            appE = app_GotoPag(gPagp)

                                            Exit Select
                                        End If
                                    End If
                                End If

                                ' Queues and prints the sheet for the code page chosen above.
                                Stampa(codepage)

                                ' On the mPLUS2 path, the entry language is restored and the
                                ' printer is reprogrammed back right after printing. The state
                                ' stays USERINPUT, so another language can be tested at once.
                                If gPrinter_mPLUS2 Then
                                    gidLngg = idLnggOld
                                    ' verifico e cambio la lingua di stampa in stampante mPLUS2
                                    If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then
                                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                                    End If
                                    fMain.lblMsgBottom.Visible = True
                                Else
                                    ' On the other path, the printer keeps the tested language.
                                    ' The user is asked whether to continue or finish, and the
                                    ' next press is handled by USERINPUT_MiniPlus_Selected.
                                    ' blnLoop makes that state run now, but i is reset to -1
                                    ' first, so it only waits.
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Printer_Test) & vbLf & lng_Gets(IDS.PrnTest_Press_OK_to_continue_the_printer_test_or_Press_ESC_to_finish), -1, False, "")
                                    blnLoop = True
                                    intSts = STS.USERINPUT_MiniPlus_Selected
                                End If

                                ' Buttons come back on both paths, whatever the outcome of the
                                ' print.
                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                                gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                                Application.DoEvents()


                        End Select
                    End If

                ' Handles the press that follows a test print on the printer path without
                ' gPrinter_mPLUS2. Unlike USERINPUT, an open message box is closed and the same
                ' press is still acted on.
                Case STS.USERINPUT_MiniPlus_Selected ' ----------------------------------------------------------------------------
                    If i > -1 Then
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        End If

                        Select Case i

                            Case CTL.BTNESC
                                'ripristino la lingua utente precedente

                                If gidLngg <> idLnggOld Then
                                    ' Esc with a changed language hides the controls, restores the
                                    ' entry language and reprograms the printer back. A failure
                                    ' goes straight to done. Exit Select skips the lines that show
                                    ' the buttons again, since the page is leaving anyway.
                                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                                    fMain.lblMsgBottom.Visible = False
                                    Application.DoEvents()

                                    gidLngg = idLnggOld

                                    If app_VerifyAndProgramPrinter() = 0 Then
                                    Else

                                        blnLoop = True
                                        intSts = STS.done
                                        appE = app_GotoPag(gPagp)

                                        Exit Select
                                    End If
                                End If

                                ' Reached when nothing had to be restored or reprogramming
                                ' succeeded. Both cases end the page through done in the same
                                ' call.
                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                                gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                                Application.DoEvents()

                                blnLoop = True
                                intSts = STS.done
                                appE = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                ' OK returns to USERINPUT with the tested language still in
                                ' gidLngg. This is why the next OK compares against idLnggPrn
                                ' rather than idLnggOld.
                                fMain.lblMsgBottom.Visible = True

                                blnLoop = True
                                intSts = STS.USERINPUT
                        End Select
                    End If

                ' Final cleanup. It runs in the same call as the state that chose to leave, and it
                ' starts the page kept in appE.
                Case STS.done ' ----------------------------------------------------------------------------

                    ' Whatever was tested, the language in effect on entry is put back.
                    gidLngg = idLnggOld

                    ' The list is removed from the form before it is disposed. The CTL controls
                    ' are left to the application's own page handling.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    fMain.lblMsgBottom.Visible = False
                    blnLoop = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If

                    ' A progress bar still showing is closed with the same arguments the
                    ' application uses elsewhere for this page type.
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    ' -1 matches no Case, so later calls do nothing until a mode 1 call restarts
                    ' the page. intStsOld = -2 makes the next state always be traced.
                    intSts = CType(-1, STS)
                    intStsOld = -2

                    ' blnLoop was set to False above, so the loop ends after the next page is
                    ' started.
                    app_StartPag(gPag, -1, appE)
            End Select

            ' if blnLoop
            If blnLoop = False Then Exit Do

            i = -1

        Loop

    End Sub

    ''' <summary>
    ''' Fills the list with every language from LNGG.IT to LNGG.RO, in enum order, whose
    ''' "&lt;name&gt;.dll" file exists under App.strPath. It returns True when at least one row was
    ''' added. Through idselect it returns the row of the current gidLngg, or 0 when that language
    ''' is not listed. For the GMARKET.USA market, only the names US, CA and EU are admitted.
    ''' </summary>
    Private Function GetLanguages(ByRef idselect As LNGG) As Boolean
        Dim rit As Boolean = False

        Dim strPathLng As String
        Dim i As Integer

        ' Empties the list before the rows are rebuilt.
        lstM.ItemsClear()

        ' set di partenza
        idselect = LNGG.IT
        ' idselect ends up as a list row index cast to LNGG, not a language. The caller uses it as
        ' lstM.SelectedIndex.
        idselect = CType(0, LNGG)
        i = -1
        For lng As LNGG = LNGG.IT To LNGG.RO
            strPathLng = App.strPath & lng.ToString & ".dll"
            ' For example, if only the IT and DE files exist, in that enum order, and gidLngg is
            ' DE, the rows are 0 for IT and 1 for DE, and idselect becomes 1.
            If System.IO.File.Exists(strPathLng) Then
                If gidMarket = GMARKET.USA Then
                    If lng.ToString = "US" Or lng.ToString = "CA" Or lng.ToString = "EU" Then
                        i += 1
                        ' The array grows by one entry per row added, with ReDim Preserve keeping
                        ' the rows added so far.
                        ReDim Preserve aulstMdata(i)
                        rit = True
                        aulstMdata(i).des = gastrLnggCodePageDes(lng)
                        aulstMdata(i).intdat = CInt(lng)
                        ' The language is matched by comparing enum names as strings.
                        If lng.ToString = gidLngg.ToString Then
                            idselect = CType(i, LNGG)
                        End If
                    End If
                Else
                    i += 1
                    ReDim Preserve aulstMdata(i)
                    rit = True
                    aulstMdata(i).des = gastrLnggCodePageDes(lng)
                    aulstMdata(i).intdat = CInt(lng)
                    If lng.ToString = gidLngg.ToString Then
                        idselect = CType(i, LNGG)
                    End If
                End If


            End If
        Next

        ' The list receives the whole array in one call, so row indices match aulstMdata indices.
        lstM.ItemsAdd(aulstMdata)

        Return rit
    End Function
    ''' <summary>
    ''' Builds the test sheet by queuing lines with prn_AddLine, then sends them with prn_Print. The
    ''' comments mark prn_AddLine(128, "1") as a line feed. The sheet has a header, the printer
    ''' model, the code page heading, the languages it covers, then the table rows, each indented by
    ''' spc. A CodePage value with no Case prints only the header, the model and the final feed.
    ''' </summary>
    Private Sub Stampa(ByVal CodePage As Byte)
        Dim str As String
        Dim spc As String = "    "

        ' Four line feeds come before the header.
        prn_AddLine(128, "1")
        prn_AddLine(128, "1")
        prn_AddLine(128, "1")
        prn_AddLine(128, "1")    ' Line Feed
        ' intestazione
        prn_AddLine(3, lng_Gets(IDS.Printer_Test))
        prn_AddLine(128, "1")    ' Line Feed

        str = "Printer Model: "
        ' The model line depends only on gPrinter_mPLUS2.
        If gPrinter_mPLUS2 Then
            str = str & "mPLUS2"
        Else
            str = str & "MiniPLUS"
        End If
        prn_AddLine(8, str)
        prn_AddLine(128, "1")    ' Line Feed

        Select Case CodePage
            Case 16
                '---- Code Page 1252 ---- (Valid for languages AF (Afrikaans), DA (Danish), DE (German), EN (English), ES (Spanish), FI (Finnish), FR (French), IN (Indonesian) IT (Italian), MS (Malaysian), NL (Dutch), NO (Norwegian), PT (Portuguese), SV (Swedish)) 
                prn_AddLine(8, "Code Page 1252")
                ' Every table block follows the same layout: heading, language list, a line feed,
                ' then the table rows.
                prn_AddLine(16, "Valid for languages:")
                prn_AddLine(16, "AF (Afrikaans), DA (Danish), DE (German), EN (English), ES (Spanish), FI (Finnish), FR (French), IN (Indonesian) IT (Italian), MS (Malaysian), NL (Dutch), NO (Norwegian), PT (Portuguese), SV (Swedish)")
                prn_AddLine(128, "1")    ' Line Feed
                ' The first six rows in every block are the printable ASCII characters in rows of
                ' sixteen. The last row ends with a space in the place of the final character.
                str = " !""#$%&'()*+,-./"
                prn_AddLine(8, spc & str)
                str = "0123456789:;<=>?"
                prn_AddLine(8, spc & str)
                str = "@ABCDEFGHIJKLMNO"
                prn_AddLine(8, spc & str)
                str = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(8, spc & str)
                str = "`abcdefghijklmno"
                prn_AddLine(8, spc & str)
                str = "pqrstuvwxyz{|}~ "
                prn_AddLine(8, spc & str)
                ' The remaining rows hold the upper half of the code page, sixteen characters per
                ' row, given as Unicode code points through ChrW. Positions built with Chr(32)
                ' print as blanks.
                str = ChrW(&H20AC) & Chr(32) & ChrW(&H201A) & ChrW(&H192) & ChrW(&H201E) & ChrW(&H2026) & ChrW(&H2020) & ChrW(&H2021) & ChrW(&H2C6) & ChrW(&H2030) & ChrW(&H160) & ChrW(&H2039) & ChrW(&H152) & Chr(32) & ChrW(&H17D) & Chr(32)
                prn_AddLine(8, spc & str)
                str = Chr(32) & ChrW(&H2018) & ChrW(&H2019) & ChrW(&H22) & ChrW(&H22) & ChrW(&H2022) & ChrW(&H2013) & ChrW(&H2014) & ChrW(&H2DC) & ChrW(&H2122) & ChrW(&H161) & ChrW(&H203A) & ChrW(&H153) & Chr(&H20) & ChrW(&H17E) & ChrW(&H178)
                prn_AddLine(8, spc & str)
                str = Chr(&H20) & ChrW(&HA1) & ChrW(&HA2) & ChrW(&HA3) & ChrW(&HA4) & ChrW(&HA5) & ChrW(&HA6) & ChrW(&HA7) & ChrW(&HA8) & ChrW(&HA9) & ChrW(&HAA) & ChrW(&HAB) & ChrW(&HAC) & Chr(45) & ChrW(&HAE) & ChrW(&HAF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HB0) & ChrW(&HB1) & ChrW(&HB2) & ChrW(&HB3) & ChrW(&HB4) & ChrW(&HB5) & ChrW(&HB6) & ChrW(&HB7) & ChrW(&HB8) & ChrW(&HB9) & ChrW(&HBA) & ChrW(&HBB) & ChrW(&HBC) & ChrW(&HBD) & ChrW(&HBE) & ChrW(&HBF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HC0) & ChrW(&HC1) & ChrW(&HC2) & ChrW(&HC3) & ChrW(&HC4) & ChrW(&HC5) & ChrW(&HC6) & ChrW(&HC7) & ChrW(&HC8) & ChrW(&HC9) & ChrW(&HCA) & ChrW(&HCB) & ChrW(&HCC) & ChrW(&HCD) & ChrW(&HCE) & ChrW(&HCF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HD0) & ChrW(&HD1) & ChrW(&HD2) & ChrW(&HD3) & ChrW(&HD4) & ChrW(&HD5) & ChrW(&HD6) & ChrW(&HD7) & ChrW(&HD8) & ChrW(&HD9) & ChrW(&HDA) & ChrW(&HDB) & ChrW(&HDC) & ChrW(&HDD) & ChrW(&HDE) & ChrW(&HDF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HE0) & ChrW(&HE1) & ChrW(&HE2) & ChrW(&HE3) & ChrW(&HE4) & ChrW(&HE5) & ChrW(&HE6) & ChrW(&HE7) & ChrW(&HE8) & ChrW(&HE9) & ChrW(&HEA) & ChrW(&HEB) & ChrW(&HEC) & ChrW(&HED) & ChrW(&HEE) & ChrW(&HEF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HF0) & ChrW(&HF1) & ChrW(&HF2) & ChrW(&HF3) & ChrW(&HF4) & ChrW(&HF5) & ChrW(&HF6) & ChrW(&HF7) & ChrW(&HF8) & ChrW(&HF9) & ChrW(&HFA) & ChrW(&HFB) & ChrW(&HFC) & ChrW(&HFD) & ChrW(&HFE) & ChrW(&HFF)
                prn_AddLine(8, spc & str)

            Case 45
                '---- Code Page 1250 ---- (Valid for languages CS (Czech), HR (Croatian), HU (Hungarian),    PL (Polish), RO (Romanian), SK (Slovakian), SL (Slovenian), EN (English))
                prn_AddLine(8, "Code Page 1250")
                ' Code page 1250 block. The layout matches the 1252 block, and only the code
                ' points of the upper rows differ.
                prn_AddLine(16, "Valid for languages:")
                prn_AddLine(16, "CS (Czech), HR (Croatian), HU (Hungarian), PL (Polish), RO (Romanian), SK (Slovakian), SL (Slovenian), EN (English)")
                prn_AddLine(128, "1")    ' Line Feed
                str = " !""#$%&'()*+,-./"
                prn_AddLine(8, spc & str)
                str = "0123456789:;<=>?"
                prn_AddLine(8, spc & str)
                str = "@ABCDEFGHIJKLMNO"
                prn_AddLine(8, spc & str)
                str = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(8, spc & str)
                str = "`abcdefghijklmno"
                prn_AddLine(8, spc & str)
                str = "pqrstuvwxyz{|}~ "
                prn_AddLine(8, spc & str)
                ' Positions without a character in this table are filled with Chr(32) so that each
                ' row stays sixteen wide.
                str = ChrW(&H20AC) & Chr(32) & ChrW(&H201A) & Chr(32) & ChrW(&H201E) & ChrW(&H2026) & ChrW(&H2020) & ChrW(&H2021) & Chr(32) & ChrW(&H2030) & ChrW(&H160) & ChrW(&H2039) & ChrW(&H15A) & ChrW(&H164) & ChrW(&H17D) & ChrW(&H179)
                prn_AddLine(8, spc & str)
                str = Chr(32) & Chr(39) & ChrW(&H2019) & ChrW(&H22) & ChrW(&H22) & ChrW(&H2022) & ChrW(&H2013) & ChrW(&H2014) & Chr(32) & ChrW(&H2122) & ChrW(&H161) & ChrW(&H203A) & ChrW(&H15B) & ChrW(&H165) & ChrW(&H17E) & ChrW(&H17A)
                prn_AddLine(8, spc & str)
                str = Chr(32) & ChrW(&H2C7) & ChrW(&H2D8) & ChrW(&H141) & ChrW(&HA4) & ChrW(&H104) & ChrW(&HA6) & ChrW(&HA7) & ChrW(&HA8) & ChrW(&HA9) & ChrW(&H15E) & ChrW(&HAB) & ChrW(&HAC) & Chr(32) & ChrW(&HAE) & ChrW(&H17B)
                prn_AddLine(8, spc & str)
                str = ChrW(&HB0) & ChrW(&HB1) & ChrW(&H2DB) & ChrW(&H142) & ChrW(&HB4) & ChrW(&HB5) & ChrW(&HB6) & ChrW(&HB7) & ChrW(&HB8) & ChrW(&H105) & ChrW(&H15F) & ChrW(&HBB) & ChrW(&H13D) & ChrW(&H2DD) & ChrW(&H13E) & ChrW(&H17C)
                prn_AddLine(8, spc & str)
                str = ChrW(&H154) & ChrW(&HC1) & ChrW(&HC2) & ChrW(&H102) & ChrW(&HC4) & ChrW(&H139) & ChrW(&H106) & ChrW(&HC7) & ChrW(&H10C) & ChrW(&HC9) & ChrW(&H118) & ChrW(&HCB) & ChrW(&H11A) & ChrW(&HCD) & ChrW(&HCE) & ChrW(&H10E)
                prn_AddLine(8, spc & str)
                str = ChrW(&H110) & ChrW(&H143) & ChrW(&H147) & ChrW(&HD3) & ChrW(&HD4) & ChrW(&H150) & ChrW(&HD6) & ChrW(&HD7) & ChrW(&H158) & ChrW(&H16E) & ChrW(&HDA) & ChrW(&H170) & ChrW(&HDC) & ChrW(&HDD) & ChrW(&H162) & ChrW(&HDF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H155) & ChrW(&HE1) & ChrW(&HE2) & ChrW(&H103) & ChrW(&HE4) & ChrW(&H13A) & ChrW(&H107) & ChrW(&HE7) & ChrW(&H10D) & ChrW(&HE9) & ChrW(&H119) & ChrW(&HEB) & ChrW(&H11B) & ChrW(&HED) & ChrW(&HEE) & ChrW(&H10F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H111) & ChrW(&H144) & ChrW(&H148) & ChrW(&HF3) & ChrW(&HF4) & ChrW(&H151) & ChrW(&HF6) & ChrW(&HF7) & ChrW(&H159) & ChrW(&H16F) & ChrW(&HFA) & ChrW(&H171) & ChrW(&HFC) & ChrW(&HFD) & ChrW(&H163) & ChrW(&H2D9)
                prn_AddLine(8, spc & str)

            Case 46
                '---- Code Page 1251 ---- (Valid for languages BG (Bulgarian), RU (Russian),    UK (Ukrainian), EN (English))
                prn_AddLine(8, "Code Page 1251")
                ' Code page 1251 block, with the same row layout.
                prn_AddLine(16, "Valid for languages:")
                prn_AddLine(16, "BG (Bulgarian), RU (Russian), UK (Ukrainian), EN (English)")
                prn_AddLine(128, "1")    ' Line Feed
                str = " !""#$%&'()*+,-./"
                prn_AddLine(8, spc & str)
                str = "0123456789:;<=>?"
                prn_AddLine(8, spc & str)
                str = "@ABCDEFGHIJKLMNO"
                prn_AddLine(8, spc & str)
                str = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(8, spc & str)
                str = "`abcdefghijklmno"
                prn_AddLine(8, spc & str)
                str = "pqrstuvwxyz{|}~ "
                prn_AddLine(8, spc & str)
                str = ChrW(&H402) & ChrW(&H403) & ChrW(&H201A) & ChrW(&H453) & ChrW(&H201E) & ChrW(&H2026) & ChrW(&H2020) & ChrW(&H2021) & ChrW(&H20AC) & ChrW(&H2030) & ChrW(&H409) & ChrW(&H2039) & ChrW(&H40A) & ChrW(&H40C) & ChrW(&H40B) & ChrW(&H40F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H452) & Chr(39) & ChrW(&H2019) & Chr(34) & Chr(34) & ChrW(&H2022) & ChrW(&H2013) & ChrW(&H2014) & Chr(32) & ChrW(&H2122) & ChrW(&H459) & ChrW(&H203A) & ChrW(&H45A) & ChrW(&H45C) & ChrW(&H45B) & ChrW(&H45F)
                prn_AddLine(8, spc & str)
                str = Chr(32) & ChrW(&H40E) & ChrW(&H45E) & ChrW(&H408) & ChrW(&HA4) & ChrW(&H490) & ChrW(&HA6) & ChrW(&HA7) & ChrW(&H401) & ChrW(&HA9) & ChrW(&H404) & ChrW(&HAB) & ChrW(&HAC) & Chr(32) & ChrW(&HAE) & ChrW(&H407)
                prn_AddLine(8, spc & str)
                str = ChrW(&HB0) & ChrW(&HB1) & ChrW(&H406) & ChrW(&H456) & ChrW(&H491) & ChrW(&HB5) & ChrW(&HB6) & ChrW(&HB7) & ChrW(&H451) & ChrW(&H2116) & ChrW(&H454) & ChrW(&HBB) & ChrW(&H458) & ChrW(&H405) & ChrW(&H455) & ChrW(&H457)
                prn_AddLine(8, spc & str)
                str = ChrW(&H410) & ChrW(&H411) & ChrW(&H412) & ChrW(&H413) & ChrW(&H414) & ChrW(&H415) & ChrW(&H416) & ChrW(&H417) & ChrW(&H418) & ChrW(&H419) & ChrW(&H41A) & ChrW(&H41B) & ChrW(&H41C) & ChrW(&H41D) & ChrW(&H41E) & ChrW(&H41F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H420) & ChrW(&H421) & ChrW(&H422) & ChrW(&H423) & ChrW(&H424) & ChrW(&H425) & ChrW(&H426) & ChrW(&H427) & ChrW(&H428) & ChrW(&H429) & ChrW(&H42A) & ChrW(&H42B) & ChrW(&H42C) & ChrW(&H42D) & ChrW(&H42E) & ChrW(&H42F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H430) & ChrW(&H431) & ChrW(&H432) & ChrW(&H433) & ChrW(&H434) & ChrW(&H435) & ChrW(&H436) & ChrW(&H437) & ChrW(&H438) & ChrW(&H439) & ChrW(&H43A) & ChrW(&H43B) & ChrW(&H43C) & ChrW(&H43D) & ChrW(&H43E) & ChrW(&H43F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H440) & ChrW(&H441) & ChrW(&H442) & ChrW(&H443) & ChrW(&H444) & ChrW(&H445) & ChrW(&H446) & ChrW(&H447) & ChrW(&H448) & ChrW(&H449) & ChrW(&H44A) & ChrW(&H44B) & ChrW(&H44C) & ChrW(&H44D) & ChrW(&H44E) & ChrW(&H44F)
                prn_AddLine(8, spc & str)

            Case 47
                '---- Code Page 1253 ---- (Valid for languages EL (Greek), EN (English))
                prn_AddLine(8, "Code Page 1253")
                ' Code page 1253 block. Several positions in the first two upper rows are spaces,
                ' keeping the rows sixteen wide.
                prn_AddLine(16, "Valid for languages:")
                prn_AddLine(16, "EL (Greek), EN (English)")
                prn_AddLine(128, "1")    ' Line Feed
                str = " !""#$%&'()*+,-./"
                prn_AddLine(8, spc & str)
                str = "0123456789:;<=>?"
                prn_AddLine(8, spc & str)
                str = "@ABCDEFGHIJKLMNO"
                prn_AddLine(8, spc & str)
                str = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(8, spc & str)
                str = "`abcdefghijklmno"
                prn_AddLine(8, spc & str)
                str = "pqrstuvwxyz{|}~ "
                prn_AddLine(8, spc & str)
                str = ChrW(&H20AC) & Chr(32) & ChrW(&H201A) & ChrW(&H192) & ChrW(&H201E) & ChrW(&H2026) & ChrW(&H2020) & ChrW(&H2021) & Chr(32) & ChrW(&H2030) & Chr(32) & ChrW(&H2039) & Chr(32) & Chr(32) & Chr(32) & Chr(32)
                prn_AddLine(8, spc & str)
                str = Chr(32) & Chr(39) & ChrW(&H2019) & ChrW(&H22) & ChrW(&H22) & ChrW(&H2022) & ChrW(&H2013) & ChrW(&H2014) & Chr(32) & ChrW(&H2122) & Chr(32) & ChrW(&H203A) & Chr(32) & Chr(32) & Chr(32) & Chr(32)
                prn_AddLine(8, spc & str)
                str = Chr(32) & ChrW(&H385) & ChrW(&H386) & ChrW(&HA3) & ChrW(&HA4) & ChrW(&HA5) & ChrW(&HA6) & ChrW(&HA7) & ChrW(&HA8) & ChrW(&HA9) & Chr(32) & ChrW(&HAB) & ChrW(&HAC) & ChrW(&HAD) & ChrW(&HAE) & ChrW(&H2015)
                prn_AddLine(8, spc & str)
                str = ChrW(&HB0) & ChrW(&HB1) & ChrW(&HB2) & ChrW(&HB3) & ChrW(&H384) & ChrW(&HB5) & ChrW(&HB6) & ChrW(&HB7) & ChrW(&H388) & ChrW(&H389) & ChrW(&H38A) & ChrW(&HBB) & ChrW(&H38C) & ChrW(&HBD) & ChrW(&H38E) & ChrW(&H38F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H390) & ChrW(&H391) & ChrW(&H392) & ChrW(&H393) & ChrW(&H394) & ChrW(&H395) & ChrW(&H396) & ChrW(&H397) & ChrW(&H398) & ChrW(&H399) & ChrW(&H39A) & ChrW(&H39B) & ChrW(&H39C) & ChrW(&H39D) & ChrW(&H39E) & ChrW(&H39F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H3A0) & ChrW(&H3A1) & Chr(32) & ChrW(&H3A3) & ChrW(&H3A4) & ChrW(&H3A5) & ChrW(&H3A6) & ChrW(&H3A7) & ChrW(&H3A8) & ChrW(&H3A9) & ChrW(&H3AA) & ChrW(&H3AB) & ChrW(&H3AC) & ChrW(&H3AD) & ChrW(&H3AE) & ChrW(&H3AF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H3B0) & ChrW(&H3B1) & ChrW(&H3B2) & ChrW(&H3B3) & ChrW(&H3B4) & ChrW(&H3B5) & ChrW(&H3B6) & ChrW(&H3B7) & ChrW(&H3B8) & ChrW(&H3B9) & ChrW(&H3BA) & ChrW(&H3BB) & ChrW(&H3BC) & ChrW(&H3BD) & ChrW(&H3BE) & ChrW(&H3BF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H3C0) & ChrW(&H3C1) & ChrW(&H3C2) & ChrW(&H3C3) & ChrW(&H3C4) & ChrW(&H3C5) & ChrW(&H3C6) & ChrW(&H3C7) & ChrW(&H3C8) & ChrW(&H3C9) & ChrW(&H3CA) & ChrW(&H3CB) & ChrW(&H3CC) & ChrW(&H3CD) & ChrW(&H3CE) & Chr(32)
                prn_AddLine(8, spc & str)

            Case 48
                '---- Code Page 1254 ---- (Valid for languages TR (Turkish), EN (English))
                prn_AddLine(8, "Code Page 1254")
                ' Code page 1254 block, with the same six ASCII rows followed by the upper rows.
                prn_AddLine(16, "Valid for languages:")
                prn_AddLine(16, "TR (Turkish), EN (English)")
                prn_AddLine(128, "1")    ' Line Feed
                str = " !""#$%&'()*+,-./"
                prn_AddLine(8, spc & str)
                str = "0123456789:;<=>?"
                prn_AddLine(8, spc & str)
                str = "@ABCDEFGHIJKLMNO"
                prn_AddLine(8, spc & str)
                str = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(8, spc & str)
                str = "`abcdefghijklmno"
                prn_AddLine(8, spc & str)
                str = "pqrstuvwxyz{|}~ "
                prn_AddLine(8, spc & str)
                str = ChrW(&H20AC) & Chr(32) & ChrW(&H201A) & Chr(32) & ChrW(&H201E) & ChrW(&H2026) & ChrW(&H2020) & ChrW(&H2021) & Chr(32) & ChrW(&H2030) & ChrW(&H160) & ChrW(&H2039) & ChrW(&H152) & Chr(32) & Chr(32) & Chr(32)
                prn_AddLine(8, spc & str)
                str = Chr(32) & Chr(39) & ChrW(&H2019) & ChrW(&H22) & ChrW(&H22) & ChrW(&H2022) & ChrW(&H2013) & ChrW(&H2014) & Chr(32) & ChrW(&H2122) & ChrW(&H161) & ChrW(&H203A) & ChrW(&H153) & Chr(32) & Chr(32) & ChrW(&H178)
                prn_AddLine(8, spc & str)
                str = Chr(32) & ChrW(&HA1) & ChrW(&HA2) & ChrW(&HA3) & ChrW(&HA4) & ChrW(&HA5) & ChrW(&HA6) & ChrW(&HA7) & ChrW(&HA8) & ChrW(&HA9) & ChrW(&HAA) & ChrW(&HAB) & ChrW(&HAC) & Chr(32) & ChrW(&HAE) & ChrW(&HAF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HB0) & ChrW(&HB1) & ChrW(&HB2) & ChrW(&HB3) & ChrW(&HB4) & ChrW(&HB5) & ChrW(&HB6) & ChrW(&HB7) & ChrW(&HB8) & ChrW(&HB9) & ChrW(&HBA) & ChrW(&HBB) & ChrW(&HBC) & ChrW(&HBD) & ChrW(&HBE) & ChrW(&HBF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HC0) & ChrW(&HC1) & ChrW(&HC2) & ChrW(&HC3) & ChrW(&HC4) & ChrW(&HC5) & ChrW(&HC6) & ChrW(&HC7) & ChrW(&HC8) & ChrW(&HC9) & ChrW(&HCA) & ChrW(&HCB) & ChrW(&HCC) & ChrW(&HCD) & ChrW(&HCE) & ChrW(&HCF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11E) & ChrW(&HD1) & ChrW(&HD2) & ChrW(&HD3) & ChrW(&HD4) & ChrW(&HD5) & ChrW(&HD6) & ChrW(&HD7) & ChrW(&HD8) & ChrW(&HD9) & ChrW(&HDA) & ChrW(&HDB) & ChrW(&HDC) & ChrW(&H130) & ChrW(&H15E) & ChrW(&HDF)
                prn_AddLine(8, spc & str)
                str = ChrW(&HE0) & ChrW(&HE1) & ChrW(&HE2) & ChrW(&HE3) & ChrW(&HE4) & ChrW(&HE5) & ChrW(&HE6) & ChrW(&HE7) & ChrW(&HE8) & ChrW(&HE9) & ChrW(&HEA) & ChrW(&HEB) & ChrW(&HEC) & ChrW(&HED) & ChrW(&HEE) & ChrW(&HEF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11F) & ChrW(&HF1) & ChrW(&HF2) & ChrW(&HF3) & ChrW(&HF4) & ChrW(&HF5) & ChrW(&HF6) & ChrW(&HF7) & ChrW(&HF8) & ChrW(&HF9) & ChrW(&HFA) & ChrW(&HFB) & ChrW(&HFC) & ChrW(&H131) & ChrW(&H15F) & ChrW(&HFF)
                prn_AddLine(8, spc & str)

            Case 101
                '---- Code Page 949 ---- (Valid for languages KO (Korean), EN (English))
                prn_AddLine(8, "Code Page 949")
                ' Code page 949 block. It has the same ASCII rows, then one mixed row printed
                ' twice and runs of consecutive code points.
                prn_AddLine(16, "Valid for languages:")
                prn_AddLine(16, "KO (Korean), EN (English)")
                prn_AddLine(128, "1")    ' Line Feed
                str = " !""#$%&'()*+,-./"
                prn_AddLine(8, spc & str)
                str = "0123456789:;<=>?"
                prn_AddLine(8, spc & str)
                str = "@ABCDEFGHIJKLMNO"
                prn_AddLine(8, spc & str)
                str = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(8, spc & str)
                str = "`abcdefghijklmno"
                prn_AddLine(8, spc & str)
                str = "pqrstuvwxyz{|}~ "
                prn_AddLine(8, spc & str)
                ' This row is printed once as built. It is then printed again after the byte
                ' conversion below.
                str = ChrW(&H3142) & ChrW(&H3148) & ChrW(&H3137) & ChrW(&H3131) & ChrW(&H3145) & ChrW(&H315B) & ChrW(&H3155) & ChrW(&H3151) & ChrW(&H3150) & ChrW(&H3154) & Chr(91) & Chr(123) & Chr(93) & Chr(125)
                prn_AddLine(8, spc & str)

                Dim bytes As Byte()
                Dim srcEnc As Encoding = Encoding.Unicode
                Dim destEnc As Encoding = Encoding.GetEncoding("ks_c_5601-1987")
                ' str is turned into UTF-16 bytes, then Encoding.Convert rewrites them into the
                ' ks_c_5601-1987 encoding.
                bytes = Encoding.Unicode.GetBytes(str)
                ' convert from Unicode to Korean
                bytes = Encoding.Convert(srcEnc, destEnc, bytes)
                str = ""
                ' The converted bytes are decoded with Encoding.Default, the system ANSI code
                ' page. The printed string therefore carries those encoded bytes reread as system
                ' characters, not the original Unicode text.
                str = Encoding.Default.GetString(bytes, _
                 0, bytes.Length)
                prn_AddLine(8, spc & str)

                ' Each row lists consecutive code points starting at &H1110, sixteen per row. Rows
                ' are shorter where a run stops early.
                str = ChrW(&H1110) & ChrW(&H1111) & ChrW(&H1112) & ChrW(&H1113) & ChrW(&H1114) & ChrW(&H1115) & ChrW(&H1116) & ChrW(&H1117) & ChrW(&H1118) & ChrW(&H1119) & ChrW(&H111A) & ChrW(&H111B) & ChrW(&H111C) & ChrW(&H111D) & ChrW(&H111E) & ChrW(&H111F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1120) & ChrW(&H1121) & ChrW(&H1122) & ChrW(&H1123) & ChrW(&H1124) & ChrW(&H1125) & ChrW(&H1126) & ChrW(&H1127) & ChrW(&H1128) & ChrW(&H1129) & ChrW(&H112A) & ChrW(&H112B) & ChrW(&H112C) & ChrW(&H112D) & ChrW(&H112E) & ChrW(&H112F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1130) & ChrW(&H1131) & ChrW(&H1132) & ChrW(&H1133) & ChrW(&H1134) & ChrW(&H1135) & ChrW(&H1136) & ChrW(&H1137) & ChrW(&H1138) & ChrW(&H1139) & ChrW(&H113A) & ChrW(&H113B) & ChrW(&H113C) & ChrW(&H113D) & ChrW(&H113E) & ChrW(&H113F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1140) & ChrW(&H1141) & ChrW(&H1142) & ChrW(&H1143) & ChrW(&H1144) & ChrW(&H1145) & ChrW(&H1146) & ChrW(&H1147) & ChrW(&H1148) & ChrW(&H1149) & ChrW(&H114A) & ChrW(&H114B) & ChrW(&H114C) & ChrW(&H114D) & ChrW(&H114E) & ChrW(&H114F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1150) & ChrW(&H1151) & ChrW(&H1152) & ChrW(&H1153) & ChrW(&H1154) & ChrW(&H1155) & ChrW(&H1156) & ChrW(&H1157) & ChrW(&H1158) & ChrW(&H1159)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1161) & ChrW(&H1162) & ChrW(&H1163) & ChrW(&H1164) & ChrW(&H1165) & ChrW(&H1166) & ChrW(&H1167) & ChrW(&H1168) & ChrW(&H1169) & ChrW(&H116A) & ChrW(&H116B) & ChrW(&H116C) & ChrW(&H116D) & ChrW(&H116E) & ChrW(&H116F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1170) & ChrW(&H1171) & ChrW(&H1172) & ChrW(&H1173) & ChrW(&H1174) & ChrW(&H1175) & ChrW(&H1176) & ChrW(&H1177) & ChrW(&H1178) & ChrW(&H1179) & ChrW(&H117A) & ChrW(&H117B) & ChrW(&H117C) & ChrW(&H117D) & ChrW(&H117E) & ChrW(&H117F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1180) & ChrW(&H1181) & ChrW(&H1182) & ChrW(&H1183) & ChrW(&H1184) & ChrW(&H1185) & ChrW(&H1186) & ChrW(&H1187) & ChrW(&H1188) & ChrW(&H1189) & ChrW(&H118A) & ChrW(&H118B) & ChrW(&H118C) & ChrW(&H118D) & ChrW(&H118E) & ChrW(&H118F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H1190) & ChrW(&H1191) & ChrW(&H1192) & ChrW(&H1193) & ChrW(&H1194) & ChrW(&H1195) & ChrW(&H1196) & ChrW(&H1197) & ChrW(&H1198) & ChrW(&H1199) & ChrW(&H119A) & ChrW(&H119B) & ChrW(&H119C) & ChrW(&H119D) & ChrW(&H119E) & ChrW(&H119F)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11A0) & ChrW(&H11A1) & ChrW(&H11A2) & ChrW(&H11A8) & ChrW(&H11A9) & ChrW(&H11AA) & ChrW(&H11AB) & ChrW(&H11AC) & ChrW(&H11AD) & ChrW(&H11AE) & ChrW(&H11AF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11B0) & ChrW(&H11B1) & ChrW(&H11B2) & ChrW(&H11B3) & ChrW(&H11B4) & ChrW(&H11B5) & ChrW(&H11B6) & ChrW(&H11B7) & ChrW(&H11B8) & ChrW(&H11B9) & ChrW(&H11BA) & ChrW(&H11BB) & ChrW(&H11BC) & ChrW(&H11BD) & ChrW(&H11BE) & ChrW(&H11BF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11C0) & ChrW(&H11C1) & ChrW(&H11C2) & ChrW(&H11C3) & ChrW(&H11C4) & ChrW(&H11C5) & ChrW(&H11C6) & ChrW(&H11C7) & ChrW(&H11C8) & ChrW(&H11C9) & ChrW(&H11CA) & ChrW(&H11CB) & ChrW(&H11CC) & ChrW(&H11CD) & ChrW(&H11CE) & ChrW(&H11CF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11D0) & ChrW(&H11D1) & ChrW(&H11D2) & ChrW(&H11D3) & ChrW(&H11D4) & ChrW(&H11D5) & ChrW(&H11D6) & ChrW(&H11D7) & ChrW(&H11D8) & ChrW(&H11D9) & ChrW(&H11DA) & ChrW(&H11DB) & ChrW(&H11DC) & ChrW(&H11DD) & ChrW(&H11DE) & ChrW(&H11DF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11E0) & ChrW(&H11E1) & ChrW(&H11E2) & ChrW(&H11E3) & ChrW(&H11E4) & ChrW(&H11E5) & ChrW(&H11E6) & ChrW(&H11E7) & ChrW(&H11E8) & ChrW(&H11E9) & ChrW(&H11EA) & ChrW(&H11EB) & ChrW(&H11EC) & ChrW(&H11ED) & ChrW(&H11EE) & ChrW(&H11EF)
                prn_AddLine(8, spc & str)
                str = ChrW(&H11F0) & ChrW(&H11F1) & ChrW(&H11F2) & ChrW(&H11F3) & ChrW(&H11F4) & ChrW(&H11F5) & ChrW(&H11F6) & ChrW(&H11F7) & ChrW(&H11F8) & ChrW(&H11F9)
                prn_AddLine(8, spc & str)

        End Select

        ' One final line feed ends every sheet, whichever table was printed.
        prn_AddLine(128, "1")    ' Line Feed

        ' Sends everything queued by the prn_AddLine calls above to the printer.
        prn_Print()
    End Sub

End Module
