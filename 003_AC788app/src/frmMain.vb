' Main window of the app. It creates the shared drawing objects on first load, paints status
' overlays, passes key releases to the I/O layer, watches two flag files for remote assistance and
' remote desktop, and can replay a timed keystroke script. Load creates the fonts, brushes, pen
' and form Graphics and then starts the standby automaton with INIT. The first Paint adds the
' background brush and moves the automaton to okpaint. Done stops the I/O thread and disposes
' everything Load and Paint created. Init sets the control tags that BtnDbg_Click dispatches on,
' and creates both timers.
Imports System.IO
Imports System.Threading

Partial Public Class frmMain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Drives the keystroke script in tmr_Tick. Init creates it disabled, with a 5000 ms interval.
    ''' </summary>
    Friend WithEvents tmr As System.Windows.Forms.Timer
    ''' <summary>
    ''' Created in Load with this form passed to its constructor.
    ''' </summary>
    Private fmsgWin As fmsgWindow
    ''' <summary>
    ''' Polls the remote flag files. Init creates it running at 300 ms.
    ''' </summary>
    Friend WithEvents tmrRemoteAssitance As System.Windows.Forms.Timer

    ''' <summary>
    ''' While True, the exit path in BtnDbg_Click returns at once, so the running script cannot be
    ''' stopped by that prompt.
    ''' </summary>
    Private blnStress As Boolean
    ''' <summary>
    ''' Absolute tick count for tmr_Tick. The step within the script is this value Mod 27, so the 27
    ''' steps repeat for as long as the timer runs.
    ''' </summary>
    Private intPhaseStress As Integer
    ''' <summary>
    ''' Area filled red, or with the background, to show or clear the "RC" marker.
    ''' </summary>
    Private rcRemote As Rectangle
    Private sfnc As StringFormat

    Private Sub picLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picLogo.Click

    End Sub

    ''' <summary>
    ''' One handler for three buttons, chosen by each button's Tag converted to Integer. Init gives
    ''' btnEsc the PICLOGO tag, so btnEsc opens the exit prompt. The cast to Button fails if the
    ''' sender is any other kind of control.
    ''' </summary>
    Public Sub BtnDbg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEsc.Click, btnTest.Click, Button1.Click
        Dim enm As DialogResult
        Dim st As Integer
        Select Case CInt(CType(sender, Button).Tag)
            Case CTLBASE.PICLOGO
                If blnStress Then Exit Sub
                ' The standby status is saved in st and forced to idle while the prompt is open.
                ' It is restored only on Cancel, and only if the page is still STBY.
                If gPag = PAG.STBY Then
                    st = wMain.intStsMain
                    wMain.intStsMain = wMain.STSMAIN.idle
                End If

                ' The I/O procedure is set to IDLE and its thread stopped before the modal box.
                ' DoEvents lets pending messages run between these steps.
                io_GoProcedure(IOPROC.IDLE, 0)
                Application.DoEvents()
                io_VaiThread(False)
                Application.DoEvents()


                enm = MessageBox.Show("Uscita", "testce", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)

                ' OK releases the thread and the graphics in Done, then closes the form. Cancel
                ' undoes the earlier steps in reverse order: status, STANDBY procedure, then the
                ' thread is restarted.
                If enm = DialogResult.OK Then
                    Done()
                    Close()
                Else
                    If gPag = PAG.STBY Then
                        wMain.intStsMain = CType(st, wMain.STSMAIN)
                    End If
                    io_GoProcedure(IOPROC.STANDBY, 0)
                    Application.DoEvents()
                    io_VaiThread(True)
                    Application.DoEvents()
                End If

            Case CTLBASE.BTNESC

        End Select

    End Sub

    Private Sub tmrRemoteAssitance_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrRemoteAssitance.Tick
        ' Runs every 300 ms. RA.txt and RD.txt act as switches, and Init deletes both so remote
        ' mode starts off.
        If System.IO.File.Exists("\NANDFlash\ac\RA.txt") Then
            Static flr As Integer = 0
            ' Static, so it keeps its value across ticks: one ADC channel is read per tick,
            ' starting at B1_REFRIGERANTE. When t reaches last it wraps before the read, so last
            ' itself is never read. With three channels before last, ticks read B1, B1+1, B1+2,
            ' then B1 again.
            Static t As ADCVAL = ADCVAL.B1_REFRIGERANTE
            If t = ADCVAL.last Then t = ADCVAL.B1_REFRIGERANTE
            app_ReadADC(CType(t, Integer))
            t += 1
            app_RemoteAssistance()
        End If
        If System.IO.File.Exists("\NANDFlash\ac\RD.txt") Then
            app_RemoteDesktop()
        End If

        ' The marker is drawn only when gblnDrawRemote changes from False to True, and cleared
        ' only on the opposite change, so it is not redrawn every 300 ms. Or and And evaluate both
        ' File.Exists calls.
        If System.IO.File.Exists("\NANDFlash\ac\RA.txt") Or _
            System.IO.File.Exists("\NANDFlash\ac\RD.txt") Then
            If gblnDrawRemote = False Then
                gblnDrawRemote = True
                gGra.FillRectangle(gBruRed, rcRemote)
                gGra.DrawString("RC", gFnt, gBruWhite, 5, -1, sfnc)
            End If
        ElseIf Not System.IO.File.Exists("\NANDFlash\ac\RA.txt") And _
               Not System.IO.File.Exists("\NANDFlash\ac\RD.txt") Then
            If gblnDrawRemote Then
                gblnDrawRemote = False
                gGra.FillRectangle(gBruBack, rcRemote)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Each tick sends one key of a 27-step script. Steps that change the interval set the pause
    ''' before the next step; the timer is disabled and re-enabled around each change. Step 3 sets
    ''' 10000, so step 4 comes 10 s later and sets 1000 again. Step 19 sets 500, so steps 20 to 23
    ''' are 0.5 s apart. Step 26 sets 5000, so the script restarts 5 s later.
    ''' </summary>
    Private Sub tmr_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr.Tick
        If intPhaseStress >= 0 Then
            Application.DoEvents()
            Select Case intPhaseStress Mod 27
                Case 0
                    ce_SendKey(Keys.M, False)
                    tmr.Enabled = False
                    tmr.Interval = 1000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 1
                    ce_SendKey(Keys.D1, False)
                Case 2
                    ce_SendKey(Keys.Escape, False)
                Case 3
                    ce_SendKey(Keys.Escape, False)

                    tmr.Enabled = False
                    tmr.Interval = 10000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 4
                    ce_SendKey(Keys.D, False)
                    tmr.Enabled = False
                    tmr.Interval = 1000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 5
                    ce_SendKey(Keys.D1, False)
                Case 6
                    ce_SendKey(Keys.Escape, False)
                Case 7
                    ce_SendKey(Keys.D2, False)
                Case 8
                    ce_SendKey(Keys.Escape, False)
                Case 9
                    ce_SendKey(Keys.Escape, False)

                    tmr.Enabled = False
                    tmr.Interval = 15000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 10
                    ce_SendKey(Keys.M, False)
                    tmr.Enabled = False
                    tmr.Interval = 1000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 11
                    ce_SendKey(Keys.D2, False)
                Case 12
                    ce_SendKey(Keys.Escape, False)
                Case 13
                    ce_SendKey(Keys.Escape, False)

                    tmr.Enabled = False
                    tmr.Interval = 5000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 14
                    ce_SendKey(Keys.D, False)
                    tmr.Enabled = False
                    tmr.Interval = 1000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 15
                    ce_SendKey(Keys.D1, False)
                Case 16
                    ce_SendKey(Keys.Escape, False)
                Case 17
                    ce_SendKey(Keys.Escape, False)

                    tmr.Enabled = False
                    tmr.Interval = 1500
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 18
                    ce_SendKey(Keys.P, False)
                Case 19
                    ce_SendKey(Keys.D1, False)
                    tmr.Enabled = False
                    tmr.Interval = 500
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 20
                    ce_SendKey(Keys.D2, False)
                Case 21
                    ce_SendKey(Keys.D3, False)
                Case 22
                    ce_SendKey(Keys.D4, False)
                Case 23
                    ce_SendKey(Keys.D5, False)

                    tmr.Enabled = False
                    tmr.Interval = 2000
                    Application.DoEvents()
                    tmr.Enabled = True
                Case 24
                    ce_SendKey(Keys.D1, False)
                Case 25
                    ce_SendKey(Keys.Escape, False)
                Case 26
                    ce_SendKey(Keys.Escape, False)

                    tmr.Enabled = False
                    tmr.Interval = 5000
                    Application.DoEvents()
                    tmr.Enabled = True


            End Select

            ' Shows the absolute counter, not the step within the script.
            lblDbg.Text = CStr(intPhaseStress)
        End If

        ' Increments even when the counter is negative. Starting at -3 gives three idle ticks,
        ' then step 0.
        intPhaseStress += 1
    End Sub

    ''' <summary>
    ''' Queues one line with code 128 and "5", then prints it. The same code with a number string
    ''' separates the sections of VaiTeststampante.
    ''' </summary>
    Private Sub VaiStampaLineFeed()
        prn_AddLine(128, "5")
        prn_Print()
    End Sub
    ''' <summary>
    ''' Builds a fixed sample receipt: a bitmap line, then date and time, then pairs of a heading
    ''' line (code 33) and a value line (code 32). Nothing is printed until prn_Print sends the
    ''' queued lines.
    ''' </summary>
    Private Sub VaiTeststampante()

        prn_AddLine(64, "\Program Files\ac\indignato.bmp")
        prn_AddLine(8, "DATA" & vbLf & "10/10/2010")
        prn_AddLine(0, "ORA" & vbLf & "10:10:10")
        prn_AddLine(128, "2")

        prn_AddLine(0, "OFFICINA")

        prn_AddLine(128, "7")
        prn_AddLine(33, "TIPO REFRIGERANTE")
        prn_AddLine(32, "R134A")

        prn_AddLine(33, "QUANTITA' GAS:")
        prn_AddLine(32, "460gr")

        prn_AddLine(33, "TIPO OLIO:")
        prn_AddLine(32, "RL PAG 46")

        prn_AddLine(33, "CONDESATORE")
        prn_AddLine(32, "Circa 30ml")

        prn_AddLine(33, "EVAPORATORE ANTERIORE")
        prn_AddLine(32, "Circa 50ml")

        prn_AddLine(33, "EVAPORATORE POSTERIORE")
        prn_AddLine(32, "Circa 50ml")

        prn_AddLine(33, "SERBATOIO / DISIDRATATORE")
        prn_AddLine(32, "Circa 15ml")

        prn_AddLine(33, "TUBO HP")
        prn_AddLine(32, "Circa 10ml")

        prn_AddLine(33, "TUBO BP")
        prn_AddLine(32, "Circa 10ml")

        prn_AddLine(33, "SCARICA IMPIANTO AC RAPIDA")
        prn_AddLine(32, "50ml")

        prn_AddLine(33, "SCARICA DI REFRIGERANTE")
        prn_AddLine(32, "quantità scaricata + 10ml")

        prn_AddLine(33, "COMPRESSORE")
        prn_AddLine(32, "Se non lavato, all'incirca 50% della quantità di lubrificante totale")
        prn_AddLine(128, "10")

        prn_Print()
    End Sub
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Static flag keeps the shared objects from being created twice if Load runs again.
        Static blnInit As Boolean = True
        If blnInit Then
            blnInit = False
            Cursor.Hide()
            ' Graphics for the whole form, used by the app to draw outside Paint events. Done
            ' disposes it together with the fonts, pen and brushes created below.
            gGra = Me.CreateGraphics()

            gFnt = New Font("Courier", 8, FontStyle.Regular)
            gFntCN10 = New Font("Courier New", 10, FontStyle.Bold)

            gBruGreen = New SolidBrush(Color.Green)
            gBruBlu = New SolidBrush(Color.Blue)
            gBruBlack = New SolidBrush(Color.Black)
            gBruWhite = New SolidBrush(Color.White)
            gBruRed = New SolidBrush(Color.Red)

            gPen = New Pen(Color.White)
            fmsgWin = New fmsgWindow(Me)

            ' Called last, after every shared drawing object it might use exists.
            Call wStby_Automa(AUTOMA.INIT, -1, -1)

        End If
    End Sub
    ''' <summary>
    ''' Draws the overlays on every paint with the shared gGra, not e.Graphics. The Asanet text
    ''' needs a non-empty order and a page other than ASANET.
    ''' </summary>
    Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Static blnFirst As Boolean = True

        If gblnAsanetProcedure AndAlso _
            (Not uAsanet.AsanetRunningService.ordine = "" And _
            Not gPag = PAG.ASANET) Then
            app_PaintAsanetService(GMODEDRAW.TESTO, uAsanet.AsanetRunningService)
        End If
        If gblnIXTEVIOTask Then
            app_PaintIXTEVIOService(GMODEDRAW.TESTO)
        End If
        If gPag = PAG.STBY Then
            app_PaintVersion(GMODEDRAW.TESTO)
            app_PaintDataOra(GMODEDRAW.TESTO)
        End If

        ' First paint only: applies the background colour and creates gBruBack, which the RC
        ' marker and the production-test box use to clear. Then the automaton is told painting is
        ' ready.
        If blnFirst Then
            blnFirst = False
            Me.BackColor = gColBackground
            gBruBack = New SolidBrush(gColBackground)
            Call wStby_Automa(AUTOMA.GOTOSTS, STSMAIN.okpaint, -1)
        End If

        If gblnShipMode Then
            ' The temporary format and font are disposed by Using. With centre alignment, x=160 is
            ' the middle of the text.
            Using sf As New StringFormat, fnt As New Font("Courier", 30, FontStyle.Bold)

                sf.Alignment = StringAlignment.Center
                gGra.DrawString("Ship mode", fnt, gBruWhite, 160, 157, sf)
            End Using
        End If

        If gintProductionTest > 0 Then
            Using sf As New StringFormat, fnt As New Font("Courier", 24, FontStyle.Bold)
                ' The box is cleared with the background brush first, so a new number does not
                ' overlap the old one.
                Dim rcDest As New Rectangle(1, 167, 316, 43)

                gGra.FillRectangle(gBruBack, rcDest)
                sf.Alignment = StringAlignment.Center
                gGra.DrawString("Production Test #" & gintProductionTest, fnt, gBruWhite, rcDest, sf)
            End Using
        End If
    End Sub

    Private Sub frmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

    End Sub


    Private Sub frmMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
    End Sub
    ''' <summary>
    ''' Reads the colour of the logo pixel under the pointer. The cast needs the image to be a
    ''' Bitmap, and GetPixel throws if the point lies outside it.
    ''' </summary>
    Private Sub picLogo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picLogo.MouseDown
        Dim bmp As Bitmap
        Dim clr As Color

        bmp = CType(picLogo.Image, Bitmap)
        clr = bmp.GetPixel(e.X, e.Y)
    End Sub

    ' Mono's form clicks a focused button on Enter, and its key release then reaches the pages as
    ' well: Enter went twice. On CE a button takes no Enter; the key release is the only one.
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If keyData = Keys.Enter AndAlso TypeOf ActiveControl Is Button Then Return False
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Every key release first pulses the unione output (on, 5 ms, off) when its ini value is "1",
    ''' even for releases dropped below. gblnInternalButton drops exactly one release.
    ''' </summary>
    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim key As Integer

        If gauIni(unione).Val = "1" Then
            io_IoUtility(IOUTILITY.unioneOn, "", -1, -1, -1)
            Thread.Sleep(5)
            io_IoUtility(IOUTILITY.unioneOff, "", -1, -1, -1)
        End If
        If gblnInternalButton Then
            gblnInternalButton = False
            Exit Sub
        End If

        ' Ctrl+F1 saves a screenshot named after the current page. If STBY.jpg and STBY_000.jpg
        ' exist, the loop stops at STBY_001. The name is passed without an extension.
        If e.KeyValue = Keys.F1 AndAlso e.Modifiers = Keys.Control Then
            Dim stx As String
            Dim sty As String
            Dim cnt As Integer
            Dim fnn As Boolean
            If Directory.Exists("\SDMemory\") Then
                stx = gPag.ToString()
                sty = "\SDMemory\" & stx
                If System.IO.File.Exists(sty & ".jpg") Then
                    cnt = -1
                    Do
                        cnt += 1
                        sty = "\SDMemory\" & stx & "_" & CStr(cnt).PadLeft(3, "0"c)
                        fnn = System.IO.File.Exists(sty & ".jpg")
                    Loop Until Not fnn

                End If

                Call app_CatturaForm(Me, sty, True)
            Else
                MessageBox.Show("Please insert SD")
            End If
            e.Handled = True
            Exit Sub
        End If

        If gPag = PAG.STBY Then
            Select Case e.KeyValue
                Case Keys.PageDown
                Case Keys.PageUp
                Case Keys.X
            End Select
        End If

        key = e.KeyValue
        ' In multi-edit, Up sends Tab with the flag True and Down with the flag False, then stops.
        ' A focused button is skipped, so its arrows go on to io_Notify.
        If gMultiEdit AndAlso (e.KeyValue = Keys.Up Or e.KeyValue = Keys.Down) Then
            Dim i As Integer
            For i = 0 To fMain.Controls.Count - 1
                If fMain.Controls.Item(i).Focused Then
                    If TypeOf fMain.Controls.Item(i) Is Button Then
                        Continue For
                    End If
                    If e.KeyValue = Keys.Up Then
                        ce_SendKey(Keys.Tab, True)
                    Else
                        ce_SendKey(Keys.Tab, False)
                    End If
                    e.Handled = True
                    Exit Sub
                End If
            Next
        End If

        ' Every other release reaches the I/O layer as a KEYB notify carrying the key code.
        io_Notify(IONOTIFY.KEYB, key, 0, 0)
        e.Handled = False

    End Sub
    ''' <summary>
    ''' Width and height are reduced by 1 so the right and bottom border lines fall inside the
    ''' client area. The two extra lines run one pixel inside those edges, making them two pixels
    ''' thick.
    ''' </summary>
    Private Sub pnlMsgBox_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlMsgBox.Paint
        Dim rc As Rectangle
        Dim pn As Pen

        rc = pnlMsgBox.ClientRectangle
        rc.Width -= 1
        rc.Height -= 1
        pn = New Pen(Color.Black)
        e.Graphics.DrawRectangle(pn, rc)
        pn.Color = Color.Black
        e.Graphics.DrawLine(pn, rc.X + 2, rc.Y + rc.Height - 1, rc.Width - 1, rc.Y + rc.Height - 1)
        e.Graphics.DrawLine(pn, rc.X + rc.Width - 1, rc.Y + 2, rc.X + rc.Width - 1, rc.Y + rc.Height - 1)
        If uMsgBox.quale = MSGBOXTYP.ALARM Or uMsgBox.quale = MSGBOXTYP.INFO Then
            Dim gra As Graphics
            Dim rcim2d As Rectangle
            Dim iatt As System.Drawing.Imaging.ImageAttributes
            gra = e.Graphics
            iatt = New System.Drawing.Imaging.ImageAttributes
            rcim2d = New Rectangle(uMsgBox.Leftbmp, uMsgBox.Topbmp, uMsgBox.bmp.Width, uMsgBox.bmp.Height)
            ' Pixels of exactly this colour are left undrawn, so the bitmap's background shows the
            ' panel behind it.
            iatt.SetColorKey(Color.FromArgb(252, 254, 252), Color.FromArgb(252, 254, 252))
            gra.DrawImage(uMsgBox.bmp, rcim2d, 0, 0, uMsgBox.bmp.Width, uMsgBox.bmp.Height, GraphicsUnit.Pixel, iatt)
            iatt.Dispose()
        End If
        pn.Dispose()
    End Sub

    ''' <summary>
    ''' The tags set here drive BtnDbg_Click; both btnEsc and picLogo get PICLOGO. Assigning new
    ''' Timers to the WithEvents fields attaches their Handles clauses.
    ''' </summary>
    Public Sub Init()

        btnEsc.Tag = wMain.CTLBASE.PICLOGO
        btnTest.Tag = wMain.CTLBASE.BTNTEST
        lblCount.Tag = wMain.CTLBASE.LBLCOUNT
        picLogo.Tag = wMain.CTLBASE.PICLOGO
        lblCount.Tag = wMain.CTLBASE.LBLCOUNT
        lblDbg1.Tag = wMain.CTLBASE.LBLDBG1
        lblDbg2.Tag = wMain.CTLBASE.LBLDBG2
        lblDbgString.Tag = wMain.CTLBASE.LBLDBGSTRING

        pnlMsgBox.Tag = wMain.CTLBASE.PNLMSGBOX
        lblMsgBottom.Tag = wMain.CTLBASE.LBLMSGBOTTOM
        lblMsgBox.Tag = wMain.CTLBASE.LBLMSGBOX
        pgb.Tag = wMain.CTLBASE.PGB
        txtHelp.Tag = wMain.CTLBASE.TXTHELP


        tmr = New System.Windows.Forms.Timer
        tmr.Enabled = False
        tmr.Interval = 5000


        If File.Exists("\NandFlash\ac\RA.txt") Then File.Delete("\NandFlash\ac\RA.txt")
        If File.Exists("\NandFlash\ac\RD.txt") Then File.Delete("\NandFlash\ac\RD.txt")
        tmrRemoteAssitance = New System.Windows.Forms.Timer
        tmrRemoteAssitance.Interval = 300
        tmrRemoteAssitance.Enabled = True


        If Not IsNothing(gBmpLogo) Then
            ' Centres the logo horizontally. On a 320-wide form a 201-wide logo gives 59.5, which
            ' CInt rounds to 60, the even integer.
            fMain.picLogo.Left = CInt((fMain.Width - gBmpLogo.Width) / 2)
            fMain.picLogo.Width = gBmpLogo.Width
            fMain.picLogo.Image = gBmpLogo
        End If
        If Not IsNothing(gBmpIXTEVIOLogo) Then
            fMain.picLogoIXTEVIO.Image = gBmpIXTEVIOLogo
        End If


        If gblnIoOk Then
        End If

    End Sub
    ''' <summary>
    ''' Disables the listed controls and clears gblnModeLayout.
    ''' </summary>
    Public Sub LayoutInit()
        pnlMsgBox.Enabled = False
        pgb.Enabled = False
        gblnModeLayout = False
        btnTest.Enabled = False
        Button1.Enabled = False
        btnEsc.Enabled = False
        lblDbg.Enabled = False
        lblCount.Enabled = False
        txtHelp.Enabled = False
        lblDbg1.Enabled = False
        lblDbg2.Enabled = False
        lblDbgString.Enabled = False
        lblMsgBottom.Enabled = False
        picLogoIXTEVIO.Enabled = False

    End Sub

    ''' <summary>
    ''' The I/O thread is stopped before the DLL thread ends. The shared drawing objects are
    ''' disposed afterwards, so none of these globals may be used after Done.
    ''' </summary>
    Public Sub Done()
        io_VaiThread(False)
        Application.DoEvents()
        io_EndThreadDll()
        Application.DoEvents()

        gFnt.Dispose()
        gFntCN10.Dispose()
        gPen.Dispose()

        gBruGreen.Dispose()
        gBruBlu.Dispose()
        gBruBlack.Dispose()
        gBruBack.Dispose()
        gBruWhite.Dispose()
        gBruRed.Dispose()

        gGra.Dispose()

    End Sub

End Class
