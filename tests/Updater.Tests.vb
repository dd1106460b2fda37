' The updater's jobs (002_updAC788) through its own code: the menu keys go to frmMain.OnKey as its
' keys and buttons send them, with the files placed in the unit's SDMemory as a user would. Each
' message box it shows is answered (Yes where it asks) and its text kept. The unit's NANDFlash and
' SDMemory\i, \u, \r are put back after each test; the clock chip and the serial of the device
' library stand-in too.
Public Class UpdaterTests
    Inherits InUnit
    Implements IDisposable

    ''' <summary>
    ''' The serial given to the updater. Backups of this unit are folders named with it, then "_".
    ''' </summary>
    Private Const SN = "A12345678XX"
    ''' <summary>
    ''' These trees are copied away before each test and put back afterwards.
    ''' </summary>
    Private Shared ReadOnly Kept As String() = {"NANDFlash", "SDMemory/i", "SDMemory/u", "SDMemory/r"}
    ''' <summary>
    ''' A new temporary folder for each instance, so the copies of different tests never mix.
    ''' </summary>
    Private ReadOnly keep As String = Path.Combine(Path.GetTempPath(), "upd" & Guid.NewGuid().ToString("N"))
    Private ReadOnly f As updAC788.frmMain
    Private ReadOnly shown As New List(Of String)
    ''' <summary>
    ''' Ticks arrive through the message loop, which a modal message box also runs, so boxes shown
    ''' while Key is running still get answered.
    ''' </summary>
    Private WithEvents answer As New Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        ' The snapshot is taken before the form exists.
        For Each d In Kept : CopyTree(d, Path.Combine(keep, d)) : Next
        Directory.CreateDirectory("NANDFlash/ac/BMPS")                          ' the app's art folder, as on the unit
        updAC788.modMain.gstrSerialNumber = SN
        f = New updAC788.frmMain()
        updAC788.modMain.fMain = f
        ' Show followed by DoEvents lets the form create its handles and finish loading before any
        ' key is sent.
        f.Show()
        Windows.Forms.Application.DoEvents()
        answer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answer.Stop()
        ' The form's message window too: the program ends with it, this test process goes on.
        CType(GetType(updAC788.frmMain).GetField("fmsgWin", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), IDisposable)?.Dispose()
        f.Dispose()
        ' Cleared so the next test starts without the service password given.
        updAC788.modApp.CurrentPassword = ""
        For Each d In Kept
            ' Deleting the whole tree before copying it back also removes files the test added.
            Directory.Delete(d, True)
            CopyTree(Path.Combine(keep, d), d)
        Next
        Directory.Delete(keep, True)
    End Sub

    Private Shared Sub CopyTree(from As String, dest As String)
        Directory.CreateDirectory(dest)
        ' Recursive: the subfolders first, then the files, overwriting any already there.
        For Each d In Directory.GetDirectories(from) : CopyTree(d, Path.Combine(dest, Path.GetFileName(d))) : Next
        For Each s In Directory.GetFiles(from) : File.Copy(s, Path.Combine(dest, Path.GetFileName(s)), True) : Next
    End Sub

    ' A menu key, as frmMain's keys and buttons pass it on.
    Private Sub Key(k As updAC788.frmMain.CTL)
        ' OnKey is private, so it is reached by reflection and given the CTL value as an Integer.
        GetType(updAC788.frmMain).GetMethod("OnKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {CInt(k)})
    End Sub

    ' The user at the unit: reads each message box and presses its first button (OK, Yes); types the
    ' service code on the password keypad.
    Private Sub Answer_Tick(sender As Object, e As EventArgs) Handles answer.Tick
        ' ToList copies the open forms first, because closing a box changes OpenForms during the
        ' loop.
        For Each w In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.Visible).ToList()
            If w.GetType().Name = "MessageBoxForm" Then
                ' The box's text sits in a private field of Mono's message box form and is
                ' recorded before the box is closed.
                shown.Add(CStr(w.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(w)))
                w.DialogResult = Windows.Forms.DialogResult.Yes
            ElseIf TypeOf w Is updAC788.frmPsw AndAlso Not shown.Contains("psw") Then
                shown.Add("psw")
                Dim box = CType(w, updAC788.frmPsw).txtPsw
                For Each c In "47273"
                    ' Key down, character and key up for each digit, the sequence a real keypad
                    ' press sends.
                    Press(box, &H100, AscW(c)) : Press(box, &H102, AscW(c)) : Press(box, &H101, AscW(c))
                Next
                Press(box, &H100, Windows.Forms.Keys.Enter) : Press(box, &H101, Windows.Forms.Keys.Enter)
            End If
        Next
    End Sub

    ' A key message (WM_KEYDOWN, WM_CHAR, WM_KEYUP) reaching a control as from the keypad.
    Private Shared Sub Press(c As Windows.Forms.Control, msg As Integer, code As Integer)
        ' WndProc is called directly with the code in WParam, so the control handles it as it
        ' would a message from the system; c.Handle creates the handle if needed.
        c.GetType().GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {Windows.Forms.Message.Create(c.Handle, msg, New IntPtr(code), IntPtr.Zero)})
    End Sub

    Private Shared Function Serial() As String
        ' Eleven characters, the serial's length: nine digits plus two letters.
        Dim s = Space(11)
        AC788app.modIo.io_IoUtility(AC788app.modIo.IOUTILITY.IOSERIAL_READ, s, 0)
        Return s
    End Function

    Private Shared Function Chip() As DateTime
        Dim y, mo, d, h, mi, s As Integer
        AC788app.modIo.io_IoUtility(AC788app.modIo.IOUTILITY.RDDATE, "1", y, mo, d)
        AC788app.modIo.io_IoUtility(AC788app.modIo.IOUTILITY.RDTIME, "1", h, mi, s)
        ' Both readings come from the chip through the library, so this is the chip's time, not
        ' the system clock's.
        Return New DateTime(y, mo, d, h, mi, s)
    End Function

    Private Shared Function Backups() As String()
        ' Only the backups of this unit's serial count, so a leftover backup of another unit
        ' cannot match.
        Return Directory.GetDirectories("SDMemory/r").Select(Function(d) Path.GetFileName(d)).Where(Function(n) n.StartsWith(SN & "_")).ToArray()
    End Function

    <Fact>
    Public Sub Install_FlashesTheOsBacksUpMovesTheDataAndCopiesThePackage()
        ' An old exe in the app folder, used to check that the backup signs it with the serial.
        File.WriteAllText("NANDFlash/ac/Ac788App.exe", "MZold")
        File.WriteAllText("NANDFlash/ac/data.txt", "d")
        For Each n In {"Ac788App.exe", "Ac788app.ini", "new.dll", "nk.bin", "splash.bmp"} : File.WriteAllText("SDMemory/i/" & n, n) : Next
        ' The OS update libraries go at the card's root; the Finally block removes them from the
        ' card and from Windows.
        For Each n In {"sysupdsdk.dll", "SysUpdate.Dll"} : File.WriteAllText("SDMemory/" & n, n) : Next
        Try
            Key(updAC788.frmMain.CTL.BTNINSTALL)
            Assert.Equal("OS Update" & vbLf & "Don't turn the power off" & vbLf & "until the update procedure" & vbLf & "is completed." & vbLf & "Press OK to continue", shown.Last())
            Assert.True(updAC788.modMain.gblnOSUpdated)                       ' the OS image flashed
            Assert.Equal("Installation completed succesfully!", f.Label1.Text)
            ' The backed-up exe is the serial followed by the old bytes.
            Assert.Equal(SN & "MZold", File.ReadAllText("SDMemory/r/" & Backups().Single() & "/Ac788App.exe"))
            Assert.Equal("d", File.ReadAllText("NANDFlash/data.txt"))          ' the data moved to the flash root
            ' Sorted ordinally. The ini and nk.bin do not end up in the app folder: the image is
            ' flashed and the ini goes to the flash root as .iniupd.
            Assert.Equal({"Ac788App.exe", "new.dll", "splash.bmp"}, Directory.GetFiles("NANDFlash/ac").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
            Assert.Equal("Ac788app.ini", File.ReadAllText("NANDFlash/Ac788app.iniupd"))
            Assert.Equal("Ac788App.exe", File.ReadAllText("NANDFlash/ac/Ac788App.exe"))
        Finally
            For Each n In {"sysupdsdk.dll", "SysUpdate.Dll"} : File.Delete("SDMemory/" & n) : File.Delete("Windows/" & n) : Next
        End Try
    End Sub

    <Fact>
    Public Sub Upgrade_PutsTheIniFilesInTheFlashRootAndTheRestInTheAppFolder()
        File.WriteAllText("SDMemory/u/upd.ini", "[APPLICATION]")
        File.WriteAllText("SDMemory/u/Ac788App.exe", "MZnew")
        Key(updAC788.frmMain.CTL.BTNUPGRADE)
        Assert.Equal("[APPLICATION]", File.ReadAllText("NANDFlash/upd.ini"))
        Assert.Equal("MZnew", File.ReadAllText("NANDFlash/ac/Ac788App.exe"))
        Assert.False(File.Exists("NANDFlash/ac/upd.ini"))
        ' After the upgrade, btn2 is disabled.
        Assert.False(f.btn2.Enabled)
    End Sub

    <Fact>
    Public Sub Backup_CopiesTheAppFolderWithTheExeSignedByTheSerial()
        File.WriteAllText("NANDFlash/ac/Ac788App.exe", "MZapp")
        Key(updAC788.frmMain.CTL.BTNBACKUP)
        Dim b = "SDMemory/r/" & Backups().Single() & "/"
        Assert.Equal(SN & "MZapp", File.ReadAllText(b & "Ac788App.exe"))
        ' Same count: each file of the app folder has a copy in the backup.
        Assert.Equal(Directory.GetFiles("NANDFlash/ac").Length, Directory.GetFiles(b).Length)
        ' Files other than the exe are copied unchanged.
        Assert.Equal(File.ReadAllBytes("NANDFlash/ac/SERVER_AC788.exe"), File.ReadAllBytes(b & "SERVER_AC788.exe"))
    End Sub

    <Fact>
    Public Sub Restore_OnlyFromABackupOfThisUnit_RecreatesTheAppFolderUnsigned()
        Directory.CreateDirectory("SDMemory/r/" & SN & "_2024.01.02_03.04.05")
        File.WriteAllText("SDMemory/r/" & SN & "_2024.01.02_03.04.05/Ac788App.exe", SN & "MZsaved")
        File.WriteAllText("SDMemory/r/" & SN & "_2024.01.02_03.04.05/x.ini", "x")
        ' A backup of another serial, which the restore must refuse.
        Directory.CreateDirectory("SDMemory/r/B98765432XX_2024.01.02_03.04.05")
        Key(updAC788.frmMain.CTL.BTNRESTORE)
        Dim items = f.lst.Items.Cast(Of String)().ToList()
        Assert.Contains(SN & "_2024.01.02_03.04.05", items)
        ' The foreign backup is chosen first to get the refusal.
        f.lst.SelectedIndex = items.IndexOf("B98765432XX_2024.01.02_03.04.05")
        Key(updAC788.frmMain.CTL.BTNOK)
        Assert.Equal("!Unit_SN_not_match", shown.Last())
        Key(updAC788.frmMain.CTL.BTNOK)                                        ' the OK that closed the message
        f.lst.SelectedIndex = items.IndexOf(SN & "_2024.01.02_03.04.05")
        Key(updAC788.frmMain.CTL.BTNOK)
        Assert.Equal("!Restore_completed", shown.Last())
        ' The app folder holds exactly the backup's files.
        Assert.Equal({"Ac788App.exe", "x.ini"}, Directory.GetFiles("NANDFlash/ac").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' The serial prefix is stripped from the restored exe.
        Assert.Equal("MZsaved", File.ReadAllText("NANDFlash/ac/Ac788App.exe"))
    End Sub

    <Fact>
    Public Sub Reset_AfterYes_BacksUpThenClearsTheAppFolderAndTheFlashRoot()
        File.WriteAllText("NANDFlash/ac/Ac788App.exe", "MZapp")
        ' A file in the flash root, to show that reset clears the root too.
        File.WriteAllText("NANDFlash/Ac788app.iniupd", "x")
        Key(updAC788.frmMain.CTL.BTNRESET)
        ' The confirmation, answered Yes by the timer, then the completion message, and nothing
        ' else.
        Assert.Equal({"ATTENTION!!" & vbLf & "DELETE ALL FILE IN AC FOLDER!" & vbLf & "CONTINUE?", "Reset Completed!"}, shown)
        Assert.Empty(Directory.GetFiles("NANDFlash/ac"))
        Assert.Empty(Directory.GetFiles("NANDFlash"))
        ' The backup is made before the folder is cleared.
        Assert.Equal(SN & "MZapp", File.ReadAllText("SDMemory/r/" & Backups().Single() & "/Ac788App.exe"))
    End Sub

    ' The clock chip is set; the system clock is refused here (this thread gives up CAP_SYS_TIME first),
    ' so the machine's clock stays as it is and the updater says so.
    Private Declare Function capget Lib "libc" (hdr As Integer(), data As Integer()) As Integer
    Private Declare Function capset Lib "libc" (hdr As Integer(), data As Integer()) As Integer
    <Fact>
    Public Sub DateTime_SetsTheClockChip_ThenTheSystemClockAsFarAsTheMachineAllows()
        ' The header is capability version 3 with pid 0, meaning this thread; caps holds two sets
        ' of three Integers, and caps(0) is the low word of the effective set.
        Dim hdr = {&H20080522, 0}, caps(5) As Integer, t0 = Now
        capget(hdr, caps)
        ' Only the effective CAP_SYS_TIME bit is dropped; the permitted set keeps it, so the
        ' Finally block can raise it again.
        caps(0) = caps(0) And Not (1 << 25)
        capset(hdr, caps)
        Try
            capget(hdr, caps)
            ' Confirms the drop took effect before the test relies on it.
            Assert.Equal(0, caps(0) And (1 << 25))
            Key(updAC788.frmMain.CTL.BTNDATETIME)
            f.txtmDD.Text = "02" : f.txtmMO.Text = "03" : f.txtmYY.Text = "2049" : f.txtmHH.Text = "04" : f.txtmMM.Text = "05"
            Key(updAC788.frmMain.CTL.BTNOK)
            ' Within five seconds of the time entered, so the chip was written.
            Assert.InRange((Chip() - New DateTime(2049, 3, 2, 4, 5, 0)).TotalSeconds, 0, 5)
            ' The system clock did not jump: it is within a minute of the start.
            Assert.InRange((Now - t0).TotalSeconds, 0, 60)
            ' Both messages come from the one OK, in this order.
            Assert.Equal({"!Set_Date_Time_Error", "!Set_Date_Time_Ok"}, shown)
            ' A year out of 2000-2049 is refused before the chip is written.
            Key(updAC788.frmMain.CTL.BTNDATETIME)
            f.txtmYY.Text = "2050"
            Key(updAC788.frmMain.CTL.BTNOK)
            Assert.Equal("!Set_Date_Time_Error", shown.Last())
            Assert.Equal(2049, Chip().Year)
            ' So is an empty month (the page stays on the date): the chip keeps its date, no month 0.
            f.txtmDD.Text = "02" : f.txtmMO.Text = "" : f.txtmYY.Text = "2049" : f.txtmHH.Text = "04" : f.txtmMM.Text = "05"
            Key(updAC788.frmMain.CTL.BTNOK)
            Assert.Equal("!Set_Date_Time_Error", shown.Last())
            ' The month is still 3 from the first write.
            Assert.Equal(3, Chip().Month)
        Finally
            ' The bit is raised again, and then the chip is set back to the system's current date
            ' and time.
            caps(0) = caps(0) Or (1 << 25)
            capset(hdr, caps)
            Dim n = Now
            AC788app.modIo.io_IoUtility(AC788app.modIo.IOUTILITY.WRDATE, "1", n.Year, n.Month, n.Day)
            AC788app.modIo.io_IoUtility(AC788app.modIo.IOUTILITY.WRTIME, "1", n.Hour, n.Minute, n.Second)
        End Try
    End Sub

    <Fact>
    Public Sub SerialNumber_NineDigitsGetXX_AWrongLengthIsRefused()
        ' Read first so that the Finally block writes it back, padded to eleven characters.
        Dim was = Serial()
        Try
            Key(updAC788.frmMain.CTL.BTNSN)
            f.txtmSn.Text = "123456789"
            Key(updAC788.frmMain.CTL.BTNOK)
            Assert.Equal("!Set_SN_Ok" & vbCrLf & "123456789", shown.Last())
            ' Nine digits are stored as eleven with XX appended.
            Assert.Equal("123456789XX", Serial())
            Key(updAC788.frmMain.CTL.BTNSN)
            f.txtmSn.Text = "1234567"
            Key(updAC788.frmMain.CTL.BTNOK)
            Assert.Equal("!Set_SN_Error" & vbCrLf & "!Riprovare", shown.Last())
            Assert.Equal("123456789XX", Serial())
            ' After the refusal, the field shows the stored serial's nine digits again, not the
            ' rejected input.
            Assert.Equal("123456789", f.txtmSn.Text)
        Finally
            AC788app.modIo.io_IoUtility(AC788app.modIo.IOUTILITY.WRSN, was.PadRight(11), 0)
        End Try
    End Sub

    <Fact>
    Public Sub PasswordKey_TheServiceCodeTypedOnTheKeypadIsAccepted()
        ' The private KeyUp handler is invoked with D0; it opens frmPsw, which the timer fills
        ' with the service code.
        GetType(updAC788.frmMain).GetMethod("frmMain_KeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f, New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.D0)})
        Assert.Equal("47273", updAC788.modApp.CurrentPassword)
        Assert.Equal({"psw", "You can manage all settings. Press Ok to continue"}, shown)
    End Sub

    <Fact>
    Public Sub Esc_ShowsTheMessageThenAsksForTheReboot()
        Key(updAC788.frmMain.CTL.BTNESC)
        ' Only this message appears, and the form is disposed after it.
        Assert.Equal({"!Press_ok_to_start_app"}, shown)
        Assert.True(f.IsDisposed)
    End Sub
End Class
