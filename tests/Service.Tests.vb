' The function, service, production and development procedures, each started from its menu as a user
' does (UnitApp: keys, a touch on a list row, what shows on screen), run through the AC788lib stand-in's
' machine to their end: calibrations in the library's ini with the app's checksum of it, the values the
' machine reads, prints in printer.txt; a wrong filter serial refused. The production tests at boot too.
Public MustInherit Class ServicePages
    ''' <summary>
    ''' The shared StandbyApp fixture; every page test presses keys, reads the screen and reads the
    ''' library's trace through it.
    ''' </summary>
    Protected ReadOnly app As StandbyApp
    ''' <summary>
    ''' Tests note this file's length before printing and then read only the text appended after
    ''' that length.
    ''' </summary>
    Protected Shared ReadOnly Printer As String = UnitApp.Unit & "/printer.txt"
    ''' <summary>
    ''' The library's calibration ini; Calibration checks the app's stored checksum against this
    ''' path before reading a value.
    ''' </summary>
    Protected Shared ReadOnly Gz As String = UnitApp.Unit & "/NANDFlash/ac/AC788lib_gz.ini"

    ''' <summary>
    ''' xUnit builds a new test class instance for each Fact, so the Standby call here returns the
    ''' unit to standby before every test.
    ''' </summary>
    Protected Sub New(a As StandbyApp)
        app = a
        app.Standby()
    End Sub

    ' Standby's key sequence and password (or F7 Functions), then the menu items keyed in turn.
    Protected Sub Menu(seq As String, ParamArray items As String())
        ' Escape first, so standby reads the key sequence rather than an open page.
        app.Press("Escape")
        ' An empty seq goes through F7 and Functions item 2. Otherwise each character of seq is
        ' pressed as its own key, followed by a password: the Service sequence gets one password
        ' and every other sequence gets the other.
        If seq = "" Then app.Press("F7") : See("!Funzioni") : app.Press("2") Else app.Press(Chars(seq)) : See("!Inserire_password") : app.Press(Chars(If(seq = "7378423", "12345", "54321")))
        ' The pause lets the menu page come up before its Esc label is checked.
        Threading.Thread.Sleep(1500)
        See("!Esc")
        ' Example: Menu(Service, "Right", "1") presses Left three times, then Right, then 1, so
        ' items always act from wherever the Lefts lead.
        For Each i In {"Left", "Left", "Left"}.Concat(items)        ' a menu opens on the page it was left on
            app.Press(i)
            ' One second per key, so each page is up before the next key arrives.
            Threading.Thread.Sleep(1000)
        Next
    End Sub
    ''' <summary>
    ''' The key sequences typed at standby. Menu picks its password by comparing against Service
    ''' alone.
    ''' </summary>
    Protected Const Service As String = "7378423", Production As String = "4678255", Development As String = "724388466"

    ''' <summary>
    ''' Splits a sequence into one-character key names, e.g. "12" becomes {"1", "2"}, because Press
    ''' takes one name per key.
    ''' </summary>
    Protected Shared Function Chars(s As String) As String()
        Return s.Select(Function(c) c.ToString).ToArray
    End Function

    ''' <summary>
    ''' Checks each text in order, each with its own wait of 40. The assertion fails on the first
    ''' text not shown, and later texts are then not checked.
    ''' </summary>
    Protected Sub See(ParamArray texts As String())
        For Each t In texts
            Assert.True(app.WaitShown(t, 40), "not shown: " & t)
        Next
    End Sub

    ' Where the library's trace holds text after position from (-1: not within the time).
    Protected Function Traced(from As Integer, text As String, Optional seconds As Integer = 30) As Integer
        ' A negative from is passed through as -1, so nested calls chain: if the first text never
        ' appears, the outer lookup fails too. The search starts at from, so lines logged before
        ' the test began do not count.
        If from < 0 OrElse Not app.Until(Function() app.Log.IndexOf(text, from) >= 0, seconds) Then Return -1
        ' The log is read again after the wait, giving the first match at or after from.
        Return app.Log.IndexOf(text, from)
    End Function

    ''' <summary>
    ''' Reads key with an empty section name; the file defaults to the library's values ini.
    ''' </summary>
    Protected Shared Function LibValue(key As String, Optional file As String = "AC788lib_values.ini") As String
        Return AC788app.modIo.io_IniGetValueString(file, "", key)
    End Function

    ' The calibration file as the library wrote it, and the app's checksum of it in its own ini.
    Protected Shared Function Calibration(channel As String) As String
        ' The checksum is asserted before the value is read, so a calibration written without the
        ' app rewriting its checksum fails here.
        Assert.Equal(CStr(AC788app.modApp.app_FileChksum(Gz)), UnitApp.IniValue("Checksum"))
        ' Values are compared as the library wrote them, gain then offset, e.g.
        ' "1.000000;-3.000000".
        Return LibValue(channel, "AC788lib_gz.ini")
    End Function

    ' A touch on the row'th row of a list at top y with rows h high.
    Protected Shared Sub Tap(row As Integer, y As Integer, h As Integer)
        ' xdotool finds the visible window titled exactly AC788PRO and clicks at x 150 in the
        ' middle of the row. For example, row 4 at top 65 with height 26 gives y = 65 + 104 + 13 =
        ' 182.
        Process.Start("xdotool", "search --onlyvisible --name ^AC788PRO$ mousemove --window %1 150 " & (y + row * h + h \ 2) & " click 1").WaitForExit()
        ' Gives the click time to land before the next key.
        Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Counts characters, and gives 0 when the file does not exist, so a printer file that is not
    ''' yet created counts as empty and any print grows it.
    ''' </summary>
    Protected Shared Function Size(f As String) As Integer
        Return If(File.Exists(f), File.ReadAllText(f).Length, 0)
    End Function
End Class

''' <summary>
''' All classes in this collection share one StandbyApp, and xUnit runs them one at a time, never in
''' parallel with each other.
''' </summary>
<Collection("StandbyApp")>
Public Class FunctionsMenu
    Inherits ServicePages
    Public Sub New(a As StandbyApp)
        MyBase.New(a)
    End Sub

    <Fact>
    Public Sub HoseFlush_ThroughTheUnit_ToTheVehicle()
        ' The log length is taken before the menu opens, so Traced sees only this test's lines.
        Dim from = app.Log.Length
        Menu("", "1")
        See("!Connect_both_service_hoses", "!to_storage_ports") : app.Press("Return")
        See("!Disconnect_both_service_hoses_from_storage_ports") : app.Press("Return")
        See("!to_vehicle") : app.Press("Return")
        ' The flush must end with result 1 in the library's trace.
        Assert.NotEqual(-1, Traced(from, "procedure 25 ends: 1"))
        app.Press("Return")
        ' After the flush the pressure test page comes next.
        See("!Test_pressioni")
    End Sub

    <Fact>
    Public Sub PressureTest_StepByStep()
        Dim from = app.Log.Length
        Menu("", "2")
        ' The instruction pages in the order they appear, each confirmed with Return. A page that
        ' does not show fails the test at that step.
        For Each t In {"!Collegare_i_tubi_di_servizio_alla_vettura_ed_aprire_i_rispettivi_rubunetti", "!Accendere_il_sistema_ac_della_vettura_ed_eseguire_il_test_delle_pressioni",
                       "!Al_termine_del_test_chiudere_il_rubinetto_del_tubo_di_servizio_di_alta_pressione", "!Chiudere_tubo_HP", "!Chiudere_tubo_LP", "!Scollegare_tubi_HP_LP"}
            See(t) : app.Press("Return")
        Next
        See("!Procedura_completata") : app.Press("Return")
        ' The procedure must end with result 1 in the trace.
        Assert.NotEqual(-1, Traced(from, "procedure 14 ends: 1"))
    End Sub

    <Fact>
    Public Sub TankRefill_TheAmountAsked()
        ' The source bottle holds 5 kg; the tank is read before the refill so the gain can be
        ' checked.
        UnitApp.Sim("Source", "5")
        Dim tank = UnitApp.SimValue("Tank")
        Menu("", "4")
        See("!Quantita_da_recuperare")
        ' Home and then five digits overwrite the field from its start.
        app.Press("Home", "0", "2", "0", "0", "0", "Return")        ' 2000 g
        ' "02.000" is the entered amount as the page shows it.
        See("02.000", "!Chiudere_il_rubinetto_bombola") : app.Press("Return")
        See("!Riempimento_bombola_completato") : app.Press("Return")
        See("!Test_pressioni")
        ' 2000 g asked means the tank grows by 2, checked to two decimals.
        Assert.Equal(tank + 2, UnitApp.SimValue("Tank"), 2)
        ' 5 in the source minus the 2 moved leaves 3.
        Assert.Equal(3, UnitApp.SimValue("Source"), 2)
    End Sub

    <Fact>
    Public Sub ScaleAutozero_TheBottleScalesZeroed_ChecksumRewritten()
        UnitApp.Sim("ScaleDrift", "3")                                ' the scales read 3 g with nothing on
        Menu("", "Right", "1")
        See("!Rimuovere_le_bottiglie_in_oil_tracciante_ed_out_oil") : app.Press("Return")
        See("!Taratura_completata") : app.Press("Return")
        ' The offset cancels the 3 g drift, and the gain stays 1.
        Assert.Equal("1.000000;-3.000000", Calibration("B3_OLIOOUT"))
    End Sub

    <Fact>
    Public Sub VacuumPumpOilChange_ItsOilTimeStartsAgain()
        Menu("", "Right", "2")
        See("!Tempo_di_vita_olio") : app.Press("Return")
        See("!al_termine_aggiungere_circa 600!ml !di_olio_nuovo") : app.Press("Return")
        See("!Aggiungere_olio_nella_pompa_fino_al_livello_corretto") : app.Press("Return")
        See("!Procedura_completata") : app.Press("Return")
        ' Compared to the text the library writes, so the oil time reads zero again.
        Assert.Equal("0.000", LibValue("fVacuumOilTime"))
    End Sub

    <Fact>
    Public Sub FilterChange_AWrongSerialIsRefused_TheNewFilterTaken()
        ' One more than the fitted filter's serial, so the new filter differs from the old one.
        Dim number = CInt(UnitApp.SimValue("FilterSerial")) + 1
        Menu("", "Right", "3")
        See("!Sostituire_filtro?") : app.Press("Return")
        See("!Sostituire_filtro!") : app.Press("Return")
        ' For example, number 26 gives "07880001A.", then "079900001A", then "078800001A".
        For Each serial In {"0788" & number.ToString("X5") & ".", "0799" & number.ToString("X6"), "0788" & number.ToString("X6")}  ' not hex, another type, then this unit's
            See("!Numero_seriale_filtro")
            ' Waits until any error label from the previous round has gone before typing.
            Assert.True(app.Until(Function() Not app.Shown("!Errato"), 15))
            Threading.Thread.Sleep(1000)                              ' the page set up: it takes keys
            ' End and ten BackSpaces clear the field; each serial typed is ten characters long.
            app.Press(Enumerable.Repeat("BackSpace", 10).Prepend("End").ToArray)
            For Each c In serial                                      ' a pause between keys: no multi-tap letters
                ' A dot is sent as the period key.
                app.Press(If(c = "."c, "period", c.ToString)) : Threading.Thread.Sleep(1200)
            Next
            app.Press("Return")
            ' The wrong-type serial raises an error page; Return comes only after the page has
            ' settled.
            If serial.StartsWith("0799") Then See("!Numero_di_serie", "!Errato") : Threading.Thread.Sleep(3500) : app.Press("Return")   ' the alarm set up
            ' The trailing dot makes the serial incomplete, and the page says so.
            If serial.EndsWith(".") Then See("!Numero_seriale_non_completo") : Threading.Thread.Sleep(3500) : app.Press("Return")
        Next
        See("!Procedura_completata") : app.Press("Return")
        ' Only the third serial is taken, so the simulator now holds number.
        Assert.Equal(number, CInt(UnitApp.SimValue("FilterSerial")))
        ' The filter weight starts again from zero.
        Assert.Equal("0.000", LibValue("fFilterWeight"))
    End Sub

    <Fact>
    Public Sub PrinterTest_PrintsTheChartOfTheLanguage()
        Dim lng = UnitApp.Unit & "/NANDFlash/ac/EN.dll"                ' the unit's language installed
        ' The library dll is copied under the language file's name; Finally deletes it whatever
        ' the outcome.
        File.Copy(UnitApp.Unit & "/NANDFlash/ac/AC788lib.dll", lng, True)
        Try
            Dim printed = Size(Printer)
            Menu("", "Right", "4")
            See("!Premere_Ok_per_stampare") : app.Press("Return")
            ' A print is complete once the file has grown and ends with a form feed and a line
            ' feed.
            Assert.True(app.Until(Function() Size(Printer) > printed AndAlso File.ReadAllText(Printer).EndsWith(vbFormFeed & vbLf), 15))
            ' Only the part appended by this print is checked.
            Dim chart = File.ReadAllText(Printer).Substring(printed)
            Assert.Contains("Code Page 1252", chart)
            ' The upper Latin row of code page 1252 must appear in the chart.
            Assert.Contains("    ÀÁÂÃÄÅÆÇÈÉÊËÌÍÎÏ", chart)
        Finally
            File.Delete(lng)
        End Try
    End Sub
End Class

<Collection("StandbyApp")>
Public Class ServiceMenu
    Inherits ServicePages
    Public Sub New(a As StandbyApp)
        MyBase.New(a)
    End Sub

    <Fact>
    Public Sub WrongPassword_KeepsTheProductionMenuClosed()
        ' The production sequence is typed here, but with the service password.
        app.Press("Escape")
        app.Press(Chars(Production))
        See("!Inserire_password")
        app.Press(Chars("12345"))                                     ' the service password
        Threading.Thread.Sleep(1500)
        ' With the wrong password, the final tests page must not open.
        Assert.False(app.Shown("!Collaudo_finale"))
    End Sub

    <Fact>
    Public Sub TankScaleCalibration_TwoWeights_ChecksumRewritten()
        UnitApp.Sim("ScaleDrift", "4")                                ' 4 g on the tank scale: 0.004 kg
        Menu(Service, "1", "2")
        See("!Taratura_bilancia_bombola")
        ' An emptied field with Return is refused, and the first weight is asked again.
        app.Press("End", "BackSpace", "Return")                       ' no weight: refused, the first still asked
        See("!Il_valore_non_e_corretto") : Threading.Thread.Sleep(2500)
        See("!Appoggiare_il_primo_peso_di_riferimento !ed !inserire_il_valore !Premere_OK_per_confermare")
        app.Press("2", "Return")                                      ' 2 kg
        See("!Appoggiare_il_secondo_peso_di_riferimento !ed !inserire_il_valore !Premere_OK_per_confermare")
        app.Press("1", "2", "Return")                                 ' 12 kg
        See("!Taratura_completata") : app.Press("Return")
        ' The gain stays 1 over the 2 kg and 12 kg weights, and the offset takes away the 0.004
        ' kg.
        Assert.Equal("1.000000;-0.004000", Calibration("B1_REFRIGERANTE"))
        ' The app's ini records the day of the tank calibration as dd-MM-yyyy.
        Assert.Equal(Date.Now.ToString("dd-MM-yyyy"), UnitApp.IniValue("Tank"))
    End Sub

    <Fact>
    Public Sub TemperatureCalibration_TheReferenceProbe_ChecksumRewritten()
        ' The probe drifts by 1.5 with ambient at 20.
        UnitApp.Sim("TempDrift", "1.5") : UnitApp.Sim("Ambient", "20")
        Menu(Service, "1", "6")
        See("!Taratura !T1_ext")
        app.Press("2", "0", "Return")                                 ' the reference probe reads 20 C
        See("20.0", "!Ok")                                            ' the probe corrected
        app.Press("Return")
        See("!Taratura_completata") : app.Press("Return")
        ' The stored offset is the drift's negative.
        Assert.Equal("1.000000;-1.500000", Calibration("T1_EXT"))
    End Sub

    <Fact>
    Public Sub InputTest_TheChosenInputsReadings()
        Menu(Service, "2")
        See("!Test_ingressi")
        ' Taken after the page is up, so only the chosen input's reading counts.
        Dim from = app.Log.Length
        Tap(4, 65, 26)                                                ' LP
        app.Press("Return")
        ' The reading of the tapped row must appear in the trace.
        Assert.NotEqual(-1, Traced(from, "post VALUE 1 4"))
        app.Press("Escape")
    End Sub

    <Fact>
    Public Sub OutputTest_EachOutputOnAndOff()
        Dim from = app.Log.Length
        Menu(Service, "3")
        See("!Test_uscite")
        app.Press("Return")
        ' The vbLf ends the match, so a longer value starting with 0x1 is not taken for it.
        Dim [on] = Traced(from, "outputs 0x1" & vbLf)
        Assert.NotEqual(-1, [on])
        app.Press("Return")
        ' The search starts from the first output's position, so the off state must come after it.
        Assert.NotEqual(-1, Traced([on], "outputs 0" & vbLf))
        app.Press("Escape")
    End Sub

    <Fact>
    Public Sub ServiceData_PrintsWhatItShows()
        ' Invariant culture, because the library writes the value with a dot.
        Dim min = Double.Parse(LibValue("fCompressorRunTime"), Globalization.CultureInfo.InvariantCulture)
        ' Minutes shown as hours:minutes, e.g. 125 gives "2:05".
        Dim hours = CInt(Fix(min / 60)) & ":" & CStr(CInt(min Mod 60)).PadLeft(2, "0"c)
        Menu(Service, "4")
        See("!Tempo_vita_compressore", hours)
        Dim printed = Size(Printer)
        app.Press("Return")
        Assert.True(app.Until(Function() Size(Printer) > printed, 10))
        Dim print = File.ReadAllText(Printer).Substring(printed)
        ' The line holds the unit's serial.
        Assert.Contains("!Numero_di_serie...............AC788000001", print)
        ' The label is padded with dots so that label plus hours fill 42 characters; "2:05" pads
        ' the label to 38.
        Assert.Contains("!Tempo_vita_compressore".PadRight(42 - hours.Length, "."c) & hours, print)
        app.Press("Escape")
    End Sub

    <Fact>
    Public Sub ManualOilDrain_TheSeparatorsOilIntoTheBottle()
        ' 20 of oil in the separator, and the out bottle's level is read before the drain.
        UnitApp.Sim("SeparatorOil", "20")
        Dim oil = UnitApp.SimValue("OilOut")
        Menu(Service, "5")
        See("!Per_depressurizzare_il_separatore_olio_premere_il_tasto_ok")
        app.Press("Return")                                           ' open
        Threading.Thread.Sleep(2000)
        app.Press("Return", "Escape")                                 ' close, end
        See("!Procedura_completata") : app.Press("Return")
        ' The drain empties the separator completely.
        Assert.Equal(0, UnitApp.SimValue("SeparatorOil"), 2)
        ' All 20 end up in the out bottle.
        Assert.Equal(oil + 20, UnitApp.SimValue("OilOut"), 2)
    End Sub

    <Fact>
    Public Sub KeypadTest_TwoEscapesInARowLeave()
        Menu(Service, "6")
        See("!Keypad_test")
        ' One Escape after another key does not leave the page.
        app.Press("5", "Escape")
        Threading.Thread.Sleep(1000)
        Assert.True(app.Shown("!Keypad_test"))
        app.Press("Escape")
        ' The second Escape in a row returns to the service menu.
        See("!Dati_di_servizio")
    End Sub

    <Fact>
    Public Sub DisplayTest_ColoursThenThePageAgain()
        Menu(Service, "Right", "1")
        See("!Premere_OK_per_eseguire_il_test") : app.Press("Return")
        ' The page label disappears while the colours show.
        Assert.True(app.Until(Function() Not app.Shown("!Display_test"), 10))
        app.Press("Escape")                                           ' ends the colours
        See("!Display_test") : app.Press("Escape")
        See("!Board_test")
    End Sub

    <Fact>
    Public Sub BoardTest_EverySensorThenEveryRelay()
        Dim from = app.Log.Length
        Menu(Service, "Right", "3")
        See("!Test_Board", "!Ok")                                     ' after a reading of each sensor
        ' The sensor readings must be traced before the relays start.
        Assert.NotEqual(-1, Traced(from, "SetValue 1 11"))
        app.Press("Return")
        ' The inner search waits up to 60 for the pump's output, and the outer search finds all
        ' outputs off after it.
        Assert.NotEqual(-1, Traced(Traced(from, "outputs 0x80000", 60), "outputs 0" & vbLf))     ' up to the pump, and off
        app.Press("Escape")
    End Sub

    <Fact>
    Public Sub ManualAirPurge_TheValveLetsTheAirOut()
        ' 0.3 of air in the tank.
        UnitApp.Sim("TankAir", "0.3")
        Menu(Service, "Right", "Right", "2")
        See("!Pressione_obbiettivo", "!Ok=ON") : app.Press("Return")
        See("!Ok=OFF")
        Threading.Thread.Sleep(3000)
        app.Press("Return", "Escape")
        See("!Air_purge_info")
        ' After the purge, no more than 0.25 remains.
        Assert.InRange(UnitApp.SimValue("TankAir"), 0, 0.25)
    End Sub

    <Fact>
    Public Sub ServiceDisplay_ThePressures()
        Menu(Service, "Right", "Right", "5")
        See("!Display_pressures", "!Esc")
        Dim from = app.Log.Length
        ' Each search starts at from, so all three channels must be read, in any order.
        For Each channel In {4, 6, 5}
            Assert.True(Traced(from, "post VALUE 1 " & channel) >= 0, channel.ToString)
        Next
        app.Press("Escape")
    End Sub
End Class

<Collection("StandbyApp")>
Public Class ProductionMenu
    Inherits ServicePages
    Public Sub New(a As StandbyApp)
        MyBase.New(a)
    End Sub

    <Fact>
    Public Sub FinalTests_VacuumCircuitCharge()
        ' The vehicle circuit is empty, and the default charge is 0.5.
        UnitApp.Sim("Vehicle", "0") : UnitApp.Sim("ChargeDefault", "0.5")
        Dim from = app.Log.Length, tank = UnitApp.SimValue("Tank")
        Menu(Production, "2", "1")
        See("!Inserire_il_tempo_di_vuoto")
        app.Press("Home", "1", "Delete", "Delete", "Return")          ' 1 minute
        See("!Test_tenuta_in_corso", "!Procedura_completata") : app.Press("Return")
        ' The leak test's value must appear in the trace.
        Assert.NotEqual(-1, Traced(from, "SetValue 1 1" & vbLf))
        app.Press("2")
        See("!Premere_OK_per_aprire_valvole") : app.Press("Return")   ' EV3, EV16, EV14 open
        Dim [on] = Traced(from, "outputs 0xa004")
        Assert.NotEqual(-1, [on])
        ' The outputs-off search starts after the valves opened.
        app.Press("Escape")                                           ' closed
        Assert.NotEqual(-1, Traced([on], "outputs 0" & vbLf))
        app.Press("Escape")                                           ' the end
        See("!Procedura_completata") : app.Press("Return")
        app.Press("3")
        See("!Carica_in_corso", "0.500", "!Procedura_completata") : app.Press("Return")
        ' The 0.5 charged comes from the tank.
        Assert.Equal(tank - 0.5, UnitApp.SimValue("Tank"), 2)
    End Sub

    <Fact>
    Public Sub FinalTests_RefrigerantInTheCircuit_TheAlarmOffersEsc()
        ' With 0.6 in the vehicle, the vacuum refuses to start.
        UnitApp.Sim("Vehicle", "0.6")
        Dim from = app.Log.Length
        Menu(Production, "2", "1")
        See("!Pressione_troppo_alta", "!Esc")
        app.Press("Escape")                                           ' the library told, the procedure ends
        ' Escape must reach the library as its answer before the cancel page shows.
        Assert.NotEqual(-1, Traced(from, "SetValue 0 2" & vbLf))
        See("!Procedura_annullata", "(!programma)") : app.Press("Return")
    End Sub

    <Fact>
    Public Sub Brand_TheLayoutFileChosen()
        ' A layout ini that the Brand list shows under default.
        Dim lay = UnitApp.Unit & "/NANDFlash/ac/ACME.lay"
        File.WriteAllText(lay, "[LAYOUT]" & vbCrLf & String.Join(vbCrLf, {"Logo = default.gif", "Printheader = ", "Background = 255,255,255", "Valuesbackcolor = 0,0,0",
                          "Valuesforecolor = 255,255,255", "Menuforecolor = 255,0,0", "Buttonbackcolor = 176,224,230", "Lbltitle = ", "Unione = 0"}) & vbCrLf)
        Try
            Menu(Production, "5")
            See("!Brand")
            Tap(1, 65, 20)                                            ' ACME, under default
            app.Press("Return")
            See("!Collaudo_finale")
            ' The app's ini takes the file's name as Lbltitle, even though the file's Lbltitle is
            ' empty.
            Assert.Equal("ACME", UnitApp.IniValue("Lbltitle"))
            ' Menuforecolor is copied from the layout file.
            Assert.Equal("255,0,0", UnitApp.IniValue("Menuforecolor"))
        Finally
            ' The layout file is removed whether or not the asserts pass.
            File.Delete(lay)
        End Try
    End Sub

    <Fact>
    Public Sub HeliumTest_TheCompressorUpToTheTestPressure()
        Dim from = app.Log.Length
        Menu(Production, "6")
        See("!Premere_OK_per_aprire_le_elettrovalvole") : app.Press("Return")
        See("!Premere_ok_per_accendere_il_compressore") : app.Press("Return")
        ' The compressor's output must be switched on.
        Assert.NotEqual(-1, Traced(from, "outputs 0x40000"))
        Assert.NotEqual(-1, Traced(from, "phase F63"))                        ' it stopped at the test pressure
        app.Press("Escape")
        See("!Procedura_completata") : app.Press("Return")
    End Sub

    <Fact>
    Public Sub CompressorHpCycleTest_TheCyclesAsked()
        Dim from = app.Log.Length
        Menu(Development, "1")
        See("Number of cycles: ")
        app.Press("1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "1", "Return")   ' more than an Integer holds
        ' The value is refused, and the cycles are asked again.
        See("Wrong Value") : Threading.Thread.Sleep(2500)
        See("Number of cycles: ")
        app.Press("1", "Return")
        See("Reset Counter of Cycles Completed?") : app.Press("Return")
        Assert.True(app.WaitShown("Test Finished!", 60))              ' a cycle between two 15 s pauses
        app.Press("Return")
        ' The library must have traced the cycle.
        Assert.NotEqual(-1, Traced(from, "post VALUE 8 1"))
        ' The counter was reset, so it now holds the one cycle run.
        Assert.Equal("1.00", LibValue("fCompressorHpCycleTestCounter"))
        ' Aborted (STOP) with a vehicle picked: OK clears its data, so the next abort no longer asks.
        app.Standby() : app.Press("F6") : See("!DB_personale")
        ' A vehicle is picked from the personal database, so an abort has vehicle data to offer to
        ' clear.
        app.Press("1") : See("!Ok")
        app.Press("8", "8", "8", "Return") : See("VOLKSWAGEN")
        app.Press("Return") : See("VOLKSWAGEN-Golf V 2003-2008")
        app.Press("Return") : See("!Olio_usato")
        ' The first abort asks and OK clears the vehicle data; the second abort therefore does not
        ' ask.
        For Each asked In {True, False}
            app.Standby() : Menu(Development, "1")
            See("Number of cycles: ") : app.Press("1", "Return")
            See("Reset Counter of Cycles Completed?") : app.Press("Return")
            See("Cycle In Progress...") : app.Press("F8")
            See("!Chp_Test_Deleted")
            ' The question shows only while vehicle data is held.
            Assert.Equal(asked, app.Shown("!Cancellare_dati_veicolo? !Esc = !No; !Ok = !Si"))
            app.Press(If(asked, "Return", "Escape"))
        Next
    End Sub
End Class

' The production tests run at boot while the ini's Pt holds a number: 1 tank tare and helium test, then
' a restart; 2 display, recovery, air purge, then the unit made ready to ship (its ini removed).
Public Class ProductionTestsAtBoot
    ''' <summary>
    ''' Pt is written to the app's ini after the defaults and before Start, because the boot reads
    ''' it.
    ''' </summary>
    Private Shared Sub Boot(app As UnitApp, pt As String)
        AC788app.modApp.app_IniSetup()
        AC788app.modApp.app_IniRewriteDefaultVals(UnitApp.Ini)
        AC788app.modApp.app_IniWriteGeneral2(UnitApp.Ini, "APPLICATION", "Pt", pt)
        app.Start()
    End Sub

    <Fact>
    Public Sub Pt1_TankTareThenHeliumTest_ThenARestart()
        ' Each boot test uses its own UnitApp instead of the shared fixture; Using disposes it at
        ' the end.
        Using app As New UnitApp()
            Boot(app, "1")
            Assert.True(app.WaitShown("!Modalita_automatica?", 60))
            app.Press("Escape")                                       ' the tare entered
            Assert.True(app.WaitShown("!Tara", 15))
            ' An emptied field with Return is refused before the tare is entered.
            app.Press("End", "BackSpace", "Return")                   ' no tare: refused, then entered
            Assert.True(app.WaitShown("!Dati_errati", 15)) : Threading.Thread.Sleep(2000)
            ' 6.5 kg is the tare, which the library stores as "6.500".
            app.Press("6", "period", "5", "Return")
            Assert.True(app.WaitShown("!Procedura_completata", 15)) : app.Press("Return")
            Assert.True(app.WaitShown("!Premere_OK_per_aprire_le_elettrovalvole", 15)) : app.Press("Return")
            Assert.True(app.WaitShown("!Premere_ok_per_accendere_il_compressore", 15)) : app.Press("Escape")
            Assert.True(app.WaitShown("!Procedura_completata", 15)) : app.Press("Return")
            ' This trace line marks the app closing for the restart.
            Assert.True(app.Until(Function() app.Log.Contains("GoProcedure 0 -1"), 30))     ' the app closes
            Assert.Equal("6.500", AC788app.modIo.io_IniGetValueString("AC788lib_values.ini", "", "fTankTare"))
            ' Pt moves on to the second stage.
            Assert.Equal("2", UnitApp.IniValue("Pt"))
        End Using
    End Sub

    <Fact>
    Public Sub Pt2_DisplayRecoveryAirPurge_ThenShipMode()
        Using app As New UnitApp()
            ' 0.3 in the vehicle, recovered at 0.05 per step.
            UnitApp.Sim("Vehicle", "0.3") : UnitApp.Sim("RecoveryRate", "0.05")
            Boot(app, "2")
            Assert.True(app.WaitShown("!Display_cells", 60))
            Threading.Thread.Sleep(2000)                              ' the page has picked its channels
            app.Press("Escape")
            ' Recovery and air purge must both end with result 1, within 90.
            Assert.True(app.Until(Function() app.Log.Contains("procedure 3 ends: 1") AndAlso app.Log.Contains("procedure 6 ends: 1"), 90))
            Assert.True(app.WaitShown("!Olio_usato", 30))
            ' The unit is ready to ship once the app's ini is gone.
            Assert.False(File.Exists(UnitApp.Ini))
            ' The recovery emptied the vehicle, checked to three decimals.
            Assert.Equal(0, UnitApp.SimValue("Vehicle"), 3)
        End Using
    End Sub
End Class
