' Runs a full-screen maintenance menu that installs, upgrades, backs up, resets and restores the
' application files under NANDFlash\ac\ from folders on SDMemory, and sets the unit's date, time
' and serial number. Keyboard and button input both end in OnKey, which acts on the current screen
' state held in intSts and then calls Layout to redraw the controls for that state.
' StatusCommandButton decides which menu buttons are enabled by probing the SD card and flash
' folders, so Layout must run after every operation that changes those folders. Load runs Init
' once to tag the buttons, and the first Paint performs the first Layout.
#Region " Imports "
Imports System.IO
Imports System.Threading
#End Region


''' <summary>
''' Screen state lives in intSts and moves between MENU and the SN, DATETIME and RESTORE
''' sub-screens. OK and ESC are interpreted against that state, and every sub-screen returns to MENU
''' through Layout.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Created once in Load with this form as its owner.
    ''' </summary>
    Private fmsgWin As fmsgWindow
    ''' <summary>
    ''' Scratch result shared by the OK branches of OnKey. It is overwritten on each use and holds
    ''' no state between key presses.
    ''' </summary>
    Private bln As Boolean
    ''' <summary>
    ''' Scratch copy of the serial number text used by the SN branch of OnKey. The RESTORE branch
    ''' declares its own local str that hides this field.
    ''' </summary>
    Private str As String
    ''' <summary>
    ''' Current screen. Starts at MENU, so OK does nothing until a sub-screen has been entered.
    ''' </summary>
    Private intSts As STS = STS.MENU
    ''' <summary>
    ''' Declared as Object but compared with True in the ESC branch. When it is True, one ESC press
    ''' only clears it and does not restart the unit.
    ''' </summary>
    Public gblnAppoggio As Object = False
    ''' <summary>
    ''' Each value is both a button Tag (set in Init) and a command code passed to OnKey. BTNRESET
    ''' is given to no button in Init, so it is reached only through the 7 key.
    ''' </summary>
    Public Enum CTL
        BTNINSTALL = 0
        BTNUPGRADE = 1
        BTNBACKUP = 2
        BTNDATETIME = 3
        BTNSN = 4
        BTNRESTORE = 5
        BTNOK = 6
        BTNESC = 7
        BTNRESET = 8
    End Enum
    ''' <summary>
    ''' Negative values keep these debug codes apart from the CTL codes 0–8.
    ''' </summary>
    Public Enum CTLBASE
        BTNESC = -1
        BTNTEST = -2
        LSTDBG = -5
    End Enum

    Private Enum STS
        MENU = 0
        SN = 1
        DATETIME = 2
        RESTORE = 3
    End Enum

    ''' <summary>
    ''' Reads the command from the Tag of the button that was clicked. ESC (-1) closes the form, and
    ''' TEST (-2) takes no action.
    ''' </summary>
    Public Sub BtnDbg_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intTag As Integer = CInt(CType(sender, System.Windows.Forms.Button).Tag)
        Select Case intTag
            Case CTLBASE.BTNESC
                Me.Close()
            Case CTLBASE.BTNTEST
        End Select
    End Sub

    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

    End Sub


    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    End Sub

#Region "LOAD"

    ''' <summary>
    ''' The Static flag makes the one-time setup run only on the first Load. The folder checks
    ''' further down run on every Load.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Static Dim bln As Boolean = True
        If bln Then
            bln = False

            ' Init must run before any click or key event, because btn_Click relies on the Tags
            ' that Init assigns.
            Init()

            fmsgWin = New fmsgWindow(Me)
            ' With the privileged password, the title is upper-cased. Without it, the title is
            ' lower-cased and both span fields are zeroed.
            If CurrentPassword = "47273" Then
                Me.Text = Me.Text.ToUpper & " " & modMain.gstrRelApp
            Else
                Me.Text = Me.Text.ToLower & " " & modMain.gstrRelApp
                intHHspan = 0
                intMMspan = 0
            End If
        End If


        Dim fNewVersionPrg As String = "\SDMemory\updOS.exe"
        Dim fNewVersionOS As String = "\SDMemory\i\nk.bin"
        Dim fNewVersionFileDesc As String = "\SDMemory\os.txt"

        picLogo.Focus()

        ' Only sets the splash flag. Nothing here clears it when the bitmap is absent.
        If File.Exists("NANDFlash\ac\splash.bmp") Then modMain.gblnSplashPresent = True

        ' Creates the application folder when it is missing, then checks again so that the
        ' emptiness test below runs only if the folder really exists.
        Dim blnExist As Boolean = Directory.Exists("NANDFlash\ac\")
        If Not blnExist Then
            Directory.CreateDirectory("NANDFlash\ac\")
            blnExist = Directory.Exists("NANDFlash\ac\")
        End If
        If blnExist Then
            Dim aList = Directory.GetFiles("NANDFlash\ac\")
            ' An empty application folder marks the unit as empty. The Install branch of OnKey
            ' reads gblnUnitEmpty.
            If aList.Length = 0 Then
                If File.Exists("NANDFlash\ac\FullPackageVers.txt") = False Then
                    modMain.gblnUnitEmpty = True
                End If
            End If
        End If

    End Sub

#End Region

#Region "PAINT"

    ''' <summary>
    ''' Runs the first Layout on the first paint rather than in Load, when the controls already have
    ''' their real positions. The Static flag stops later repaints from resetting the screen.
    ''' </summary>
    Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Static Dim bln As Boolean = True
        If bln Then
            bln = False
            Layout()
        End If
    End Sub

#End Region

#Region "KEYUP"

    ''' <summary>
    ''' Escape works only while cmd0 is enabled, so hiding cmd0 after an OS update also blocks the
    ''' key. Enter is always sent as OK, and on the MENU screen OK has no action.
    ''' </summary>
    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape AndAlso cmd0.Enabled Then OnKey(CTL.BTNESC)
        If e.KeyCode = Keys.Enter Then OnKey(CTL.BTNOK)

        Select Case e.KeyCode
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down
                OnKey(e.KeyCode)
            ' The digit keys mirror the menu buttons and respect each button's Enabled state. The
            ' exception is 7 (reset), which is sent without any check.
            Case Keys.D1
                If btn1.Enabled Then OnKey(CTL.BTNINSTALL)
            Case Keys.D2
                If btn2.Enabled Then OnKey(CTL.BTNUPGRADE)
            Case Keys.D3
                If btn3.Enabled Then OnKey(CTL.BTNBACKUP)
            Case Keys.D4
                If btn4.Enabled Then OnKey(CTL.BTNDATETIME)
            Case Keys.D5
                If btn5.Enabled Then OnKey(CTL.BTNSN)
            Case Keys.D6
                If btn6.Enabled Then OnKey(CTL.BTNRESTORE)
            Case Keys.D7
                OnKey(CTL.BTNRESET)
            Case Keys.D0
                ' SkipInputBox is False only on the MENU screen, because Layout sets it True for
                ' SN and DATETIME. This keeps 0 typed into an edit field from opening the password
                ' dialog.
                If Not SkipInputBox Then
                    ' Key preview is turned off while the modal dialog runs, so the form's KeyUp
                    ' does not react to keys typed into the password box. It is turned back on
                    ' afterwards.
                    Me.KeyPreview = False

                    fPsw = New frmPsw
                    fPsw.ShowDialog()

                    If CurrentPassword = "47273" Then
                        MessageBox.Show("You can manage all settings. Press Ok to continue", "Password OK", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                    Else
                        MessageBox.Show("Press Ok to continue", "Wrong Password", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    End If
                    Application.DoEvents()
                    Me.KeyPreview = True
                End If
            Case Keys.F6
                ' The label is shown and the form refreshed by hand because DataBaseAutoEnable
                ' blocks the UI thread. Without Refresh the label would never be painted.
                Label1.Text = "Gas DataBase Enable in progress..."
                Label1.Visible = True
                Me.Refresh()
                DataBaseAutoEnable()
                Label1.Visible = False
                Me.Refresh()
            Case Keys.F12
                ' Calls SoftwareProtection in mode 1 with the header's database type and version.
                ' It then waits about 2 seconds, pumping messages before and after, before
                ' confirming the cancel.
                SoftwareProtection("", 1, uHead.TypeDB, uHead.VersioneDB)
                Application.DoEvents()
                Thread.Sleep(2000)
                Application.DoEvents()
                MessageBox.Show("Gas DataBase enable canceled" & Chr(10) & "Press OK to continue", "Gas DataBase RESET", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End Select

    End Sub

    ''' <summary>
    ''' One handler serves the serial field and all five date/time fields. Enter in any of them
    ''' confirms the current sub-screen through OnKey.
    ''' </summary>
    Private Sub txtmSn_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtmSn.KeyUp, txtmMM.KeyUp, txtmHH.KeyUp, txtmYY.KeyUp, txtmMO.KeyUp, txtmDD.KeyUp
        Select Case e.KeyCode
            Case Keys.Enter
                OnKey(CTL.BTNOK)
        End Select
    End Sub

#End Region

#Region "BTN CLICK"

    ''' <summary>
    ''' Every menu and command button shares this handler. The Tag set in Init is cast to CTL and
    ''' passed on, so a button without a Tag would fail the cast.
    ''' </summary>
    Private Sub btn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _
        btn1.Click, btn2.Click, btn3.Click, btn4.Click, btn5.Click, btn6.Click, cmd0.Click, cmd1.Click
        Dim ctlKey As CTL = CType(CType(sender, System.Windows.Forms.Button).Tag, CTL)
        OnKey(ctlKey)
    End Sub

    ''' <summary>
    ''' Central command dispatcher. quale is a CTL value (or 8 for reset), and its meaning depends
    ''' on intSts. Most commands act only on the MENU screen, while OK acts only on the sub-screens.
    ''' </summary>
    Private Sub OnKey(ByVal quale As Integer)
        Dim klick As Integer
        Select Case quale
            Case CTL.BTNOK '"OK"
                Select Case intSts
                    Case STS.DATETIME
                        ' SetDateTime both validates the fields and writes the clock. The screen
                        ' returns to MENU only on success, so after an error the user stays on the
                        ' date fields to correct them.
                        bln = SetDateTime()
                        If bln Then
                            MessageBox.Show(lng_Gets(modLingue.IDS.Set_Date_Time_Ok))

                            intSts = STS.MENU
                            Layout()
                            picLogo.Focus()
                        Else
                            MessageBox.Show(lng_Gets(modLingue.IDS.Set_Date_Time_Error))
                        End If
                    Case STS.SN
                        Try

                            str = txtmSn.Text
                            ' The validator is always run, but the two all-X placeholder values of
                            ' 9 and 11 characters are accepted whatever it returns.
                            bln = SetSerialNumber(str)
                            If str = "XXXXXXXXXXX" Or str = "XXXXXXXXX" Then bln = True
                            If bln Then

                                gstrSerialNumber = str
                                gstrSerialNumber_display = gstrSerialNumber
                                ' A 9-character serial is padded to 11 before being written. For
                                ' example, 123456789 is stored as 123456789XX.
                                ' gstrSerialNumber_display keeps the 9 characters shown to the
                                ' user.
                                If str.Length = 9 Then
                                    gstrSerialNumber = str & "XX"
                                Else
                                    gstrSerialNumber = str
                                End If
                                io_IoUtility(IOUTILITY.WRSN, gstrSerialNumber, 0, -1, -1)

                                MessageBox.Show(lng_Gets(modLingue.IDS.Set_SN_Ok) & Chr(13) & Chr(10) & gstrSerialNumber_display)
                                txtmSn.Text = gstrSerialNumber_display
                            Else
                                ' On rejection the text box gets back the value saved when the SN
                                ' screen was entered.
                                txtmSn.Text = serialNumberBackup
                                MessageBox.Show(lng_Gets(modLingue.IDS.Set_SN_Error) & Chr(13) & Chr(10) & lng_Gets(modLingue.IDS.Riprovare))
                            End If
                            ' The screen returns to MENU whether the serial was accepted or not.
                            intSts = STS.MENU
                            Layout()
                            picLogo.Focus()
                        Catch ex As Exception
                            MessageBox.Show(ex.ToString)
                        End Try


                    Case STS.RESTORE
                        ' Static across calls. The value -2 marks that a serial mismatch was just
                        ' reported, and the next OK on this screen is then consumed: it resets the
                        ' marker and does nothing else.
                        Static Dim intLstSel As Integer = -1
                        Dim str As String

                        If intLstSel = -2 Then
                            intLstSel = -1
                            Exit Sub
                        End If
                        intLstSel = fMain.lst.SelectedIndex
                        ' Reads the selected folder name from the list filled by Layout. Layout
                        ' selects index 0 on entry, so an index is always present when the list
                        ' has entries.
                        str = fMain.lst.Items.Item(intLstSel)
                        'Controlliamo se il numero di serie dell'AC è quello della cartella di Backup
                        If str.Length > "XXXXXXXXXXX".Length Then str = str.Substring(0, "XXXXXXXXXXX".Length)
                        ' Only the first 11 characters of the folder name are compared, ignoring
                        ' case. For example, folder 12345678901_old becomes 12345678901 and must
                        ' equal gstrSerialNumber.
                        If str.ToLower = gstrSerialNumber.ToLower Then                                  'SI ... PROCEDIAMO CON IL RESTORE
                            str = fMain.lst.Items.Item(intLstSel)
                            ' The full folder name, not the truncated one, is used to build the
                            ' recovery path.
                            Dim strTmp = "SDMemory\r\" & str & "\"
                            gidRetVal = app_Recovery(strTmp)
                            MessageBox.Show(lng_Gets(modLingue.IDS.Restore_completed))
                            intSts = STS.MENU
                            Layout()
                            picLogo.Focus()
                        Else                                                                            'NO!!! SN DIVERSO IN CARTELLA BACKUP
                            MessageBox.Show(lng_Gets(modLingue.IDS.Unit_SN_not_match))
                            intLstSel = -2
                        End If

                End Select


            Case CTL.BTNESC   '"ESC"
                Select Case intSts
                    Case STS.MENU
                        ' On MENU, ESC leaves the tool. All controls are hidden and the background
                        ' turned black before the message, so nothing from the menu stays on
                        ' screen while the unit resets.
                        If gblnAppoggio = True Then
                            gblnAppoggio = False
                        Else

                            ' ESCAPE O INDIETRO NEL MENU PRINCIPALE
                            For Each ctrl As Control In Me.Controls
                                ctrl.Visible = False
                            Next
                            Me.BackColor = Color.Black

                            ' The message text depends on whether the OS identifier equals one of
                            ' the two strings listed here.
                            If gstrOSUnit = "AC788 31/05/2013 19.23" Or gstrOSUnit = "AC788 17/09/2010 10.35" Then
                                MessageBox.Show(lng_Gets(modLingue.IDS.Extract_sd_card), "")
                            Else
                                MessageBox.Show(lng_Gets(modLingue.IDS.Press_ok_to_start_app), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                            End If
                            ' A forced reset is requested through the power-state call. Close runs
                            ' only if that call returns.
                            Call SetSystemPowerState(Nothing, EXITFLAG.POWER_STATE_RESET, EXITFLAG_OPTION.POWER_FORCE)
                            Me.Close()

                        End If
                    ' From any sub-screen, ESC discards the edits and goes back to the menu.
                    Case STS.SN, STS.DATETIME, STS.RESTORE
                        ' INDIETRO NELLE IMPOSTAZIONI
                        intSts = STS.MENU
                        Layout()
                        picLogo.Focus()

                End Select


            Case CTL.BTNINSTALL   '"INSTALL"
                Select Case intSts
                    Case STS.MENU
                        ' Return codes from the packet check: 0 allows installation, and -1 to -5
                        ' pick one of the error messages in the Else branch below.
                        klick = app_Control_Packet_Versions()                         ' Ver. PROGRAMMA = Ver. OS  OK
                        If CurrentPassword = "47273" And (gblnUnitEmpty Or gstrAppVers.IndexOf("SPARE_PART") = 0) Then
                            klick = 0
                        End If
                        klick = 0

                        If klick = 0 Then
                            ' Buttons are disabled before the long steps so that no second command
                            ' can start. Layout re-enables them afterwards through
                            ' StatusCommandButton.
                            AllMenuButtonDisabled()

                            Label1.Visible = True
                            fMain.Refresh()

                            ' The bar is advanced by hand: 51 steps of 30 ms bring it from 0 to
                            ' 51, the OS check runs, and then 49 more steps bring it to exactly
                            ' 100, its Maximum. Any extra step would exceed Maximum.
                            fMain.pb.Maximum = 100
                            fMain.pb.Value = 0
                            fMain.pb.Visible = True

                            For I = 0 To 50
                                Thread.Sleep(30)
                                fMain.pb.Value += 1
                            Next

                            app_Check_and_Update_OS()   ' In (G) Legge il SW di Installazione: se riconosce un OS nuovo lancia l'update 
                            '                           ' In (S) Additional operation in installation

                            For I = 51 To 99
                                Thread.Sleep(30)
                                fMain.pb.Value += 1
                            Next


                            gidRetVal = app_Install()   ' Fuori su S

                            ' Passing quale (0) makes Layout disable the Install button after
                            ' StatusCommandButton has re-enabled it.
                            Layout(quale)
                            Label1.Visible = False
                            ' After an OS update, both command buttons are hidden and disabled, so
                            ' ESC (which needs cmd0 enabled) cannot start the application.
                            ' Otherwise ESC is offered.
                            If gblnOSUpdated Then
                                cmd0.Enabled = False
                                cmd1.Enabled = False
                                cmd0.Visible = False
                                cmd1.Visible = False

                                Label1.Text = "Remove SD Card and Reboot unit"

                            Else
                                cmd0.Enabled = True
                                cmd0.Visible = True
                                Label1.Text = "Press ESC to launch application"
                            End If

                            Label1.Visible = True
                            fMain.Refresh()
                            If gblnOSUpdated Then Label1.Text = "Installation completed succesfully!"
                        Else
                            Select Case klick
                                Case -5
                                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Packet_Wrong) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                                Case -1
                                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Packet_Hardware_mismatch) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                                Case -2
                                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Packet_OS_mismatch) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                                Case -3
                                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Packet_App_mismatch) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                                Case -4
                                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Packet_OS_and_App_mismatch) & vbLf & _
                                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                            End Select
                        End If
                End Select


            Case CTL.BTNUPGRADE   '"UPGRADE"
                Select Case intSts
                    Case STS.MENU
                        ' The button is disabled first, and then Layout(1) disables Upgrade again
                        ' after the menu is rebuilt.
                        AllMenuButtonDisabled()
                        gidRetVal = app_Upgrade()
                        Layout(quale)
                End Select

            Case CTL.BTNBACKUP   '"BACKUP"
                Select Case intSts
                    Case STS.MENU
                        ' Same pattern as Upgrade. Layout(2) leaves Backup disabled once it has
                        ' run.
                        AllMenuButtonDisabled()
                        gidRetVal = app_Backup()
                        Layout(quale)
                End Select

            Case CTL.BTNDATETIME   '"DateTime"
                ' Both branches do the same thing: enter the date/time screen and place the cursor
                ' on the day field.
                If CurrentPassword = "47273" Then
                    Select Case intSts
                        Case STS.MENU
                            intSts = STS.DATETIME
                            Layout()

                            txtmDD.Focus()
                    End Select
                Else
                    'NEWUNIT -> RIPROGRAMMA DATA E SN
                    Select Case intSts
                        Case STS.MENU
                            intSts = STS.DATETIME
                            Layout()
                            txtmDD.Focus()
                    End Select

                End If


            Case CTL.BTNSN   '"SN"
                ' Both branches enter the SN screen the same way. The current text is saved in
                ' serialNumberBackup so that a rejected entry can be undone in the OK branch.
                If CurrentPassword = "47273" And (txtmSn.Text = "XXXXXXXXXXX" Or txtmSn.Text = "XXXXXXXXX" Or txtmSn.Text = "") Then
                    Select Case intSts
                        Case STS.MENU
                            intSts = STS.SN
                            serialNumberBackup = txtmSn.Text
                            Layout()
                            txtmSn.Focus()
                    End Select
                Else
                    Select Case intSts
                        Case STS.MENU
                            intSts = STS.SN
                            serialNumberBackup = txtmSn.Text
                            Layout()
                            txtmSn.Focus()
                    End Select
                End If


            Case CTL.BTNRESTORE   '"RESTORE"
                Select Case intSts
                    Case STS.MENU
                        ' Layout fills the folder list for this screen. The Restore button is
                        ' enabled only when SDMemory\r\ has at least one subfolder, so the list is
                        ' never empty here.
                        intSts = STS.RESTORE
                        Layout()
                End Select

            ' Literal 8 is CTL.BTNRESET, sent by the 7 key. Both password branches run the same
            ' confirmed backup followed by a reset.
            Case 8
                If CurrentPassword = "47273" And gstrAppVers.IndexOf("SPARE_PART") = 0 Then
                    Select Case intSts
                        Case STS.MENU
                            Dim answerBtn As DialogResult = MessageBox.Show("ATTENTION!!" & Chr(10) + "DELETE ALL FILE IN AC FOLDER!" & Chr(10) + "CONTINUE?", "RESET", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                            If answerBtn = DialogResult.Yes Then
                                ' Faccio backup e poi reset degli AC Files
                                Try
                                    ' A backup is always taken before app_Reset. If either call
                                    ' throws, the generic failure message is shown and Layout is
                                    ' not called, so the menu buttons stay disabled.
                                    fMain.Refresh()
                                    AllMenuButtonDisabled()
                                    gidRetVal = app_Backup()
                                    gidRetVal = app_Reset()
                                    MessageBox.Show("Reset Completed!", "RESET", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                                    Layout()
                                Catch
                                    MessageBox.Show("Reset Failed!")
                                End Try
                            End If
                    End Select
                Else
                    Select Case intSts
                        Case STS.MENU
                            Dim answerBtn As DialogResult = MessageBox.Show("ATTENTION!!" & Chr(10) + "DELETE ALL FILE IN AC FOLDER!" & Chr(10) + "CONTINUE?", "RESET", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                            If answerBtn = DialogResult.Yes Then
                                ' Faccio backup e poi reset degli AC Files
                                Try
                                    fMain.Refresh()
                                    AllMenuButtonDisabled()
                                    gidRetVal = app_Backup()
                                    gidRetVal = app_Reset()
                                    MessageBox.Show("Reset Completed!", "RESET", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                                    Layout()
                                Catch
                                    MessageBox.Show("Reset Failed!")
                                End Try
                            End If
                    End Select
                End If


        End Select

    End Sub

#End Region

#Region "INIT LAYOUT"

    ''' <summary>
    ''' Gives each button the CTL value that btn_Click passes to OnKey. The serial field starts with
    ''' the display form of the stored serial.
    ''' </summary>
    Private Sub Init()
        ' BTN
        btn1.Tag = CTL.BTNINSTALL
        btn2.Tag = CTL.BTNUPGRADE
        btn3.Tag = CTL.BTNBACKUP
        btn4.Tag = CTL.BTNDATETIME
        btn5.Tag = CTL.BTNSN
        btn6.Tag = CTL.BTNRESTORE
        cmd0.Tag = CTL.BTNESC
        cmd1.Tag = CTL.BTNOK


        txtmSn.Text = gstrSerialNumber_display

        ' TMR
        tmr = New System.Windows.Forms.Timer
        tmr.Enabled = False
        tmr.Interval = 5000
    End Sub

    ''' <summary>
    ''' Rebuilds the controls for intSts. quale tells which menu button to leave disabled after an
    ''' operation: 0 for Install, 1 for Upgrade, 2 for Backup, and the default -1 for none.
    ''' </summary>
    Private Sub Layout(Optional ByVal quale As Integer = -1)
        ' LAYOUT ID
        Static Dim blnOne As Boolean = True
        If blnOne Then

            blnOne = False

            txtmDD.Top = btn4.Top
            txtmMO.Top = btn4.Top
            txtmYY.Top = btn4.Top
            txtmHH.Top = btn4.Top
            txtmMM.Top = btn4.Top
            txtmSn.Top = btn5.Top
            SkipInputBox = False
        End If
        ' LAYOUT (STATUS)

        lblMsg.Visible = False
        lst.Visible = False

        Select Case intSts
            Case STS.MENU
                ' The enabled state comes from the folder probes in StatusCommandButton, and the
                ' quale cases then override it for the operation just completed.
                StatusCommandButton()
                Select Case quale
                    Case 0
                        btn1.Enabled = False
                    Case 1
                        btn2.Enabled = False
                    Case 2
                        btn3.Enabled = False
                End Select
                txtmSn.BackColor = Color.Gray
                txtmDD.BackColor = Color.Gray
                txtmMO.BackColor = Color.Gray
                txtmYY.BackColor = Color.Gray
                txtmHH.BackColor = Color.Gray
                txtmMM.BackColor = Color.Gray
                txtmDD.Visible = False
                txtmMO.Visible = False
                txtmYY.Visible = False
                txtmHH.Visible = False
                txtmMM.Visible = False
                cmd1.Visible = False
                picLogo.Focus()
                txtmSn.Enabled = True
                SkipInputBox = False

            Case STS.SN
                AllMenuButtonDisabled()
                txtmSn.BackColor = Color.Black
                txtmDD.BackColor = Color.Gray
                txtmMO.BackColor = Color.Gray
                txtmYY.BackColor = Color.Gray
                txtmHH.BackColor = Color.Gray
                txtmMM.BackColor = Color.Gray
                txtmDD.Visible = False
                txtmMO.Visible = False
                txtmYY.Visible = False
                txtmHH.Visible = False
                txtmMM.Visible = False
                cmd1.Visible = True
                ' SkipInputBox = True lets the 0 key be typed into the field instead of opening
                ' the password dialog.
                SkipInputBox = True
            Case STS.DATETIME
                AllMenuButtonDisabled()
                txtmDD.Visible = True
                txtmMO.Visible = True
                txtmYY.Visible = True
                txtmHH.Visible = True
                txtmMM.Visible = True

                Dim Y As Integer
                Dim Mo As Integer
                Dim D As Integer
                Dim H As Integer
                Dim Mi As Integer
                Dim S As Integer

                ' Reads the hardware clock, but the fields below are filled from the system clock
                ' Now. The DateTime built from the hardware values is discarded, and invalid
                ' values are ignored by the empty Catch.
                io_IoUtility(IOUTILITY.RDDATE, "1", Y, Mo, D)
                io_IoUtility(IOUTILITY.RDTIME, "1", H, Mi, S)

                Try
                    Dim DatOra As DateTime = New DateTime(Y, Mo, D, H, Mi, S)
                Catch
                End Try

                ' Each field is zero-padded to its width. For example, day 7 becomes 07 and the
                ' year keeps its four digits.
                txtmDD.Text = Now.Day.ToString.PadLeft(2, "0"c)
                txtmMO.Text = Now.Month.ToString.PadLeft(2, "0"c)
                txtmYY.Text = Now.Year.ToString.PadLeft(4, "0"c)
                txtmHH.Text = Now.Hour.ToString.PadLeft(2, "0"c)
                txtmMM.Text = Now.Minute.ToString.PadLeft(2, "0"c)

                txtmDD.BackColor = Color.Black
                txtmMO.BackColor = Color.Black
                txtmYY.BackColor = Color.Black
                txtmHH.BackColor = Color.Black
                txtmMM.BackColor = Color.Black
                txtmSn.BackColor = Color.Gray
                txtmSn.Enabled = False
                cmd1.Visible = True
                SkipInputBox = True
            Case STS.RESTORE
                ' Subfolder names are sorted by app_BubbleSort and then listed without the parent
                ' path.
                Dim aList() As String = Directory.GetDirectories("SDMemory\r\")
                Call app_BubbleSort(aList)
                AllMenuButtonDisabled()
                fMain.lst.Items.Clear()
                For I = 0 To aList.Length - 1
                    ' TrimStart: Mono joins the folder and the name with a '/'.
                    fMain.lst.Items.Add(aList(I).Substring("SDMemory\r\".Length).TrimStart("/"c))
                Next
                ' Index 0 is selected so that OK always has an entry to read. StatusCommandButton
                ' allows this screen only when at least one folder exists.
                fMain.lst.SelectedIndex = 0
                fMain.lst.Visible = True
                fMain.lst.BringToFront()
                fMain.lst.Focus()
                cmd1.Visible = True

        End Select
    End Sub
#End Region


#Region "BUTTON"

    ''' <summary>
    ''' Disables only the six menu buttons. cmd0 and cmd1 are left unchanged.
    ''' </summary>
    Private Sub AllMenuButtonDisabled()
        btn1.Enabled = False
        btn2.Enabled = False
        btn3.Enabled = False
        btn4.Enabled = False
        btn5.Enabled = False
        btn6.Enabled = False
    End Sub

    ''' <summary>
    ''' Recomputes every menu button from the files present. It overwrites the global gidRetVal
    ''' along the way, so callers must not rely on its earlier value.
    ''' </summary>
    Private Sub StatusCommandButton()
        '------------
        'CTL.BTNINSTALL
        '------------
        btn1.Enabled = False

        ' Install needs SDMemory\i\ to hold Ac788App.exe.
        gidRetVal = app_ExistDir("SDMemory\i\")
        If gidRetVal = RETVAL.Ok Then
            gidRetVal = app_ExistFile("SDMemory\i\Ac788App.exe")
            If gidRetVal = RETVAL.Ok Then
                btn1.Enabled = True
            End If
        End If

        gidRetVal = app_ExistDir("NANDFlash\ac\")
        If gidRetVal <> RETVAL.Ok Then
            btn1.Text = "INSTALL"
        Else
            btn1.Text = "INSTALL"
        End If

        ' Any file at the top level of NANDFlash\ then disables Install. Subfolders such as ac\ do
        ' not count, because only files are listed.
        Dim folderInstall() As String = Directory.GetFiles("NANDFlash\")
        Select Case folderInstall.Length
            Case Is <> 0
                btn1.Enabled = False
            Case 0
        End Select


        '------------
        'CTL.BTNUPGRADE
        '------------
        btn2.Enabled = False

        gidRetVal = app_ExistDir("SDMemory\u\")
        If gidRetVal = RETVAL.Ok Then
            gidRetVal = app_ExistFiles("SDMemory\u\", "*.*")
            If gidRetVal = RETVAL.Ok Then
                btn2.Enabled = True
            End If
        End If
        '------------
        'CTL.BTNBACKUP
        '------------
        btn3.Enabled = False

        ' Backup is possible only when the application executable is already on flash.
        If app_ExistFile("NANDFlash\ac\Ac788App.exe") = RETVAL.Ok Then btn3.Enabled = True

        '------------
        'CTL.BTNDATETIME
        '------------
        '------------
        'CTL.BTNSN
        '------------
        If gblnIoOk = True Then
            btn4.Enabled = True
            btn5.Enabled = True
        Else
            btn4.Enabled = False
            btn5.Enabled = False
        End If

        '------------
        'CTL.BTNRESTORE
        '------------
        btn6.Enabled = False
        gidRetVal = app_ExistDir("SDMemory\r\")
        ' CARTELLA DI RESTORE
        If gidRetVal = RETVAL.Ok Then
            ' ESISTE
            Dim aList() As String = Directory.GetDirectories("SDMemory\r\")
            ' Restore needs at least one backup subfolder. This also guarantees the non-empty list
            ' that Layout relies on.
            If aList.Length > 0 Then
                btn6.Enabled = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Lets other code have pending window messages processed during long operations.
    ''' </summary>
    Public Sub Done()
        Application.DoEvents()
    End Sub

#End Region
    'pnlMsgBox

    Private Sub pnlMsgBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        'PAINT SOTTO IL BORDO DEI CAMPI LETTURA
        Dim rect As Rectangle = e.ClipRectangle
        ' The rectangle is shrunk by one pixel because DrawRectangle draws the right and bottom
        ' edges on Width and Height. Without the shrink those edges would fall outside the area.
        rect.Width -= 1
        rect.Height -= 1
        Dim MyPen As Pen = New Pen(Color.Black)

        'DISEGNA IL BORDO DEL RETTANGOLO DEL CAMPO LETTURA
        e.Graphics.DrawRectangle(MyPen, rect)

        'SOTTO LA LINEA DEL CAMPO LETTURA : PAINT DI 2 LINEE PER INTERCETTARE LO SPESSORE
        MyPen.Color = Color.Black
        ' Redraws the bottom and right edges one pixel further in, which thickens them to two
        ' pixels.
        e.Graphics.DrawLine(MyPen, rect.X + 2, rect.Y + rect.Height - 1, rect.X + rect.Width - 1, rect.Y + rect.Height - 1)
        e.Graphics.DrawLine(MyPen, rect.X + rect.Width - 1, rect.Y + 2, rect.X + rect.Width - 1, rect.Y + rect.Height - 1)
        MyPen.Dispose()
        '==============================================================================================================

    End Sub

    ''' <summary>
    ''' Validates only the format of the serial and writes nothing. The Select Case has only Case
    ''' Else, so its body always runs. Any length other than 9 or 11 returns False.
    ''' </summary>
    Private Function SetSerialNumber(ByVal strSN As String) As Boolean

        Dim bln As Boolean
        Dim k As Integer
        Dim t As String
        Dim retVal As Boolean = False

        Select Case strSN
            Case Else
                ' Example: A12001002BC passes. A is not a space, 12 ≥ 10, 001 > 0, 002 > 0, and BC
                ' is not two spaces. A000 group in either triple fails, because k must be greater
                ' than zero.
                If strSN.Length = 11 Then
                    ' Serial Number ( 11 caratteri )
                    bln = True

                    ' Primo Carattere (vuoto)
                    t = strSN.Substring(0, 1)
                    If t = " " Then
                        bln = False
                    End If

                    ' Secondo e Terzo Characters ( 10 - 99 )
                    If bln Then
                        bln = False
                        t = strSN.Substring(1, 2)
                        ' The characters must pass app_IsNumericString before CInt converts them.
                        ' Values 00 to 09 are rejected by the k >= 10 test.
                        If app_IsNumericString(t) Then
                            k = CInt(t)
                            If k >= 10 Then
                                bln = True
                            End If
                        End If
                    End If

                    ' Quarto-Quinto-Sesto Characters ( 000 - 999 )
                    If bln Then
                        bln = False
                        t = strSN.Substring(3, 3)
                        If app_IsNumericString(t) Then
                            k = CInt(t)
                            If k > 0 Then
                                bln = True
                            End If
                        End If
                    End If

                    ' Settimo-Ottavo-Nono Characters ( 000 - 999 )
                    If bln Then
                        bln = False
                        t = strSN.Substring(6, 3)
                        If app_IsNumericString(t) Then
                            k = CInt(t)
                            If k > 0 Then
                                bln = True
                            End If
                        End If
                    End If

                    ' Decimo-Undecimo Character ( vuoto )
                    If bln Then
                        ' Only two spaces are rejected here, so any other pair of characters,
                        ' letters included, passes.
                        t = strSN.Substring(9, 2)
                        If t = "  " Then
                            bln = False
                        End If
                    End If

                ElseIf strSN.Length = 9 Then
                    ' Serial Number ( 9 caratteri )
                    Dim p As String = Trim(strSN)
                    If app_IsNumericString(p) Then
                        bln = True
                    End If
                End If
        End Select

        retVal = bln

        Return retVal
    End Function

    ''' <summary>
    ''' Checks the fields in order: day 1–31, month 1–12, year 2000–2049, minute 0–59, hour 0–23. It
    ''' stops at the first failure. Seconds are always 0.
    ''' </summary>
    Private Function SetDateTime() As Boolean
        Dim bln As Boolean
        Dim intY, intMo, intD, intH, intMi, intS As Integer

        intS = 0
        bln = False
        Try
            Dim strNum = txtmDD.Text.TrimEnd(" "c)
            If app_IsNumericString(strNum) Then
                Dim intAp = CInt(strNum)
                ' IIf returns Object, and the result is converted back to Boolean for bln.
                bln = IIf((intAp > 0) And (intAp < 32), True, False)
                If bln Then intD = intAp
            End If
            If bln Then
                strNum = txtmMO.Text.TrimEnd(" "c)
                bln = False
                If app_IsNumericString(strNum) Then
                    Dim intAp = CInt(strNum)
                    bln = IIf((intAp > 0) And (intAp < 13), True, False)
                    If bln Then intMo = intAp
                End If
            End If
            If bln Then
                strNum = txtmYY.Text.TrimEnd(" "c)
                bln = False
                If app_IsNumericString(strNum) Then
                    Dim intAp = CInt(strNum)
                    bln = IIf((intAp > 1999) And (intAp < 2050), True, False)
                    If bln Then intY = intAp
                End If
            End If
            If bln Then
                strNum = txtmMM.Text.TrimEnd(" "c)
                bln = False
                If app_IsNumericString(strNum) Then
                    Dim intAp = CInt(strNum)
                    bln = IIf((intAp >= 0) And (intAp < 60), True, False)
                    If bln Then intMi = intAp
                End If
            End If
            If bln Then
                strNum = txtmHH.Text.TrimEnd(" "c)
                bln = False
                If app_IsNumericString(strNum) Then
                    Dim intAp = CInt(strNum)
                    bln = IIf((intAp >= 0) And (intAp < 24), True, False)
                    If bln Then intH = intAp
                End If
            End If
        Catch
            bln = False
        End Try

        ' Writes date and time through the IO layer, then passes the same variables to the read
        ' calls before the system clock is set from them.
        If bln Then
            io_IoUtility(IOUTILITY.WRDATE, "1", intY, intMo, intD)
            io_IoUtility(IOUTILITY.WRTIME, "1", intH, intMi, intS)

            io_IoUtility(IOUTILITY.RDDATE, "1", intY, intMo, intD)
            io_IoUtility(IOUTILITY.RDTIME, "1", intH, intMi, intS)


            Try
                ' Per-field checks do not catch impossible dates. For example, day 31 with month 2
                ' passes them, and this constructor then throws ArgumentOutOfRangeException, which
                ' makes the function return False. Any other exception shows the error message but
                ' leaves bln True.
                Dim DatOra As DateTime = New DateTime(intY, intMo, intD, intH, intMi, intS)
                ' Sets the system date and time.
                app_SetSystemClock(DatOra)
            Catch ex As ArgumentOutOfRangeException
                bln = False
            Catch
                MessageBox.Show(lng_Gets(modLingue.IDS.Set_Date_Time_Error))
            End Try

        End If
        Return bln
    End Function

    ''' <summary>
    ''' Fills the five outputs from dtApp only when the privileged password is not in use. Otherwise
    ''' they keep whatever the caller passed. The 00 format pads single digits (5 becomes 05) and
    ''' leaves a four-digit year whole.
    ''' </summary>
    Private Sub DammiDataOra(ByRef strD As String, ByRef strM As String, ByRef strY As String, ByRef strH As String, ByRef strMi As String)
        If CurrentPassword <> "47273" Then
            strD = String.Format("{0:00}", dtApp.Day)
            strM = String.Format("{0:00}", dtApp.Month)
            strY = String.Format("{0:00}", dtApp.Year)
            strH = String.Format("{0:00}", dtApp.Hour)
            strMi = String.Format("{0:00}", dtApp.Minute)
        End If
    End Sub
    ''' <summary>
    ''' Both span values are zeroed in Load when the privileged password is not set.
    ''' </summary>
    Private intMMspan, intHHspan As Integer
    Private dtApp As DateTime


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Checks the packet, then backs up and installs. The privileged password forces the version
    ''' check result to 0, so the packet errors are skipped.
    ''' </summary>
    Private Sub StartInstall()

        Dim packetFiles As Integer = 0
        Dim ctlResult As Integer
        'CONTROLLA PACKET
        Try
            ' An empty application folder, or any error while listing it, shows the unit-empty
            ' message. The check below still runs afterwards.
            Dim folderUpdates As String() = Directory.GetFiles("NANDFlash\ac\")
            If folderUpdates.Length = 0 Then
                MessageBox.Show(lng_Gets(modLingue.IDS.Unit_empty) & Chr(10) & lng_Gets(modLingue.IDS.Premere_OK_per_continuare))
                packetFiles = 0
            Else
                packetFiles = folderUpdates.Length
            End If
        Catch ex As Exception
            packetFiles = 0
            MessageBox.Show(lng_Gets(modLingue.IDS.Unit_empty) & Chr(10) & lng_Gets(modLingue.IDS.Premere_OK_per_continuare))
        End Try

        ctlResult = app_Control_Packet_Versions()
        If CurrentPassword = "47273" Then
            ctlResult = 0
        End If

        If ctlResult = 0 Then
            AllMenuButtonDisabled()
            ' ESC is disabled and hidden during installation so that the escape path cannot
            ' restart the unit in the middle of an install.
            cmd0.Enabled = False
            cmd0.Visible = False

            MessageBox.Show(lng_Gets(modLingue.IDS.Start_installation) & Chr(10) & _
                lng_Gets(modLingue.IDS.Please_follow_application) & Chr(10) & Chr(10) & _
                lng_Gets(modLingue.IDS.Premere_OK_per_continuare))
            Application.DoEvents()
            Dim answerBtn As Boolean = True
            ' answerBtn is fixed to True, so backup and install always follow the message.
            If answerBtn Then
                app_Backup()
                gidRetVal = app_Install()
                intSts = STS.MENU
                ' Layout(0) returns to the menu with Install disabled, matching the Install branch
                ' of OnKey.
                Layout(0)
            End If
        Else
            ' Uses the same code-to-message mapping as the Install branch of OnKey: -5 wrong
            ' packet, -1 hardware, -2 OS, -3 application, -4 OS and application mismatch.
            Select Case ctlResult
                Case -5 'Errore
                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                    lng_Gets(modLingue.IDS.Packet_Wrong) & vbLf & _
                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Case -1 'Errore
                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                    lng_Gets(modLingue.IDS.Packet_Hardware_mismatch) & vbLf & _
                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Case -2 'Errore
                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                    lng_Gets(modLingue.IDS.Packet_OS_mismatch) & vbLf & _
                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Case -3 'Errore
                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                    lng_Gets(modLingue.IDS.Packet_App_mismatch) & vbLf & _
                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Case -4 'Errore 
                    MessageBox.Show(lng_Gets(modLingue.IDS.Errore) & vbLf & _
                                    lng_Gets(modLingue.IDS.Packet_OS_and_App_mismatch) & vbLf & _
                                    lng_Gets(modLingue.IDS.Premere_OK_per_continuare), "", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End Select

            intSts = STS.MENU
            Layout()
        End If
        picLogo.Focus()
    End Sub

    ''' <summary>
    ''' Bound to the timer created in Init. The body is empty, so ticks have no effect even if the
    ''' timer is enabled.
    ''' </summary>
    Private Sub tmr_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr.Tick

    End Sub
End Class
