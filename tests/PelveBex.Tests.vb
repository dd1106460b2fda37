' The app's CoRe / PelveBex jobs through its own pages (main menu > CoRe: uPelveBex, its settings page
' uPelveBexConfig, the vehicle data page wIntroproc, the result page wEsiti), against the workshop server
' stand-in (stubs/PelveBexServer) run from the unit: ./start.sh unit puts it in PelveBex/ with its
' certificate (trusted in the unit's own store) and writes the unit's PELVEBEX.cfg, which points the app at
' it. What reached the server is read off its log and its data file.
Public Class PelveBexStandIn
    Implements IDisposable
    Public Shared ReadOnly Folder As String = Path.Combine(Environment.GetEnvironmentVariable("CE_ROOT"), "PelveBex")
    Private ReadOnly server As Process
    Private ReadOnly lines As New List(Of String)

    Public Sub New()
        Dim cfg = Settings()
        Dim start As New ProcessStartInfo("mono", "PelveBexServer.exe " & cfg(0) & " " & cfg(1)) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("XDG_CONFIG_HOME") = Folder
        start.EnvironmentVariables.Remove("LD_PRELOAD")
        server = Process.Start(start)
        AddHandler server.OutputDataReceived, Sub(o, e)
                                                  SyncLock lines
                                                      lines.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        server.BeginOutputReadLine()
        For i = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient(cfg(0), CInt(cfg(1)))
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Shared Function Settings() As String()
        AC788app.modApp.app_LoadPelveBexSettings()
        Return AC788app.modApp.gstrPelveBexConfig
    End Function

    ' The app's client as modMain makes it at start, from the unit's PELVEBEX.cfg.
    Public Shared Function Client() As AC788app.PelveBexServer
        Dim cfg = Settings()
        Return New AC788app.PelveBexServer("https", cfg(0), CInt(cfg(1)), cfg(2), cfg(3))
    End Function

    ' The requests served so far, "METHOD path -> status" each.
    Public ReadOnly Property Log As String()
        Get
            SyncLock lines
                Return lines.ToArray
            End SyncLock
        End Get
    End Property

    ' The server's data as it stands (it writes pelvebex.json after each change).
    Public Shared Function Data() As Newtonsoft.Json.Linq.JObject
        Return Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(Folder, "pelvebex.json")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
    End Sub
End Class

' The app as UnitApp runs it, with the CoRe menu and TecDoc matching on (option flags 36 and 37 in the
' library's ini), started after the server stand-in forgot the unit's task types. Each test starts and
' ends on standby.
Public Class PelveBexApp
    Inherits UnitApp
    Implements IDisposable
    Public ReadOnly Server As New PelveBexStandIn

    Public Sub New()
        Assert.True(PelveBexStandIn.Client().UnRegisterTaskTypes())
        AC788app.modIo.io_IniWriteValueString("AC788lib_values.ini", Nothing, "bCOREMenu", "1")
        AC788app.modIo.io_IniWriteValueString("AC788lib_values.ini", Nothing, "bTecDoc", "1")
        Start()
        Assert.True(WaitShown("!Olio_usato", 60), "no standby page")
        Threading.Thread.Sleep(1000)
    End Sub

    Public Sub Standby()
        For i = 1 To 4
            If WaitShown("!Olio_usato", 5) Then Return
            Press("Escape")
        Next
        Assert.True(WaitShown("!Olio_usato", 10), "not on standby")
    End Sub

    Public Sub Close() Implements IDisposable.Dispose
        MyBase.Dispose()
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("PelveBexApp")>
Public Class PelveBexAppCollection
    Implements ICollectionFixture(Of PelveBexApp)
End Class

