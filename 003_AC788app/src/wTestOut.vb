' Runs an output test page through wTestOut_Automa, a state routine that the caller re-enters with
' a mode: 1 restarts, 2 forces a state, and 3 delivers the index of a pressed control. Each call
' runs states in a loop until a state leaves the continue flag off. On entry the form's controls
' are removed. CtlSetup then builds the title, the ESC and OK buttons and a list control, and
' Setup_IoDig fills the list with twenty entries, all at 0, with the first one selected. OK flips
' the selected entry between 0 and 1 and passes the new value on through io_IoUtility. ESC returns
' the IO layer to idle and leads to cleanup, which removes and disposes the list and starts the
' page returned by app_GotoPag. The list, its data array and the state are module-level and shared
' by all three routines, so CtlSetup must run before Setup_IoDig uses the list.
Option Explicit On


Imports System.Drawing
Imports System.Math

Module wTestOut
    ''' <summary>
    ''' init clears the form and LAYOUT builds the page and starts the service procedure. USERINPUT
    ''' reacts to ESC and OK, and done tears the page down. Any other value, such as the -1 set
    ''' after done, falls to Case Else and does nothing.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    Dim intSts As STS

    ''' <summary>
    ''' These are indices into gCtl.Ctl, and last is only a count marker, so CTL.last - 1 = 2 is the
    ''' highest real index used by app_InitCtls and by the add loop.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    Dim lstM As clsLstMobile
    ''' <summary>
    ''' Holds one element per list row and is rebuilt by Setup_IoDig. The OK handler indexes it by
    ''' the list's selected index, so it must stay aligned with the rows added to lstM.
    ''' </summary>
    Dim aulstMdata() As UDT_LSTCOLITEM
    Const LAY_SPUNTAW As Integer = 20
    Const LAY_SPUNTAX As Integer = 10
    ''' <summary>
    ''' Worked value: 210 - 5 * (20 + 10) = 60. Constants may refer to ones declared further down.
    ''' </summary>
    Const LAY_MENUYBASE As Integer = LAY_MENUYBOTTOM - 5 * (LAY_MENUHCTL + LAY_SPUNTAX)
    Const LAY_MENUYBOTTOM As Integer = 210
    Const LAY_MENUNUMxCOL As Integer = 5
    Const LAY_MENUHCTL As Integer = 20
    Const LAY_MENUWCTL As Integer = 50
    Const LAY_MENUXCTL As Integer = 30
    Const LAY_MENUXPIC As Integer = 5
    Const LAY_MENUHPIC As Integer = 20
    Const LAY_MENUWPIC As Integer = 20
    Dim y0, y1, h0, h1, w As Integer
    Dim l0, t0, w0 As Integer
    Dim str As String
    ''' <summary>
    ''' Holds the selected row, set to 0 by Setup_IoDig and to lstM.SelectedIndex when OK is
    ''' pressed.
    ''' </summary>
    Dim idIodig As IODIG

    Private Function CtlSetup() As Integer
        ' *******************************************************
        ' SUMMARY:  RETURN CTL NUMBER OR RELEVANT FUNCTION/SUB
        ' *******************************************************
        Dim i As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' With these constants, h1 = (210 - 60) \ 5 = 30, using integer division.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0
        'LAYOUT PORTRAIT

        'RESET E INIZIALIZZ. CONTROLLI VISIBILI
        app_InitCtls(CTL.last - 1)

        ' *******************************************************
        ' LBL TITOLO
        ' *******************************************************
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_uscite)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        ' *******************************************************
        ' BTN ESC
        ' *******************************************************
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        ' *******************************************************
        ' BTN OK
        ' *******************************************************
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)


        'DEFINISCO L'OGGETTO CHE POI AGGIUNGO AL FORM
        lstM = New clsLstMobile
        ' The list is created anew on every LAYOUT pass and disposed in the done state, so each
        ' visit to the page gets a fresh control.
        lstM.Triplo = True : lstM.BackColor = Color.White : lstM.ColFrame = Color.Black
        lstM.Font = New Font("Arial", 12, FontStyle.Bold)
        lstM.FontMini = New Font("Courier New", 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black : lstM.ForecolorMini = Color.Green : lstM.Grid = True : lstM.HeightItem = 26 : lstM.LeftTextItem = 1
        lstM.Location = New Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 260
        ' Depends on Size being set above: 310 - 260 = 50, so the second part takes the rest of
        ' the width.
        lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font("Courier New", 8, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Stays hidden until the LAYOUT state has filled it and selected a row.
        lstM.Visible = False

        ' Layout is suspended before the list is added and resumed only after the loop has added
        ' the other controls, so the form lays out once.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)

        'AGGIUNGO I CONTROLLI AL FORM
        With fMain
            'SUSPEND E RESUME PER EVITARE TEMPI MORTI DI LAYOUT
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next
            .ResumeLayout(False)
        End With
    End Function

    ''' <summary>
    ''' Mode 1 restarts at init, mode 2 forces the state given in intParam, and mode 3 passes a
    ''' pressed control index in intParam. Mode 0 just runs the current state.
    ''' </summary>
    Sub wTestOut_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' *******************************************************
        ' SUMMARY: AUTOMA A STATI FINITI
        ' *******************************************************
        Static intSts_EV_Last As Integer = -2
        Dim blnEvOn As Boolean

        ' ************************
        ' variabili IO
        ' ************************
        Dim pagpX As PAG = PAG.init
        Dim intIoProcIdX As Integer = -1
        Dim intIoMsgX As IOMSG = -1
        Dim intIoMsg_OptA As Integer = -1
        ' ************************

        '
        ' IO
        '
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = CType(intParam, STS)
        If intMode = 3 Then intIoProcIdX = intParam
        If intMode = 4 Then intIoMsgX = CType(intParam, IOMSG) : intIoMsg_OptA = intOption

        '
        ' LOOP EVENTI
        '
        Do
            ' The loop repeats only when a state sets blnEvOn, which lets init fall through to
            ' LAYOUT and ESC through to done within one call.
            blnEvOn = False
            Application.DoEvents()

            If intSts <> intSts_EV_Last Then
                intSts_EV_Last = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
                '**************************************************************************
                '   INIZIALIZZAZIONI
                '**************************************************************************
                ' =======================================================================
                ' seq. INIT
                ' =======================================================================
            Case STS.init

                app_TogliControlli(fMain, False)
                blnEvOn = True
                intSts = STS.LAYOUT

                ' *******************************************************************
                ' LAYOUT
                ' *******************************************************************
            Case STS.LAYOUT
                '
                ' LABEL TITOLO
                ' LIST BOX USCITE
                '
                Call CtlSetup()

                gblnOnChangePag = False

                intSts = STS.USERINPUT

                Call Setup_IoDig(idIodig)
                ' idIodig is 0 after Setup_IoDig, so the first row is selected and scrolled into
                ' view.
                lstM.SelectedIndex = idIodig
                Call lstM.ItemVisible(lstM.SelectedIndex)

                lstM.Visible = True
                lstM.Focus()

                ' LAYOUT leaves blnEvOn False, so the call ends here and the page waits for a
                ' control index through mode 3.
                io_GoProcedure(IOPROC.SERVICE, 0)                    'attivare sequenza prefissata <<mod. Sept-2015>>

            Case STS.USERINPUT
                If intIoProcIdX > -1 Then
                    Select Case intIoProcIdX
                        Case CTL.BTNESC
                            io_GoProcedure(IOPROC.IDLE, 0)                            'attivare sequenza prefissata <<mod.Sept-2015>>
                            blnEvOn = True
                            intSts = STS.done
                            pagpX = app_GotoPag(gPagp)
                        Case CTL.BTNOK
                            ' -------------------------------------------------
                            idIodig = lstM.SelectedIndex

                            ' Subtracting from 1 flips 0 to 1 and 1 to 0, and the row is then
                            ' redrawn with the new value.
                            aulstMdata(idIodig).intdat = 1 - aulstMdata(idIodig).intdat : lstM.ItemTriploModify(idIodig, CStr(aulstMdata(idIodig).intdat), aulstMdata(idIodig).itemtype, "", "")

                            ' Passes the row index and its new 0 or 1 value on.
                            io_IoUtility(IOUTILITY.U15_dig, "", idIodig, aulstMdata(idIodig).intdat, -1)


                    End Select
                End If

                '**************************************************************************
                '   CLEANUP
                '**************************************************************************
                ' ------------------------------------------------------dal 17 maggio
            Case STS.done
                ' Removed from the form before disposal, because the next LAYOUT pass creates a
                ' new list.
                fMain.Controls.Remove(lstM)
                lstM.Dispose()

                blnEvOn = False

                'GESTIONE MSG E PROGRESS BAR
                If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                ' -1 matches no state, so later calls do nothing until mode 1 or 2 sets a state.
                ' Resetting intSts_EV_Last makes the next entry log its first state.
                intSts = CType(-1, STS)
                intSts_EV_Last = -2

                ' pagpX comes from the ESC branch earlier in the same call.
                app_StartPag(gPag, -1, pagpX)

            Case Else
                ' assert
        End Select

        '
        'END LOOP EVENTI
        '
        If blnEvOn = False Then Exit Do
        ' A pressed control is consumed once, so later passes of the loop in the same call see -1.
        intIoProcIdX = -1
    Loop

End Sub


Private Function Setup_IoDig(ByRef idselect As Integer) As Boolean
    Dim idNew As Integer
    Dim iDig As IODIG
    Dim blnHasChanged As Boolean = False

    'manutenzione mod jan 16
    lstM.ItemsClear()
    idselect = -1
    blnHasChanged = True

    ' Builds twenty rows, one for each IODIG value from 0 to 19.
    For idNew = 0 To 20 - 1

        iDig = CType(idNew, IODIG)

        ' Grows the array by one element per pass, and every element is rewritten, so any value
        ' toggled earlier shows 0 again after a new layout.
        ReDim Preserve aulstMdata(idNew)
        aulstMdata(idNew).des = iDig.ToString & " " & io_DigNameGets(iDig)
        aulstMdata(idNew).dat = "0"
        aulstMdata(idNew).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(idNew).intdat = 0
    Next
    '-----------------
    idselect = 0

    lstM.ItemsAdd(aulstMdata)

    ' Always returns True, since blnHasChanged is set before the loop and never cleared.
    Return blnHasChanged
End Function

End Module
