' The app's CoRe / PelveBex jobs through its PelveBexServer client, against the workshop server stand-in
' (stubs/PelveBexServer) that the fixture starts from the unit: ./start.sh unit puts it in PelveBex/ with its
' certificate (made trusted) and writes the unit's PELVEBEX.cfg, which points the app at it.
Public Class PelveBexStandIn
    Implements IDisposable
    Private ReadOnly server As Process

    Public Sub New()
        Dim folder = Path.Combine(Environment.GetEnvironmentVariable("CE_ROOT"), "PelveBex")
        AC788app.modApp.app_LoadPelveBexSettings()
        Dim cfg = AC788app.modApp.gstrPelveBexConfig
        Dim start As New ProcessStartInfo("mono", "PelveBexServer.exe " & cfg(0) & " " & cfg(1)) With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("XDG_CONFIG_HOME") = folder
        start.EnvironmentVariables.Remove("LD_PRELOAD")
        server = Process.Start(start)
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

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
    End Sub
End Class

Public Class PelveBexTests
    Inherits InUnit
    Implements IClassFixture(Of PelveBexStandIn)

    ' As the app makes it at start (modMain), from the unit's PELVEBEX.cfg.
    Private Shared Function Client(Optional ByVal password As String = Nothing) As AC788app.PelveBexServer
        AC788app.modApp.app_LoadPelveBexSettings()
        Dim cfg = AC788app.modApp.gstrPelveBexConfig
        Return New AC788app.PelveBexServer("https", cfg(0), CInt(cfg(1)), cfg(2), If(password, cfg(3)))
    End Function

    Private Shared Function NewStartedTask(ByVal s As AC788app.PelveBexServer, ByVal card As Integer) As AC788app.PelveBexTask
        Assert.True(s.RegisterTaskTypes())
        Dim task = s.AddNewAcTask(card, s.GetAllOpenJobCards()(card), s.TaskTypeAc)
        Assert.Equal("NEW", task.state)
        task = s.TaskStart(task)
        Assert.Equal("ACTIVE", task.state)
        Return task
    End Function

    <Fact>
    Public Sub Settings_ConnectWithTheConfiguredUser_AndAWrongPasswordIsRefused()
        Dim wrong = Client("not-the-password")
        Assert.False(wrong.RegisterTaskTypes())
        Assert.StartsWith("401", wrong.GetErrorMessage())
        Dim s = Client()
        Assert.True(s.RegisterTaskTypes())
        Assert.True(s.IsConnected())
        Assert.False(String.IsNullOrEmpty(s.GetWorkshopData().company))
    End Sub

    <Fact>
    Public Sub TaskTypes_RegisterAndUnregister()
        Dim s = Client()
        Assert.True(s.UnRegisterTaskTypes())
        Assert.False(s.IsRegistered)
        Assert.True(s.RegisterTaskTypes())
        Assert.True(s.IsRegistered)
    End Sub

    <Fact>
    Public Sub OpenJobCards_AndTheAvailableTasks_List()
        Dim s = Client()
        Assert.True(s.RegisterTaskTypes())
        Dim cards = s.GetAllOpenJobCards()
        Assert.NotEmpty(cards)
        Assert.All(cards, Sub(c) Assert.Equal("OPEN", c.state))
        Dim task = s.AddNewAcTask(0, cards(0), s.TaskTypeAc)
        Dim listed = s.GetAvailableAcTask().Single(Function(t) t.id = task.id)
        Assert.Equal(cards(0).vehicle.licensePlate, listed.vehicle.licensePlate)
        Assert.Equal(cards(0).mileage, listed.jobcard.mileage)
    End Sub

    <Fact>
    Public Sub NewTask_RunsAndFinishes_WithItsXmlAndPdfReportOnTheServer()
        Dim s = Client()
        Dim task = NewStartedTask(s, 0)
        If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
        AC788app.modApp.ggarageData = s.GetWorkshopData()
        Dim report As New AC788app.PelveBexReport With {.header = New AC788app.PelveBexReport.ReportHeader,
            .vehicleData = New AC788app.PelveBexReport.Vehicle With {.plate = task.vehicle.licensePlate, .km = task.jobcard.mileage},
            .measuresData = New List(Of AC788app.PelveBexReport.Measure)}
        Assert.True(report.GenerateReport(), report.errMessage)
        File.WriteAllText("NANDFlash/ac/ResultIXTEVIO.xml", "<Result/>")
        Assert.True(s.PostReport(task.id, "\NANDFlash\ac\ResultIXTEVIO.xml"), s.GetErrorMessage())
        Assert.True(s.PostReport(task.id, "testreport.pdf"), s.GetErrorMessage())
        Assert.True(s.EditTaskType(task, s.TaskTypeRecovery))
        Assert.True(s.TaskFinish(task))
        Assert.False(s.TaskFinish(task))
        Assert.StartsWith("409", s.GetErrorMessage())
        Assert.Equal("<Result/>", File.ReadAllText("PelveBex/reports/" & task.id & "/ResultIXTEVIO.xml"))
        Assert.Equal(File.ReadAllBytes("testreport.pdf"), File.ReadAllBytes("PelveBex/reports/" & task.id & "/testreport.pdf"))
    End Sub

    <Fact>
    Public Sub Task_IsCancelled_AndDeleted()
        Dim s = Client()
        Dim task = NewStartedTask(s, 1)
        Assert.True(s.TaskCancel(task))
        Assert.True(s.DeleteTask(task))
        Assert.Null(s.TaskStart(task))
        Assert.StartsWith("404", s.GetErrorMessage())
    End Sub

    <Fact>
    Public Sub VehicleOperatorAndMileageEdits_ReachTheServer()
        Dim s = Client()
        Dim task = NewStartedTask(s, 2)
        Dim plate = "PB" & task.id
        Assert.True(s.EditVehicleData(New AC788app.PelveBexReport.Vehicle With {.id = task.vehicle.id, .make = task.vehicle.make, .model = task.vehicle.model, .plate = plate, .vin = task.vehicle.vin}))
        Assert.True(s.EditMileageData(task, task.jobcard.mileage + 1))
        Dim card = s.GetAllOpenJobCards().Single(Function(c) c.id = task.jobcard.id)
        Assert.Equal(plate, card.vehicle.licensePlate)
        Assert.Equal(task.jobcard.mileage + 1, card.mileage)
        Dim waiting = s.AddNewAcTask(2, card, s.TaskTypeAc)
        Assert.True(s.EditOperatorData(waiting, "Operator " & task.id))
        Assert.Equal("Operator " & task.id, s.GetAvailableAcTask().Single(Function(t) t.id = waiting.id).user)
    End Sub
End Class
