' Runs a keypad test page: it shows a bitmap of the keypad and, for each key code passed in,
' briefly recolours that key's area in the bitmap and pops a label with the key's name above it.
' uKeypad_Automa is a state machine that is called repeatedly. Init clears the previous page,
' LAYOUT builds the controls (CtlSetup) and the key table (SetKeypad), USERINPUT handles one key
' per call, and done frees everything and starts the next page. A one-shot timer undoes the
' highlight 200 ms after each key. The state, the uKey table, the bitmap, the label, the timer and
' the last key handled are module fields shared by these routines.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.WindowsCE
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System


Module uKeypad

    ''' <summary>
    ''' Indexes into gCtl.Ctl for the page's generic controls. last is the control count, used for
    ''' app_InitCtls and as the bound of the loop that adds them to the form.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        last
    End Enum

    ''' <summary>
    ''' States of uKeypad_Automa, held in intSts between calls.
    ''' </summary>
    Private Enum STS
        init

        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' One entry per key, used as the index into uKey. last sizes the array and bounds every loop
    ''' over the keys.
    ''' </summary>
    Private Enum KEYPAD
        K1
        K2
        K3
        K4
        K5
        K6
        K7
        K8
        K9
        KDATABASE
        K0
        KMENU
        KSTOP
        KESC
        KRECUPERO
        KVUOTO
        KCARICA
        KAUTOMATICA
        KFLUSHING
        KUP
        KRIGHT
        KDOWN
        KLEFT
        KOK
        last
    End Enum

    ''' <summary>
    ''' Per-key record. des is the label text, key is the Keys code compared with the incoming key,
    ''' and status is true while the key is highlighted. It also holds the normal and highlight RGB
    ''' and the key's centre (intCx, intCy) and half width and half height in bitmap pixels.
    ''' </summary>
    Private Structure UDT_KEYPAD
        Dim des As String
        Dim key As Integer
        Dim status As Boolean

        Dim colOrgR As Byte
        Dim colOrgG As Byte
        Dim colOrgB As Byte
        Dim colHiR As Byte
        Dim colHiG As Byte
        Dim colHiB As Byte

        Dim intCx As Integer
        Dim intCy As Integer
        Dim intW As Integer
        Dim intH As Integer

    End Structure

    '######################################################





    Private uKey(KEYPAD.last - 1) As UDT_KEYPAD

    'Colore fondo keypad
    Private colFondoKey As Color = Color.FromArgb(247, 251, 239)

    'Colore fondo btn OK
    Private colFondoOk As Color = Color.FromArgb(123, 186, 33)

    'Colore fondo btn STOP
    Private colFondoStop As Color = Color.FromArgb(206, 4, 24)

    'Colore fondo btn frecce
    Private colFondoArrows As Color = Color.FromArgb(57, 73, 74)

    'Colore highlight
    Private colHiKey As Color = Color.FromArgb(123, 186, 33)

    ''' <summary>
    ''' Current state. It persists between calls, so each call to uKeypad_Automa resumes where the
    ''' previous one stopped.
    ''' </summary>
    Private intSts As STS
    Private WithEvents picKeypad As PictureBox

    Private WithEvents tmrKeypad As System.Windows.Forms.Timer
    Private lblKey As clsLblMobile
    ''' <summary>
    ''' Keypad image, both displayed by picKeypad and repainted in place by Evidenzia. It is Nothing
    ''' when the file could not be loaded, and USERINPUT treats that as an error.
    ''' </summary>
    Private bmpKeypad As Bitmap
    ''' <summary>
    ''' Last key code handled in USERINPUT, set to -1 at layout. Escape exits only when this already
    ''' holds Escape.
    ''' </summary>
    Private intKeyApp As Integer

    ''' <summary>
    ''' Returns at once when no bitmap is loaded, since the pixel under the pointer is read from it.
    ''' </summary>
    Private Sub picKeypad_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picKeypad.MouseDown
        Dim c As Color
        If IsNothing(bmpKeypad) Then Exit Sub
        c = bmpKeypad.GetPixel(e.X, e.Y)

    End Sub


    ''' <summary>
    ''' Builds the title label and the Esc button through the app layout helpers. It then creates
    ''' the picture box and the hidden key label and adds all of them to fMain inside one
    ''' SuspendLayout/ResumeLayout pair.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        app_InitCtls(CTL.last - 1)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Keypad_test)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)


        'picKeypad
        picKeypad = New PictureBox
        ' If loading fails, picKeypad is still created and added, but with no image and default
        ' size. USERINPUT then shows an alarm and ends the page.
        bmpKeypad = ce_GetBitmapFromFile(App.strPath & "keypad.bmp")
        If Not IsNothing(bmpKeypad) Then
            picKeypad.Image = bmpKeypad
            ' Centres the picture on a 320-pixel-wide form at top 60. For example, a
            ' 200-pixel-wide bitmap gives Left = (320 - 200) / 2 = 60.
            picKeypad.Location = New Point((320 - bmpKeypad.Width) / 2, 60)
            picKeypad.Name = "picKeypad"
            picKeypad.Size = New Size(bmpKeypad.Width, bmpKeypad.Height)
            picKeypad.Tag = ""

        End If

        ' Hidden green pop-up label. USERINPUT places it over the pressed key and shows it, and
        ' tmrKeypad_Tick hides it again.
        lblKey = New clsLblMobile
        With lblKey
            .Height = 18
            .BackColor = System.Drawing.Color.Green
            .FrameColor = System.Drawing.Color.Green
            .Frame3D = True
            .TextAlignHor = StringAlignment.Center
            .TextAlignVer = StringAlignment.Center
            .ForeColor = System.Drawing.Color.White
            .Visible = False
        End With

        ' Layout is suspended so the controls added below are laid out once, when ResumeLayout
        ' runs.
        fMain.SuspendLayout()

        fMain.Controls.Add(picKeypad)

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        ' Added after picKeypad; USERINPUT also calls BringToFront so the label stays above the
        ' picture.
        fMain.Controls.Add(lblKey)

        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Entry point. Mode 1 restarts from init, mode 2 forces the state given in intParam, and mode
    ''' 3 delivers the key code in intParam. Inside the loop a state that sets fExit True makes the
    ''' loop run again at once; otherwise the call returns. So init flows straight into LAYOUT, and
    ''' LAYOUT returns to wait for key calls.
    ''' </summary>
    Public Sub uKeypad_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim fExit As Boolean
        ' Last state written to the debug log. Starting at -2, which no state uses, makes the
        ' first state of a session always logged; done resets it to -2.
        Static stsStep As Integer = -2

        Dim intPagSucc As PAG = PAG.init

        Dim intKey As Integer = -1
        Dim intMsgRecuperato As IOMSG = -1
        Dim intPrmRecuperato As Integer = -1
        Dim i As Integer

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intKey = intParam
        If intMode = 4 Then
            intMsgRecuperato = intParam
            intPrmRecuperato = intOption
        End If

        Do
            fExit = False
            ' Lets pending window messages, such as timer ticks and repaints, run before each
            ' state step.
            Application.DoEvents()

            'Debug
            If intSts <> stsStep Then
                stsStep = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls, then loops immediately into LAYOUT in
                    ' the same call.
                    app_TogliControlli(fMain, False)

                    fExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    ' SetKeypad runs after CtlSetup and fills the key table, including the
                    ' localized labels for F1 to F5. Assigning the WithEvents timer field below
                    ' hooks tmrKeypad_Tick to the new timer.
                    CtlSetup()
                    SetKeypad()

                    gblnOnChangePag = False
                    intSts = STS.USERINPUT

                    ' Cleared so that the first Escape of the session does not exit.
                    intKeyApp = -1
                    tmrKeypad = New System.Windows.Forms.Timer

                Case STS.USERINPUT

                    ' With no bitmap, shows an alarm and moves to done. fExit True makes done run
                    ' in this same call, and intKey = -1 skips the key handling below.
                    If IsNothing(bmpKeypad) Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati) & vbLf & "keypad picture not found", 2000, False, "")

                        fExit = True
                        intSts = STS.done

                        intPagSucc = app_GotoPag(gPagp)
                        intKey = -1
                    End If

                    ' Only the first uKey entry whose key matches is toggled. An unknown key
                    ' changes nothing on screen but still becomes intKeyApp.
                    If intKey > -1 Then

                        For i = 0 To KEYPAD.last - 1
                            If uKey(i).key = intKey Then
                                'Inverte lo status
                                uKey(i).status = Not uKey(i).status


                                ' Width is 10 pixels per character, with a minimum of two
                                ' characters. For example, "1" gives 20 and "Database" gives 80.
                                ' Top is set 25 pixels above the key's centre.
                                lblKey.Width = CInt(IIf(uKey(i).des.Length = 1, 2, uKey(i).des.Length) * 10)
                                lblKey.Top = picKeypad.Top + uKey(i).intCy - 25
                                ' Centres the label on the key. For K2 (intCx 56) and width 20,
                                ' Left = picKeypad.Left + 56 - 10.
                                lblKey.Left = picKeypad.Left + uKey(i).intCx - lblKey.Width / 2
                                lblKey.Text = uKey(i).des
                                lblKey.Visible = True
                                lblKey.BringToFront()

                                ' Evidenzia edits bmpKeypad's pixels. Reassigning Image and
                                ' calling Refresh makes the box show the changed bitmap.
                                Evidenzia(uKey(i).status, i)


                                picKeypad.Image = bmpKeypad
                                picKeypad.Refresh()

                                ' Starts or restarts the 200 ms one-shot that clears the highlight
                                ' and hides the label.
                                tmrKeypad.Interval = 200
                                tmrKeypad.Enabled = True

                                Exit For
                            End If
                        Next

                        ' Escape leaves only when the previous key handled was also Escape. Esc,
                        ' Esc exits, but Esc, 1, Esc does not, because the 1 replaces intKeyApp.
                        Select Case intKey
                            Case Keys.Escape
                                If intKeyApp = intKey Then
                                    fExit = True
                                    intSts = STS.done

                                    ' fExit True makes done run in this same call, so the local
                                    ' intPagSucc still holds the page chosen here when
                                    ' app_StartPag uses it.
                                    intPagSucc = app_GotoPag(gPagp)
                                End If

                        End Select

                        intKeyApp = intKey

                    End If

                ' fExit False returns to the caller once cleanup is finished. The controls are
                ' removed from fMain before they are disposed, and the bitmap is set to Nothing so
                ' later code sees it as absent.
                Case STS.done
                    fExit = False

                    fMain.Controls.Remove(lblKey)
                    fMain.Controls.Remove(picKeypad)

                    tmrKeypad.Enabled = False
                    tmrKeypad.Dispose()

                    lblKey.Dispose()
                    picKeypad.Dispose()
                    If Not IsNothing(bmpKeypad) Then bmpKeypad.Dispose()
                    bmpKeypad = Nothing

                    ' Closes a message box or progress bar still shown, such as the
                    ' missing-picture alarm.
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    ' -1 matches no Case, so later calls do nothing until a mode 1 call restarts
                    ' at init. stsStep is reset so the next session's first state is logged.
                    intSts = -1
                    stsStep = -2

                    app_StartPag(gPag, -1, intPagSucc)

            End Select

            If Not fExit Then Exit Do

            intKey = -1
        Loop

    End Sub


    ''' <summary>
    ''' One-shot handler. Every key whose status is true is toggled back and repainted in its normal
    ''' colour, so two keys pressed within 200 ms are both restored. It then stops the timer and
    ''' hides the label.
    ''' </summary>
    Private Sub tmrKeypad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrKeypad.Tick
        Dim i As Integer

        For i = 0 To KEYPAD.last - 1
            If uKey(i).status Then
                uKey(i).status = Not uKey(i).status

                Evidenzia(uKey(i).status, i)

                picKeypad.Image = bmpKeypad
                picKeypad.Refresh()

            End If
        Next

        tmrKeypad.Enabled = False
        lblKey.Visible = False


    End Sub

    ''' <summary>
    ''' Fills every uKey entry. Centres are in bitmap pixels from the image's top-left corner, and
    ''' intW and intH are half extents. For example, K1 (19, 14, 15, 10) lets Evidenzia scan x 4 to
    ''' 34 and y 4 to 24. Normal keys are given colFondoKey as normal colour and colHiKey as
    ''' highlight.
    ''' </summary>
    Private Sub SetKeypad()
        Dim k As KEYPAD

        'keypad
        k = KEYPAD.K1
        uKey(k).des = "1"
        uKey(k).key = Keys.D1
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 19
        uKey(k).intCy = 14
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K2
        uKey(k).des = "2"
        uKey(k).key = Keys.D2
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 56
        uKey(k).intCy = 14
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K3
        uKey(k).des = "3"
        uKey(k).key = Keys.D3
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95
        uKey(k).intCy = 14
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K4
        uKey(k).des = "4"
        uKey(k).key = Keys.D4
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 19
        uKey(k).intCy = 41
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K5
        uKey(k).des = "5"
        uKey(k).key = Keys.D5
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57
        uKey(k).intCy = 41
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K6
        uKey(k).des = "6"
        uKey(k).key = Keys.D6
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95
        uKey(k).intCy = 41
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K7
        uKey(k).des = "7"
        uKey(k).key = Keys.D7
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 19
        uKey(k).intCy = 69
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K8
        uKey(k).des = "8"
        uKey(k).key = Keys.D8
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57
        uKey(k).intCy = 69
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K9
        uKey(k).des = "9"
        uKey(k).key = Keys.D9
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95
        uKey(k).intCy = 69
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.KDATABASE
        uKey(k).des = "Database"
        uKey(k).key = Keys.F6                ' "tasto f6 database  tasti f1-f5 menu database"
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 19
        uKey(k).intCy = 96
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.K0
        uKey(k).des = "0"
        uKey(k).key = Keys.D0
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57
        uKey(k).intCy = 96
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.KMENU
        uKey(k).des = "Menu"
        uKey(k).key = Keys.F7                  ' tasto f7 menu    menù database  tasti f1-f5 menu database
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95
        uKey(k).intCy = 96
        uKey(k).intW = 15
        uKey(k).intH = 10

        ' Stop has a red background, so a different highlight colour, yellow, is used to tell the
        ' two states apart.
        k = KEYPAD.KSTOP
        uKey(k).des = "Stop"
        uKey(k).key = Keys.F8
        uKey(k).colOrgR = colFondoStop.R
        uKey(k).colOrgG = colFondoStop.G
        uKey(k).colOrgB = colFondoStop.B
        uKey(k).colHiR = Color.Yellow.R
        uKey(k).colHiG = Color.Yellow.G
        uKey(k).colHiB = Color.Yellow.B
        uKey(k).intCx = 140
        uKey(k).intCy = 96
        uKey(k).intW = 15
        uKey(k).intH = 10

        ' modifiato esc
        k = KEYPAD.KESC
        uKey(k).des = "Esc"
        uKey(k).key = Keys.Escape
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 180
        uKey(k).intCy = 96
        uKey(k).intW = 15
        uKey(k).intH = 10

        ' F1 to F5 labels come from lng_Gets, so the pop-up label's width depends on the active
        ' language.
        k = KEYPAD.KRECUPERO                  ' tasti f1-f5 menu database
        uKey(k).des = lng_Gets(IDS.Recupero)
        uKey(k).key = Keys.F1
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 20
        uKey(k).intCy = 126
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.KVUOTO                    ' tasti f1-f5 menu database
        uKey(k).des = lng_Gets(IDS.Vuoto)
        uKey(k).key = Keys.F2
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 61
        uKey(k).intCy = 126
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.KCARICA                    ' tasti f1-f5 menu database
        uKey(k).des = lng_Gets(IDS.Carica)
        uKey(k).key = Keys.F3
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 100
        uKey(k).intCy = 126
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.KAUTOMATICA                ' tasti f1-f5 menu database
        uKey(k).des = lng_Gets(IDS.Automatica)
        uKey(k).key = Keys.F4
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 135
        uKey(k).intCy = 126
        uKey(k).intW = 15
        uKey(k).intH = 10

        k = KEYPAD.KFLUSHING                   ' tasti f1-f5 menu database
        uKey(k).des = lng_Gets(IDS.Flushing)
        uKey(k).key = Keys.F5
        uKey(k).colOrgR = colFondoKey.R
        uKey(k).colOrgG = colFondoKey.G
        uKey(k).colOrgB = colFondoKey.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 178
        uKey(k).intCy = 126
        uKey(k).intW = 15
        uKey(k).intH = 10


        ' Arrow keys use a half extent of 5, so only an 11 by 11 pixel square around each centre
        ' is scanned.
        k = KEYPAD.KUP
        uKey(k).des = "Up"
        uKey(k).key = Keys.Up
        uKey(k).colOrgR = colFondoArrows.R
        uKey(k).colOrgG = colFondoArrows.G
        uKey(k).colOrgB = colFondoArrows.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 160
        uKey(k).intCy = 14
        uKey(k).intW = 5
        uKey(k).intH = 5

        k = KEYPAD.KRIGHT
        uKey(k).des = "Right"
        uKey(k).key = Keys.Right
        uKey(k).colOrgR = colFondoArrows.R
        uKey(k).colOrgG = colFondoArrows.G
        uKey(k).colOrgB = colFondoArrows.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 186
        uKey(k).intCy = 42
        uKey(k).intW = 5
        uKey(k).intH = 5

        k = KEYPAD.KDOWN
        uKey(k).des = "Down"
        uKey(k).key = Keys.Down
        uKey(k).colOrgR = colFondoArrows.R
        uKey(k).colOrgG = colFondoArrows.G
        uKey(k).colOrgB = colFondoArrows.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 160
        uKey(k).intCy = 68
        uKey(k).intW = 5
        uKey(k).intH = 5

        k = KEYPAD.KLEFT
        uKey(k).des = "Left"
        uKey(k).key = Keys.Left
        uKey(k).colOrgR = colFondoArrows.R
        uKey(k).colOrgG = colFondoArrows.G
        uKey(k).colOrgB = colFondoArrows.B
        uKey(k).colHiR = colHiKey.R
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 135
        uKey(k).intCy = 42
        uKey(k).intW = 5
        uKey(k).intH = 5

        ' OK is scanned over 31 by 31 pixels around its centre. Its green background equals
        ' colHiKey, so it uses yellow as its highlight.
        k = KEYPAD.KOK
        uKey(k).des = "Ok"
        uKey(k).key = Keys.Return
        uKey(k).colOrgR = colFondoOk.R
        uKey(k).colOrgG = colFondoOk.G
        uKey(k).colOrgB = colFondoOk.B
        uKey(k).colHiR = Color.Yellow.R
        uKey(k).colHiG = Color.Yellow.G
        uKey(k).colHiB = Color.Yellow.B
        uKey(k).intCx = 160
        uKey(k).intCy = 41
        uKey(k).intW = 15
        uKey(k).intH = 15


    End Sub

    ''' <summary>
    ''' Recolours key quale in bmpKeypad. When come is true it paints the highlight colour,
    ''' otherwise the normal colour. Only pixels that currently hold the opposite colour are
    ''' changed, so text and edge pixels of other colours survive, and a highlight followed by an
    ''' unhighlight restores the same pixels.
    ''' </summary>
    Private Sub Evidenzia(ByVal come As Boolean, ByVal quale As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim col As Color

        If come Then
            col = Color.FromArgb(uKey(quale).colHiR, uKey(quale).colHiG, uKey(quale).colHiB)
        Else
            col = Color.FromArgb(uKey(quale).colOrgR, uKey(quale).colOrgG, uKey(quale).colOrgB)
        End If

        For x = uKey(quale).intCx - uKey(quale).intW To uKey(quale).intCx + uKey(quale).intW
            For y = uKey(quale).intCy - uKey(quale).intH To uKey(quale).intCy + uKey(quale).intH
                ' Keeps the scan inside the bitmap; because of the strict comparisons, row 0 and
                ' column 0 are also skipped.
                If x > 0 And y > 0 And x < bmpKeypad.Width And y < bmpKeypad.Height Then
                    ' The same pixel is read once per channel.
                    Dim r As Byte = bmpKeypad.GetPixel(x, y).R
                    Dim g As Byte = bmpKeypad.GetPixel(x, y).G
                    Dim b As Byte = bmpKeypad.GetPixel(x, y).B

                    ' Matching on the exact RGB of the current state makes repeated calls with the
                    ' same come harmless, because once painted, a pixel no longer matches.
                    If come Then
                        If r = uKey(quale).colOrgR AndAlso g = uKey(quale).colOrgG AndAlso _
                           b = uKey(quale).colOrgB Then
                            bmpKeypad.SetPixel(x, y, col)
                        End If
                    Else
                        If r = uKey(quale).colHiR AndAlso g = uKey(quale).colHiG AndAlso _
                           b = uKey(quale).colHiB Then
                            bmpKeypad.SetPixel(x, y, col)
                        End If
                    End If

                End If
            Next
        Next

    End Sub


End Module
