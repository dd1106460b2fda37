' The app as ./start.sh app runs it: AC788app.exe in a process of its own in this unit (its own Sub main,
' the AC788lib stand-in answering with its time sped up), typed at through the X display as a user does
' (xdotool). What it shows is read off the display too: each control is a window named by its text.
Public Class UnitApp
    Implements IDisposable
    Public Shared ReadOnly Unit As String = Environment.GetEnvironmentVariable("CE_ROOT")
    Public Shared ReadOnly Ini As String = Unit & "/NANDFlash/ac/AC788app.ini"
    Private ReadOnly kept As New Dictionary(Of String, Byte())
    Private ReadOnly servers As String() = {Unit & "/NANDFlash/ac/SERVER_AC788.exe", Unit & "/Server/SERVER_AC788.exe"}
    Private ReadOnly trace As New Text.StringBuilder
    Private p As Process

    ' Keeps the unit's data files to put them back at the end, and the network server out of the way:
    ' the app starts it at boot, and its ports belong to the server tests.
    Public Sub New()
        Directory.SetCurrentDirectory(Unit)
        For Each f In Directory.GetFiles(Unit & "/NANDFlash/ac").Concat(Directory.GetFiles(Unit & "/Server")).Concat(Directory.GetFiles(Unit))
            If Data(f) Then kept(f) = File.ReadAllBytes(f)
        Next
        For Each s In servers
            If File.Exists(s) Then File.Move(s, s & ".kept")
        Next
    End Sub

    Private Shared Function Data(f As String) As Boolean
        Return {".ini", ".csv", ".xml", ".txt", ".cfg"}.Contains(Path.GetExtension(f).ToLower)
    End Function

    ' Starts the app with the licence accepted or not (no AC788app.ini: the app writes its defaults)
    ' and the library's serial number; the library's machine runs scale times faster than real time.
    Public Sub Start(Optional eula As Boolean = True, Optional serial As String = "AC788000001", Optional scale As Integer = 60)
        If eula Then
            AC788app.modApp.app_IniSetup()
            If Not File.Exists(Ini) Then AC788app.modApp.app_IniRewriteDefaultVals(Ini)
            AC788app.modApp.app_IniWriteGeneral2(Ini, "APPLICATION", "Eula", "1")
        Else
            File.Delete(Ini)
        End If
        Sim("SerialNumber", serial)
        Dim psi As New ProcessStartInfo("mono", "NANDFlash/ac/AC788app.exe") With {.UseShellExecute = False, .WorkingDirectory = Unit, .RedirectStandardError = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("AC788LIB_TIMESCALE") = scale.ToString
        psi.EnvironmentVariables("AC788LIB_TRACE") = "1"
        p = Process.Start(psi)
        AddHandler p.ErrorDataReceived, Sub(o, e)
                                            SyncLock trace
                                                trace.AppendLine(e.Data)
                                            End SyncLock
                                        End Sub
        AddHandler p.OutputDataReceived, Sub(o, e)
                                         End Sub
        p.BeginErrorReadLine()
        p.BeginOutputReadLine()
    End Sub

    ' A setting of the simulated machine ([SIM] of the library's ini), read as each procedure starts.
    Public Shared Sub Sim(key As String, value As String)
        AC788app.modIo.io_IniWriteValueString("AC788lib_values.ini", "SIM", key, value)
    End Sub
    Public Shared Function SimValue(key As String) As Double
        Return Double.Parse(AC788app.modIo.io_IniGetValueString("AC788lib_values.ini", "SIM", key), Globalization.CultureInfo.InvariantCulture)
    End Function

    ' What the library logged (AC788LIB_TRACE): its phases, the answers and amounts it was given.
    Public ReadOnly Property Log As String
        Get
            SyncLock trace
                Return trace.ToString
            End SyncLock
        End Get
    End Property

    Private Shared Function XDo(args As String) As Boolean
        Using x = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            If x.WaitForExit(10000) Then Return x.ExitCode = 0
            x.Kill()
            Return False
        End Using
    End Function

    ' Keys as the keypad types them into the app's window (X key names: F7, Return, Escape, 1 ...).
    Public Sub Press(ParamArray keys As String())
        Assert.True(XDo("search --onlyvisible --name ^AC788PRO$ windowfocus --sync key --delay 120 " & String.Join(" ", keys)), "no app window to type at")
        Threading.Thread.Sleep(150)
    End Sub

    ' True when a control showing exactly this text, or this line among others, is on screen.
    Public Function Shown(text As String) As Boolean
        Return XDo("search --onlyvisible --name ""(^|" & vbLf & ")" & System.Text.RegularExpressions.Regex.Escape(text) & "(" & vbCr & "|" & vbLf & "|$)""")
    End Function

    Public Function Until(cond As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            If sw.Elapsed.TotalSeconds > seconds OrElse p.HasExited Then Return cond()
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function WaitShown(text As String, Optional seconds As Integer = 30) As Boolean
        Return Until(Function() Shown(text), seconds)
    End Function

    Public Shared Function IniValue(key As String) As String
        Return File.ReadAllLines(Ini).Select(Function(l) l.Split("="c)).First(Function(kv) kv(0).Trim = key)(1).Trim
    End Function

    Public Function Ends(seconds As Integer) As Boolean
        Return p.WaitForExit(seconds * 1000)
    End Function

    Public Sub Kill()
        If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill() : p.WaitForExit(10000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Kill()
        For Each f In Directory.GetFiles(Unit & "/NANDFlash/ac").Concat(Directory.GetFiles(Unit & "/Server")).Concat(Directory.GetFiles(Unit))
            If Data(f) AndAlso Not kept.ContainsKey(f) Then File.Delete(f)
        Next
        For Each kv In kept
            File.WriteAllBytes(kv.Key, kv.Value)
        Next
        For Each s In servers
            If File.Exists(s & ".kept") Then File.Move(s & ".kept", s)
        Next
    End Sub
End Class

' The app already started once (licence accepted), waiting on its standby page; each test starts and
' ends there. The machine's flows are faster than the unit's so that a procedure takes seconds.
Public Class StandbyApp
    Inherits UnitApp
    Public Sub New()
        Sim("RecoveryRate", "0.05") : Sim("ChargeRate", "0.05") : Sim("FlushCycles", "1")
        Start()
        Assert.True(WaitShown("!Olio_usato", 60), "no standby page")
        Threading.Thread.Sleep(1000)                            ' its procedure started: keys count
    End Sub

    ' Each test starts on standby (after a failed one: Esc until there, else the app started again).
    Public Sub Standby()
        For i = 1 To 4
            If WaitShown("!Olio_usato", 5) Then Return
            Press("Escape")
        Next
        If WaitShown("!Olio_usato", 10) Then Return
        Kill()
        Start()
        Assert.True(WaitShown("!Olio_usato", 60), "not on standby")
        Threading.Thread.Sleep(1000)
    End Sub
End Class

<CollectionDefinition("StandbyApp")>
Public Class StandbyAppCollection
    Implements ICollectionFixture(Of StandbyApp)
End Class

' The keypad's way through the menus from standby (wMain, uMenu): F7 main menu, F6 vehicle database,
' digit sequences and passwords for the service, production and development menus; Esc goes back.
<Collection("StandbyApp")>
Public Class Navigation
    Private ReadOnly app As StandbyApp

    Public Sub New(a As StandbyApp)
        app = a
        app.Standby()
    End Sub

    ' One key, then the page that shows text.
    Private Sub Go(key As String, text As String)
        app.Press(key)
        Assert.True(app.WaitShown(text, 15), key & " did not lead to " & text)
    End Sub

    <Fact>
    Public Sub F7_MainMenu_DigitsOpenSetupFunctionsUpdate_EscGoesBack()
        Go("F7", "!Impostazioni")
        For Each item In {"1 !Selezione_lingue", "2 !Hose_Flush", "3 !Aggiorna_applicazione"}
            Go(item.Split(" "c)(0), item.Split(" "c)(1))
            Go("Escape", "!Impostazioni")
        Next
        Go("Escape", "!Olio_usato")
        Assert.False(app.Shown("!Impostazioni"))
    End Sub

    <Fact>
    Public Sub F6_VehicleDatabaseMenu_EscGoesBack()
        Go("F6", "!DB_personale")
        Go("Escape", "!Olio_usato")
    End Sub

    <Fact>
    Public Sub KeySequenceAndItsPassword_OpenServiceProductionDevelopmentMenus()
        For Each m In {"7378423 12345 !Dati_di_servizio", "4678255 54321 !Collaudo_finale", "724388466 54321 !Compressor_High_Pressure_Test"}
            Dim seqPwdMenu = m.Split(" "c)
            app.Press("Escape")                                   ' no digit: the sequence starts afresh
            app.Press(Digits(seqPwdMenu(0)))
            Assert.True(app.WaitShown("!Inserire_password", 15), seqPwdMenu(0))
            app.Press(Digits(seqPwdMenu(1)))
            Assert.True(app.WaitShown(seqPwdMenu(2), 15), seqPwdMenu(0))
            Go("Escape", "!Olio_usato")
        Next
    End Sub

    Private Shared Function Digits(s As String) As String()
        Return s.Select(Function(c) c.ToString).ToArray
    End Function

    <Fact>
    Public Sub WrongPassword_IsRefused()
        app.Press("Escape")
        app.Press(Digits("7378423"))
        Assert.True(app.WaitShown("!Inserire_password", 15))
        app.Press(Digits("54321"))                            ' the production password, not the service one
        Threading.Thread.Sleep(1500)                          ' the entry is checked at each tick of the library's clock
        Assert.True(app.Shown("!Inserire_password"))
        Assert.False(app.Shown("!Dati_di_servizio"))
        app.Press("Escape")                                   ' cancels the prompt
        Assert.True(app.Until(Function() Not app.Shown("!Inserire_password"), 15))
        Assert.True(app.Shown("!Olio_usato"))
    End Sub
End Class

' The app's start (modMain, wMain): the licence on the first start, the serial number from the library.
Public Class AppStart
    <Fact>
    Public Sub FirstStart_LicenceThenInstallWorkflowThenStandby()
        Using app As New UnitApp()
            app.Start(eula:=False)
            Assert.True(app.WaitShown("!Olio_usato", 60))         ' standby, under the licence text
            Threading.Thread.Sleep(1000)
            Assert.Equal("", UnitApp.IniValue("Eula"))
            app.Press("Return")                                     ' accepted: language (none to choose here), units
            Assert.True(app.WaitShown("!Selezionare_unita_di_misura", 20))
            Assert.Equal("1", UnitApp.IniValue("Eula"))
            app.Press("Return")
            Assert.True(app.WaitShown("!Data_Ora", 20))
            app.Press("Escape")                                     ' the clock as it is
            Assert.True(app.WaitShown("!Olio_usato", 20))
            Assert.False(app.Shown("!Data_Ora"))
        End Using
    End Sub

    <Fact>
    Public Sub FirstStart_EscRefusesTheLicence_TheAppEnds()
        Using app As New UnitApp()
            app.Start(eula:=False)
            Assert.True(app.WaitShown("!Olio_usato", 60))         ' standby, under the licence text
            Threading.Thread.Sleep(1000)
            app.Press("Escape")
            Assert.True(app.Ends(20), "the app still runs")
            Assert.Equal("", UnitApp.IniValue("Eula"))
        End Using
    End Sub

    <Fact>
    Public Sub EmptySerialNumber_TheAppShutsDown()
        Using app As New UnitApp()
            app.Start(serial:="", scale:=1)                         ' the clock's ticks as the unit's
            Assert.True(app.WaitShown("ERROR_SN", 60))              ' the splash of the shutdown tells why
            ' CloseApp: the library closed and idle, its thread stopped, the main window closed.
            Assert.True(app.Until(Function() app.Log.Contains("IoUtility 19") AndAlso app.Log.Contains("GoProcedure 0 -1") AndAlso Not app.Shown("AC788PRO"), 30))
        End Using
    End Sub
End Class
