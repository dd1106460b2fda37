' The main procedures from standby: each workflow (ww*) leads through the vehicle data page, its
' procedure pages and the AC788lib stand-in's machine to the result page; OK there prints the receipt
' (the library's printer.txt), leaving it adds the line of AC788reports.csv.
<Collection("StandbyApp")>
Public Class Procedures
    Private ReadOnly app As StandbyApp
    Private Shared ReadOnly Reports As String = UnitApp.Unit & "/NANDFlash/ac/AC788reports.csv"
    Private Shared ReadOnly Printer As String = UnitApp.Unit & "/printer.txt"

    Public Sub New(a As StandbyApp)
        app = a
        app.Standby()
    End Sub

    Private Shared Function Size(f As String) As Integer
        Return If(File.Exists(f), File.ReadAllText(f).Length, 0)
    End Function

    ' Standby key of the procedure, then OK on the vehicle data page.
    Private Sub Begin(key As String)
        app.Press(key)
        Assert.True(app.WaitShown("!Cliente", 15), "no vehicle data page")
        Threading.Thread.Sleep(1000)                              ' the page set up: it takes keys
        app.Press("Return")
    End Sub

    ' On the result page: OK prints what it shows, Esc (once printing lets it) leaves for standby.
    ' Returns the receipt and the report line.
    Private Function Finish(title As String) As String()
        Assert.True(app.WaitShown(title, 90), "no " & title)
        Threading.Thread.Sleep(3500)                              ' its end-of-cycle beep holds the keys
        Dim printed = Size(Printer), lines = If(File.Exists(Reports), File.ReadAllLines(Reports).Length, 0)
        app.Press("Return")
        Assert.True(app.Until(Function() Size(Printer) > printed, 10), "nothing printed")
        Threading.Thread.Sleep(2500)
        app.Press("Escape")
        Assert.True(app.WaitShown("!Olio_usato", 15), "not back on standby")
        Dim report = File.ReadAllLines(Reports)
        Assert.Equal(lines + 1, report.Length)
        Return {File.ReadAllText(Printer).Substring(printed), report.Last}
    End Function

    <Fact>
    Public Sub Recovery_WithOilDrain_TakesOutWhatTheVehicleHeld()
        UnitApp.Sim("Vehicle", "0.8") : UnitApp.Sim("VehicleOil", "15") : UnitApp.Sim("SeparatorOil", "0")
        Begin("F1")
        Dim r = Finish("!Esito_recupero")
        Assert.Contains("0.800 !kg", r(0))
        Assert.Contains("15 !ml", r(0))
        Assert.EndsWith(";0.800;;15;;", r(1))
        Assert.Equal(0, UnitApp.SimValue("Vehicle"), 3)
    End Sub

    <Fact>
    Public Sub Vacuum_TheMinutesTheUserSet()
        UnitApp.Sim("Vehicle", "0")
        Begin("F2")
        Assert.True(app.WaitShown("!Inserire_il_tempo_di_vuoto", 30))
        app.Press("2", "Delete", "Return")                        ' 20 (the library's default) made 2
        Dim r = Finish("!Esito_vuoto")
        Assert.Contains("SetValue 1 2" & vbLf, app.Log.Replace(vbCr, ""))
        Assert.Contains("2:00 !min", r(0))
        Assert.EndsWith(";;;;;2", r(1))
    End Sub

    <Fact>
    Public Sub Charge_WhatTheUserAskedFor()
        UnitApp.Sim("ChargeDefault", "0.3")
        Dim tank = UnitApp.SimValue("Tank")
        Begin("F3")
        Assert.True(app.WaitShown("!HP+!LP", 30))
        app.Press("7", "5", "0", "0", "Return")                  ' refrigerant: 300 g offered, 500 g entered
        app.Press("3", "Return")                                  ' both hoses, start
        Dim r = Finish("!Esito_carica")
        Assert.Contains("0.500 !kg", r(0))
        Assert.EndsWith(";;0.500;;0;", r(1))
        Assert.Equal(tank - 0.5, UnitApp.SimValue("Tank"), 2)
    End Sub

    <Fact>
    Public Sub Automatic_RecoveryVacuumCharge()
        UnitApp.Sim("Vehicle", "0.4") : UnitApp.Sim("VehicleOil", "8") : UnitApp.Sim("SeparatorOil", "0") : UnitApp.Sim("ChargeDefault", "0.5")
        Begin("F4")
        Assert.True(app.WaitShown("!Vuoto", 30))
        app.Press("6", "1", "Delete", "Return")                   ' vacuum: 1 minute
        app.Press("3", "Return")
        Dim r = Finish("!Esito_Automatico")
        Assert.Contains("0.400 !kg", r(0))
        Assert.Contains("0.500 !kg", r(0))
        Assert.Contains("1:00 !min", r(0))
        Assert.EndsWith(";0.400;0.500;8;0;1", r(1))
        Assert.Equal(0.5, UnitApp.SimValue("Vehicle"), 3)
    End Sub

    <Fact>
    Public Sub Flushing_RecoversThenFlushesTheSystem()
        UnitApp.Sim("Vehicle", "0.3") : UnitApp.Sim("VehicleOil", "10") : UnitApp.Sim("SeparatorOil", "0")
        Begin("F5")
        Assert.True(app.WaitShown("!Flushing", 30))
        app.Press("Return")                                       ' connected as the help says
        Assert.True(app.WaitShown("!Impianto_pieno", 30))
        app.Press("Return")                                       ' the system is full: recover it first
        Assert.True(app.WaitShown("!Inserire_il_tempo_di_vuoto", 60))
        app.Press("5", "Delete", "Return")                        ' 5 minutes, the least a flushing takes
        Dim r = Finish("!Esito_flushing")
        Assert.Contains("5:00 !min", r(0))
        Assert.Contains("0.500 !kg", r(0))                        ' the flushing charge (fFlush_Charge_Refr)
        Assert.Contains("20 !ml", r(0))                           ' the system's oil and the flushed oil
        Assert.EndsWith(";;;20;;5", r(1))
    End Sub

    <Fact>
    Public Sub IxtevioJob_VacuumWritesTheResultXml()
        Dim xml = UnitApp.Unit & "/NANDFlash/ac/ResultIXTEVIO.xml"
        UnitApp.Sim("Vehicle", "0")
        File.Delete(xml)
        SERVER_AC788.modApp.guiIdMsg_Ac_Eu_Logic = CUInt(SERVER_AC788.modApp.ce_RegisterWindowMessage("MSG_AC_EU_LOGIC"))
        SERVER_AC788.modApp.app_SendEventToApp(SERVER_AC788.modApp.MSG_IXTEVIO_VACUUM)   ' as the server hands a job over
        Assert.True(app.WaitShown("!Cliente", 15), "no vehicle data page")
        Threading.Thread.Sleep(1000)                              ' the page set up: it takes keys
        app.Press("Return")
        Assert.True(app.WaitShown("!Inserire_il_tempo_di_vuoto", 30))
        app.Press("1", "Delete", "Return")
        Finish("!Esito_vuoto")
        Dim time = XDocument.Load(xml).Descendants("MEAS").Single(Function(m) CStr(m.Attribute("OBJECT")) = "TIME")
        Assert.Equal({"00:01:00", "60"}, time.Elements("VALUE").Select(Function(v) v.Value))     ' the minutes run, in seconds
    End Sub

    <Fact>
    Public Sub Stop_PausesThenAbortsTheVacuum()
        UnitApp.Sim("Vehicle", "0")
        Dim lines = File.ReadAllLines(Reports).Length
        Begin("F2")
        Assert.True(app.WaitShown("!Inserire_il_tempo_di_vuoto", 30))
        app.Press("Return")
        Assert.True(app.WaitShown("!Vuoto_in_corso", 30))
        app.Press("F8")
        Assert.True(app.WaitShown("!Pausa_Vuoto", 15))
        app.Press("F8")
        Assert.True(app.WaitShown("!Vuoto_annullato", 15))
        app.Press("Escape")
        Assert.True(app.WaitShown("!Olio_usato", 15))
        Assert.False(app.Shown("!Esito_vuoto"))
        Assert.Equal(lines, File.ReadAllLines(Reports).Length)
    End Sub

    <Fact>
    Public Sub Standby_AirPurgeAfterItsIdleTime()
        UnitApp.Sim("TankAir", "0.3")
        Dim from = app.Log.Length                                 ' 300 ticks of its clock: 30 s here
        Assert.True(app.Until(Function() app.Log.Substring(from).Contains("procedure 6 ends: 1"), 50), "no air purge")
        Assert.InRange(UnitApp.SimValue("TankAir"), 0, 0.2)
        Assert.True(app.Until(Function() app.Log.Substring(from).Split({"procedure 6 ends"}, StringSplitOptions.None)(1).Contains("GoProcedure 2 0"), 10))
    End Sub
End Class
