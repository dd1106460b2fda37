' Runs the display test page. uDisplay_Automa shows a title, a prompt and Ok/Esc buttons. On Ok it
' hides them and starts tmrDisplay, whose tick handler steps the form background through black,
' white, red, green and blue before restoring the page. The shared field itd is the step counter
' that each tick advances, and intSts stays TEST while the sequence runs and returns to USERINPUT
' at the last step. Esc during the test jumps straight to the last step, while Esc on the page
' disposes the timer and goes back to the previous page.
Option Strict On
Option Explicit On

Module uDisplay

    ''' <summary>
    ''' TEST is the state in which the timer sequence runs. Only Esc is handled there; other button
    ''' presses are ignored.
    ''' </summary>
    Private Enum STS
        init = 0
        LAYOUT = 1
        USERINPUT = 2
        TEST = 3
        done = 4
    End Enum
    Private Enum CTL
        LBLTITLE = 0
        LBLMSG
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' The order of the members is the order in which the colours are shown, and last is the step
    ''' that restores the page.
    ''' </summary>
    Private Enum TESTDISPLAY
        BLACK
        WHITE
        R
        G
        B
        last
    End Enum

    Private intSts As STS
    ''' <summary>
    ''' Created disabled in LAYOUT and disposed in done, so it exists only while the page is shown.
    ''' </summary>
    Private WithEvents tmrDisplay As Windows.Forms.Timer
    Private itd As TESTDISPLAY


    Private Function CtlSetup() As Integer
        Dim i As Integer


        'Layout degli oggetti sullo schermo
        'inizializzazione della struttura dei controlli
        app_InitCtls(CInt(CTL.last) - 1)


        i = CInt(CTL.LBLTITLE)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Display_test)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, , 35, , CODCOLOR.BLUE)

        i = CInt(CTL.LBLMSG)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 70, , 60)

        i = CInt(CTL.BTNESC)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        i = CInt(CTL.BTNOK)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)


        'aggiungo i controlli da gestire alla finestra principale
        fMain.SuspendLayout()

        For i = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)
    End Function


    ''' <summary>
    ''' Uses the same message protocol as the other page state machines: intMode selects a reset, a
    ''' forced state, or a pressed control index passed in intParam.
    ''' </summary>
    Public Sub uDisplay_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        Static dx As Integer = -2
        Dim cmq As Boolean
        'qui momentaneamente inserire la gestione intermedia
        Dim ipagp As Integer
        Dim imsg As IOMSG = CType(-1, IOMSG)
        Dim iOpz As Integer = -1
        Dim ipag As PAG = Nothing

        ipagp = -1
        If intMode = CInt(umod.initonly) Then intSts = STS.init
        If intMode = CInt(umod.forcests) Then intSts = CType(intParam, STS)
        If intMode = CInt(umod.sendmsg) Then ipagp = intParam
        If intMode = CInt(umod.sendinputmsg) Then
            imsg = CType(intParam, IOMSG)
            iOpz = intOption
        End If

        Dim i As Integer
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
                    ' LAYOUT leaves cmq False, so the call returns after building the page and
                    ' waits for a button message.
                    intSts = STS.USERINPUT
                    tmrDisplay = New Windows.Forms.Timer()
                    tmrDisplay.Enabled = False

                Case STS.USERINPUT
                    If ipagp > -1 Then
                        Select Case ipagp
                            Case CInt(CTL.BTNESC)
                                'conferma=no del messaggio, oppure torno indietro senza far nulla
                                'annullo l'inserimento dati torno alla pag precedente
                                cmq = True
                                intSts = STS.done

                                'torno indietro alla pag precedente
                                ipag = app_GotoPag(gPagp)

                            Case CInt(CTL.BTNOK)
                                'Test display
                                '***********
                                For i = 0 To CInt(CTL.last) - 1
                                    gCtl.Ctl(i).ctl.Visible = False
                                Next
                                fMain.picLogo.Visible = False
                                intSts = STS.TEST
                                ' itd starts at -1, which matches no Case, so the first tick
                                ' (after about 1 ms) only advances to BLACK. The next tick shows
                                ' black and switches to 3-second steps.
                                itd = CType(-1, TESTDISPLAY)
                                tmrDisplay.Interval = 1
                                tmrDisplay.Enabled = True

                        End Select

                    End If
                Case STS.TEST
                    'Test display
                    '***********
                    If ipagp = CInt(CTL.BTNESC) Then
                        ' Forcing the last step and calling the handler directly restores the page
                        ' at once instead of waiting up to 3 seconds for the next tick.
                        itd = TESTDISPLAY.last
                        tmrKeypad_Tick(Nothing, Nothing)
                    End If

                Case STS.done
                    cmq = False
                    'chiudo la pag
                    tmrDisplay.Enabled = False
                    ' The timer is stopped before it is disposed, and the logo hidden during the
                    ' test is shown again.
                    tmrDisplay.Dispose()
                    fMain.picLogo.Visible = True
                    fMain.picLogo.Focus()

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    intSts = CType(-1, STS)
                    dx = -2

                    'torno indietro alla pag precedente secondo il msg
                    app_StartPag(CInt(gPag), -1, CInt(ipag))

            End Select
            If cmq = False Then Exit Do
            ipagp = -1
        Loop

    End Sub

    ''' <summary>
    ''' Each tick applies the colour for the current itd and then advances itd, so consecutive ticks
    ''' run BLACK, WHITE, R, G, B and then last.
    ''' </summary>
    Private Sub tmrKeypad_Tick(sender As Object, e As EventArgs) Handles tmrDisplay.Tick
        Select Case itd
            Case TESTDISPLAY.BLACK
                ' From this step on, each colour stays for 3000 ms, so the five colours take about
                ' 15 seconds before the restore step.
                tmrDisplay.Interval = 3000
                fMain.BackColor = Drawing.Color.Black
                Dim rct As Drawing.Rectangle
                rct = New Drawing.Rectangle(10, 10, 25, 10)
                ' Draws a small white rectangle at (10, 10) on the black screen, and Update forces
                ' the form to repaint immediately.
                gGra.FillRectangle(gBruWhite, rct)
                fMain.Update()
            Case TESTDISPLAY.WHITE
                fMain.BackColor = Drawing.Color.White
            Case TESTDISPLAY.R
                fMain.BackColor = Drawing.Color.FromArgb(255, 0, 0)
            Case TESTDISPLAY.G
                fMain.BackColor = Drawing.Color.FromArgb(0, 255, 0)
            Case TESTDISPLAY.B
                fMain.BackColor = Drawing.Color.FromArgb(0, 0, 255)
            Case TESTDISPLAY.last
                ' Restores the normal background, the page controls and the logo, then returns to
                ' USERINPUT so Ok can run the test again.
                fMain.BackColor = gColBackground
                For i As Integer = 0 To CInt(CTL.last) - 1
                    gCtl.Ctl(i).ctl.Visible = True
                Next
                fMain.picLogo.Visible = True
                fMain.picLogo.Focus()

                '***********
                intSts = STS.USERINPUT

        End Select
        itd = CType(itd + 1, TESTDISPLAY)
    End Sub

End Module