<Collection("PelveBexApp")>
Public Class PelveBex
    Private ReadOnly app As PelveBexApp

    Public Sub New(a As PelveBexApp)
        app = a
        app.Standby()
    End Sub

    Private Sub Go(key As String, text As String, Optional seconds As Integer = 15)
        app.Press(key)
        Assert.True(app.WaitShown(text, seconds), key & " did not lead to " & text)
    End Sub

    ' Standby > main menu > CoRe (its fourth item here) > the CoRe item of that key.
    Private Sub CoRe(key As String, text As String)
        Go("F7", "!Impostazioni")
        Go("4", "!Create_New_AC_Task")
        Go(key, text)
    End Sub

    ' Touches the text box at (x, y) of the form and types text in place of its last n characters.
    Private Shared Sub Retype(x As Integer, y As Integer, n As Integer, text As String)
        Dim args = "search --onlyvisible --name ^AC788PRO$ windowfocus --sync mousemove --window %1 " & x & " " & y &
            " click 1 sleep 0.5 key --delay 30 End" & String.Concat(Enumerable.Repeat(" BackSpace", n)) & " type --delay 80 " & text
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(30000) AndAlso p.ExitCode = 0, "xdotool " & args)
        End Using
        Threading.Thread.Sleep(300)
    End Sub

    ' The task the app started last.
    Private Function Started() As String
        Return app.Server.Log.Select(Function(l) Text.RegularExpressions.Regex.Match(If(l, ""), "^POST /api/tasks/(\d+)/start -> 200$")).
            Last(Function(m) m.Success).Groups(1).Value
    End Function

    ' From the procedure menu: a vacuum of a minute (on the vehicle data page, edit runs before OK).
    Private Function RunVacuum(Optional edit As Action = Nothing) As String
        UnitApp.Sim("Vehicle", "0")
        Go("4", "!Operator_")
        edit?.Invoke()
        Go("Return", "!Inserire_il_tempo_di_vuoto", 30)
        app.Press("1", "Delete", "Return")
        Assert.True(app.WaitShown("!Esito_vuoto", 60), "no result page")
        Return Finish()
    End Function

    ' Esc on the result page (once its end-of-cycle beep lets keys through): then the app finishes the task
    ' it started on the server and goes to standby. Returns the task.
    Private Function Finish() As String
        Threading.Thread.Sleep(3500)
        app.Press("Escape")
        If app.WaitShown("!Cancellare_dati_veicolo?", 2) Then app.Press("Escape")   ' a vehicle from the database: kept
        Dim id = Started()
        Assert.True(app.Until(Function() app.Server.Log.Contains("POST /api/tasks/" & id & "/finish -> 200"), 30), "task not finished")
        Assert.True(app.WaitShown("!Olio_usato", 15), "not back on standby")
        Return id
    End Function

    <Fact>
    Public Sub TaskTypes_RegisterAtStart()
        Dim log = app.Server.Log
        Assert.Equal("PUT /api/tasktypes -> 200", log(Array.IndexOf(log, "DELETE /api/tasktypes -> 200") + 1))
        Assert.Equal({"AC", "AUTOMATIC", "CHARGE", "RECOVERY", "VACUUM", "FLUSH"}, PelveBexStandIn.Data()("taskTypes")("unit").Values(Of String)())
    End Sub

    <Fact>
    Public Sub Settings_AWrongPasswordIsRefused_TheRightOneIsSavedAndConnects()
        Dim cfg = UnitApp.Unit & "/NANDFlash/ac/PELVEBEX.cfg"
        AC788app.modApp.app_IniWriteGeneral2(cfg, "PELVEBEXInformation", "Password", "wrong")
        CoRe("3", "!CoRe_Configuration")
        Go("Return", "!CoRe_server_not_found", 20)                ' OK with the settings shown
        Assert.Contains("PUT /api/tasktypes -> 401", app.Server.Log)
        Assert.Contains("LAST_CONNECTION_STATUS = FALSE", File.ReadAllLines(cfg))
        app.Press("Return")                                       ' again
        Retype(220, 165, 10, "pelvebex")
        Go("Return", "!Create_New_AC_Task", 20)                   ' connected: back on the CoRe menu
        Assert.Contains("Password = pelvebex", File.ReadAllLines(cfg))
        Assert.Contains("LAST_CONNECTION_STATUS = TRUE", File.ReadAllLines(cfg))
    End Sub

    <Fact>
    Public Sub JobCards_NewTaskRunsAVacuum_FinishedWithItsXmlAndPdfReportOnTheServer()
        Dim card = PelveBexStandIn.Client().GetAllOpenJobCards()(0)
        CoRe("2", "!List_of_Available_Job_Cards")
        Go("Return", "!Select_Procedure_to_Run")                 ' the first card
        Assert.Contains("POST /api/jobcards/" & card.id & "/tasks -> 201", app.Server.Log)
        Dim id = RunVacuum(), task = PelveBexStandIn.Data()("tasks")(id)
        Assert.Equal({"FINISHED", "VACUUM"}, {CStr(task("state")), CStr(task("type"))})
        Dim reports = Path.Combine(PelveBexStandIn.Folder, "reports", id)
        Assert.Equal(card.vehicle.licensePlate, XDocument.Load(Path.Combine(reports, "ResultIXTEVIO.xml")).Descendants("REGISTRATION").Single.Value)
        Assert.Equal(File.ReadAllBytes(UnitApp.Unit & "/testreport.pdf"), File.ReadAllBytes(Path.Combine(reports, "testreport.pdf")))
    End Sub

    <Fact>
    Public Sub AvailableTasks_VehicleOperatorAndMileageEdits_ReachTheServer()
        Dim s = PelveBexStandIn.Client()
        If s.GetAvailableAcTask().Count = 0 Then s.AddNewAcTask(0, s.GetAllOpenJobCards()(0), s.TaskTypeAc)  ' used up by earlier runs
        Dim task = s.GetAvailableAcTask()(0), km = task.jobcard.mileage + 1
        CoRe("1", "!Select_Available_AC_Job_Cards")
        Go("Return", "!Select_Procedure_to_Run")                 ' the first task
        Assert.Equal(task.id, Started())
        RunVacuum(Sub()
                      Retype(200, 55, 20, "Verdi")                ' operator
                      Retype(200, 133, 20, "EDITED")              ' plate
                      Retype(200, 159, 20, km.ToString)           ' mileage
                  End Sub)
        Dim data = PelveBexStandIn.Data()
        Assert.Equal("Verdi", CStr(data("tasks")(task.id)("user")))
        Assert.Equal("EDITED", CStr(data("vehicles")(task.vehicle.id)("licensePlate")))
        Assert.Equal(km, CInt(data("jobcards")(task.jobcard.id)("mileage")))
    End Sub

    ' With TecDoc matching on, the TecDoc key of the job card's vehicle picks it in the vehicle database
    ' (uDbase, dbecold_tec.db), whose refrigerant amount the charge then offers.
    <Fact>
    Public Sub JobCards_TecDocKeyOfTheVehicle_TheChargeTakesItsAmountFromTheVehicleDatabase()
        Dim card = PelveBexStandIn.Client().GetAllOpenJobCards()(0)
        Dim grams = File.ReadAllLines(UnitApp.Unit & "/NANDFlash/ac/dbecold_tec.txt").
            Single(Function(l) l.StartsWith(card.vehicle.tecdocKeys(0) & ";")).Split("@"c).Last
        CoRe("2", "!List_of_Available_Job_Cards")
        Go("Return", "!Select_Procedure_to_Run")
        Go("2", "!Premere_OK_per_continuare")                    ' "Matching TecDoc?"
        Go("Return", "!Operator_", 20)                           ' found: the vehicle data page
        Go("Return", "!HP+!LP", 30)
        app.Press("3", "Return")                                  ' both hoses, the amount offered
        Assert.True(app.WaitShown("!Esito_carica", 90), "no result page")
        Dim id = Finish()
        Dim charged = XDocument.Load(Path.Combine(PelveBexStandIn.Folder, "reports", id, "ResultIXTEVIO.xml")).Descendants("SECTION").
            Single(Function(e) CStr(e.Attribute("OBJECT")) = "CHARGE").Elements("MEAS").First.Element("VALUE").Value
        Assert.Equal(Val(grams) / 1000, Val(charged), 3)
    End Sub

    <Fact>
    Public Sub Task_IsCancelledAndDeleted()
        CoRe("2", "!List_of_Available_Job_Cards")
        Go("Return", "!Select_Procedure_to_Run")
        Dim id = Started()
        Go("Escape", "!Create_New_AC_Task", 20)                   ' no procedure: back on the CoRe menu
        Dim log = app.Server.Log
        Assert.Equal(Array.IndexOf(log, "POST /api/tasks/" & id & "/cancel -> 200") + 1, Array.IndexOf(log, "DELETE /api/tasks/" & id & " -> 200"))
        Assert.Null(PelveBexStandIn.Data()("tasks")(id))
    End Sub
End Class
