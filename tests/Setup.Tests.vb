' The setup, reports, update and video jobs through the app's own pages and menus: keys go through
' app_OnKey as in AppPages, the device library's messages through app_LanciaAutoma(IOMESSAGE). The
' library is AC788lib's stand-in (AC788lib_values.ini, printer.txt), the WiFi module 1234WFlib's
' (\Windows\wifi.ini), the registry Mono's (MONO_REGISTRY_PATH). Unit files a test changes are put back.
Public Class SetupJobs
    Inherits InUnit
    Implements IDisposable

    ''' <summary>
    ''' A single delegate for the whole class, created once with the type; the static constructor
    ''' registers it, so every test instance shares the same registration.
    ''' </summary>
    Private Shared ReadOnly wf As New AC788app.modIo.WF_READVALUES(AddressOf AC788app.modIo.WF_Callback) ' kept: the module calls it
    ''' <summary>
    ''' Maps each unit file given to Keep to its bytes from before the test touched it, or to
    ''' Nothing when the file did not exist yet; Dispose writes the bytes back or deletes the file.
    ''' </summary>
    Private ReadOnly saved As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' The value of every gauIni entry, index for index, so Dispose can put the in-memory ini table
    ''' back even when a test changed values without saving them.
    ''' </summary>
    Private ReadOnly vals As String()

    ''' <summary>
    ''' Runs once before the first test of the class: it builds the app only when no main form
    ''' exists yet, registers the WiFi callback, fills the drawing globals if they are still empty
    ''' and initialises printing, so each test can open a page directly without passing through
    ''' standby.
    ''' </summary>
    Shared Sub New()
        If AC788app.modMain.fMain Is Nothing Then SetUpApp()
        AC788app.modIo.WF_SetCallBack(wf)                                            ' as modMain does at start
        ' gBruBlack serves as the marker: when it is already set, an earlier setup filled all of
        ' these globals and they are left as they are.
        If AC788app.modAppLayout.gBruBlack Is Nothing Then                           ' what frmMain_Load draws standby with
            AC788app.modAppLayout.gFnt = New Drawing.Font("Courier", 8) : AC788app.modAppLayout.gFntCN10 = New Drawing.Font("Courier New", 10, Drawing.FontStyle.Bold)
            AC788app.modAppLayout.gBruBlack = Drawing.Brushes.Black : AC788app.modAppLayout.gBruWhite = Drawing.Brushes.White : AC788app.modAppLayout.gBruBlu = Drawing.Brushes.Blue
            AC788app.modAppLayout.gBruGreen = Drawing.Brushes.Green : AC788app.modAppLayout.gBruRed = Drawing.Brushes.Red : AC788app.modAppLayout.gPen = Drawing.Pens.White
            AC788app.modAppLayout.gBruBack = New Drawing.SolidBrush(AC788app.modAppLayout.gColBackground)
        End If
        AC788app.modStampa.prn_Init()                                                ' as modMain does at start
    End Sub

    ' The unit's form is on screen, so the pages find their buttons visible; shown here, its Load would
    ' start standby, so only Mono's visible flag of the form is set.
    Private Shared Sub OnScreen(v As Boolean)
        ' The private field is written by reflection instead of calling Show, so Visible reads
        ' True on the form and its children while the form's Load handler never runs.
        GetType(Windows.Forms.Control).GetField("is_visible", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(AC788app.modMain.fMain, v)
    End Sub

    ''' <summary>
    ''' The order matters: the path globals must point at the flash folder before the ini is checked
    ''' and read, and the files must be kept before any test writes to them.
    ''' </summary>
    Public Sub New()
        AC788app.modApp.App.strPath = "\NANDFlash\ac\"
        AC788app.modApp.gstrNfIni = "\NANDFlash\ac\AC788app.ini"
        ' The file is created with default values only when it is missing, so the ini read below
        ' finds every key.
        If Not File.Exists("NANDFlash/ac/AC788app.ini") Then AC788app.modApp.app_IniRewriteDefaultVals(AC788app.modApp.gstrNfIni) ' as modMain makes it
        Keep("NANDFlash/ac/AC788app.ini", "NANDFlash/ac/AC788lib_values.ini", "printer.txt")
        ' An empty first garage entry means app_ReadIniValues has not run in this process; it runs
        ' only once, so later instances start from the values Dispose put back.
        If AC788app.modApp.gastrGarage(0) Is Nothing Then AC788app.modApp.app_ReadIniValues() ' as modMain does at start
        ' Taken after the read, so the snapshot holds the ini's values rather than empty ones.
        vals = AC788app.modApp.gauIni.Select(Function(x) x.Val).ToArray()
        OnScreen(True)
    End Sub

    ''' <summary>
    ''' Call this before a test writes a file. A path that is already kept is skipped, so a second
    ''' call never replaces the pre-test content with a changed one.
    ''' </summary>
    Private Sub Keep(ParamArray files As String())
        For Each f In files
            If Not saved.ContainsKey(f) Then saved(f) = If(File.Exists(f), File.ReadAllBytes(f), Nothing)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A snapshot of Nothing means the file did not exist before the test, so it is deleted;
        ' otherwise the file is rewritten with its old bytes.
        For Each f In saved
            If f.Value Is Nothing Then File.Delete(f.Key) Else File.WriteAllBytes(f.Key, f.Value)
        Next
        For i = 0 To vals.Length - 1
            AC788app.modApp.gauIni(i).Val = vals(i)
        Next
        ' A test that ends on a text entry, such as a WiFi passcode, leaves the input box open; it
        ' is closed here so the next test starts without one.
        If AC788app.modAppLayout.gblnInputBoxView Then AC788app.modAppLayout.app_InputBox(False)
        OnScreen(False)
        AC788app.modApp.App.strPath = Nothing
    End Sub

    ''' <summary>
    ''' Enters page p as if from the init page. SetPag first makes gPag init, then app_StartPag
    ''' receives that page as the one being left. A page can refuse to open and leave gPag at init,
    ''' and some tests check for that.
    ''' </summary>
    Private Shared Sub Start(p As AC788app.modApp.PAG)
        AC788app.modApp.SetPag(AC788app.modApp.PAG.init)
        AC788app.modApp.app_StartPag(AC788app.modApp.gPag, -1, p)
    End Sub

    ''' <summary>
    ''' Use this for pages that are expected to open: it asserts that the app reached p and did not
    ''' stay on init.
    ''' </summary>
    Private Shared Sub Open(p As AC788app.modApp.PAG)
        Start(p)
        Assert.Equal(p, AC788app.modApp.gPag)
    End Sub

    Private Shared Sub Keys(ParamArray k As Integer())
        For Each c In k
            ' Each code takes the same path as a key pressed on the unit. 13 is Enter (OK), 27 is
            ' Esc, 37 to 40 are the arrow keys and 49 to 54 are the digits 1 to 6.
            AC788app.modApp.app_OnKey(c)
        Next
    End Sub

    Private Shared Sub Idle()                                                        ' the library's IDLE message
        AC788app.modApp.app_LanciaAutoma(AC788app.modApp.AUTOMA.IOMESSAGE, AC788app.modIo.IOMSG.IDLE, 0)
    End Sub

    Private Shared Function Shown(text As String) As Boolean
        ' Control slots that hold Nothing are skipped. The text must match exactly and the control
        ' must be visible.
        Return AC788app.modAppLayout.gCtl.Ctl.Any(Function(c) c.ctl IsNot Nothing AndAlso c.ctl.Visible AndAlso c.ctl.Text = text)
    End Function

    Private Shared Function Txt(id As AC788app.modLingue.IDS) As String                ' the code's fallback text: no language DLL
        ' Tests compare against this text instead of literal words, so they hold whatever the
        ' built-in text is.
        Return AC788app.modLingue.lng_Gets(id)
    End Function

    Private Shared Function Ctl(i As Integer) As Windows.Forms.Control
        Return AC788app.modAppLayout.gCtl.Ctl(i).ctl
    End Function

    Private Shared Function List() As AC788app.clsLstMobile                         ' the page's list; a touch selects a row
        ' Last() throws when the form has no clsLstMobile, so call this only while a page that
        ' shows a list is open.
        Return AC788app.modMain.fMain.Controls.OfType(Of AC788app.clsLstMobile)().Last()
    End Function

    Private Shared Function Rows() As String()
        ' Only the des column of each row, in list order.
        Return List().Items.Cast(Of AC788app.UDT_LSTCOLITEM)().Select(Function(r) r.des).ToArray()
    End Function

    Private Shared Function Ini(file As String, key As String) As String             ' "Key = value" of an ini file
        ' Each line is split at '=' and the first line whose trimmed left part equals key gives
        ' the answer. A line such as "Connected =" yields "", while a missing key yields Nothing,
        ' so the two cases can be told apart. Section headers are ignored, so the first section
        ' that has the key wins.
        Return IO.File.ReadAllLines(file).Select(Function(l) l.Split("="c)).Where(Function(kv) kv(0).Trim() = key).Select(Function(kv) kv(1).Trim()).FirstOrDefault()
    End Function

    <Fact>
    Public Sub Language_OkStoresTheChosenOne_WithoutItsFileThePageRefuses()
        ' The language is a process-wide global; it is put back in Finally so the choice made here
        ' does not change the texts later tests see.
        Dim old = AC788app.modLingue.gidLngg
        Try
            Start(AC788app.modApp.PAG.I10)                                          ' no language file in the unit
            Assert.Equal(AC788app.modApp.PAG.init, AC788app.modApp.gPag)            ' "not available", back
            ' Empty files are enough for the page to list the languages. They are kept first so
            ' that Dispose removes them again.
            Keep("NANDFlash/ac/EN.dll", "NANDFlash/ac/DE.dll")
            File.WriteAllText("NANDFlash/ac/EN.dll", "") : File.WriteAllText("NANDFlash/ac/DE.dll", "")
            Open(AC788app.modApp.PAG.I10)
            Assert.Equal({Txt(AC788app.modLingue.IDS.Inglese), Txt(AC788app.modLingue.IDS.Tedesco)}, Rows())
            ' Index 1 is the German row in the order asserted above, so OK must store "DE".
            List().SelectedIndex = 1
            Keys(13)
            Assert.Equal("DE", Ini("NANDFlash/ac/AC788app.ini", "Language"))
            Assert.Equal(AC788app.modApp.PAG.init, AC788app.modApp.gPag)
        Finally
            AC788app.modLingue.gidLngg = old
        End Try
    End Sub

    <Fact>
    Public Sub DateTime_HoursGoAtMost48EitherWay_MinutesOnlyForwardUpTo59_EscSetsNothing()
        Open(AC788app.modApp.PAG.I20)
        ' Ctl(5) shows the date and time the page proposes, in day-month-year hours:minutes form.
        Dim shown = Function() Date.ParseExact(Ctl(5).Text, "dd-MM-yyyy HH:mm", Nothing)
        Dim t0 = shown()
        Keys(37)                                                                     ' Left: no minute below the start
        Assert.Equal(t0, shown())
        ' 61 presses of Right move the time only 59 minutes forward: the two extra presses are
        ' ignored at the cap.
        Keys(Enumerable.Repeat(39, 61).ToArray())
        Assert.Equal(t0.AddMinutes(59), shown())
        ' 50 presses of Up stop at 48 hours ahead; the 59 minutes stay.
        Keys(Enumerable.Repeat(38, 50).ToArray())
        Assert.Equal(t0.AddMinutes(59).AddHours(48), shown())
        ' 100 presses of Down go from 48 hours ahead to the limit of 48 hours before the start, so
        ' the result is t0 plus 59 minutes minus 48 hours.
        Keys(Enumerable.Repeat(40, 100).ToArray())
        Assert.Equal(t0.AddMinutes(59).AddHours(-48), shown())
        Keys(27)
        Assert.Equal(AC788app.modApp.PAG.init, AC788app.modApp.gPag)
        ' After Esc the ini is byte for byte what the constructor kept.
        Assert.Equal(saved("NANDFlash/ac/AC788app.ini"), File.ReadAllBytes("NANDFlash/ac/AC788app.ini"))
    End Sub

    <Fact>
    Public Sub Units_OkStoresPounds()
        Dim old = AC788app.modApp.gidMetrica
        Try
            Open(AC788app.modApp.PAG.I30)
            ' Row 1 is pounds. OK writes "EN" to Udm and also sets the global that the Finally
            ' block restores.
            List().SelectedIndex = 1
            Keys(13)
            Assert.Equal("EN", Ini("NANDFlash/ac/AC788app.ini", "Udm"))
            Assert.Equal(AC788app.modApp.GMETRICA.EN, AC788app.modApp.gidMetrica)
        Finally
            AC788app.modApp.gidMetrica = old
        End Try
    End Sub

    <Fact>
    Public Sub Versions_ListTheUnitsModules_SerialShowsTheNumber()
        Open(AC788app.modApp.PAG.VERSION)
        ' ToDictionary throws on a duplicate label, so each module row needs a distinct name.
        Dim r = List().Items.Cast(Of AC788app.UDT_LSTCOLITEM)().ToDictionary(Function(x) x.des, Function(x) x.dat)
        Assert.Equal("1.0.0.0", r(Txt(AC788app.modLingue.IDS.Applicazione)))         ' AC788app.exe's file version
        ' The Installer row is present exactly when the updater is on the card.
        Assert.Equal(File.Exists("SDMemory/updAC788.exe"), r.ContainsKey("Installer"))
        Dim os = File.ReadAllLines("Windows/osversion")                              ' the OS build date and time
        Assert.Equal(os(1) & " " & os(2).Substring(0, 5).Replace(".", ":"), r("OS TS " & os(0)))
        Keys(13)
        ' Set before the page opens, because the page shows the serial it finds when it starts.
        AC788app.modApp.gstrSerialNumber_display = "AC788000042"
        Open(AC788app.modApp.PAG.I70)
        Assert.True(Shown("AC788000042"))
        Keys(27)
        Assert.Equal(AC788app.modApp.PAG.init, AC788app.modApp.gPag)
    End Sub

    <Fact>
    Public Sub Garage_OkStoresTheEditedField_F6PrintsTheHeader()
        Dim old = AC788app.modApp.gastrGarage(0)
        Try
            Open(AC788app.modApp.PAG.I50)
            ' The text is set directly, as if typed; the page notices the change only when its
            ' next IDLE message arrives.
            Ctl(1).Text = "Officina Rossi"
            Idle()                                                                   ' the edit is seen: OK shows
            Assert.True(Ctl(14).Visible)
            Keys(13)
            Assert.Equal("Officina Rossi", Ini("NANDFlash/ac/AC788app.ini", "Name"))
            ' 117 is F6. The print goes to printer.txt, which the constructor kept, so Dispose
            ' restores it.
            Keys(117)
            Assert.Contains("Officina Rossi", File.ReadAllText("printer.txt"))
            Keys(27)
        Finally
            AC788app.modApp.gastrGarage(0) = old
        End Try
    End Sub

    <Fact>
    Public Sub Enablings_OkTogglesTheWiFiMenu_InTheLibraryAndItsIni_TheMenuFollows()
        ' Both flags are globals, and the end of the test sets them back.
        Dim wasOn = AC788app.modIo.gblnWIFIMenu, dll = AC788app.modIo.gblnWIFIDllPresent
        Dim v, unused As Single
        ' Forced on so the Enablings page lists the WiFi row. The row is then found by its text,
        ' not by a fixed index.
        AC788app.modIo.gblnWIFIDllPresent = True                                    ' the module's file is there
        Open(AC788app.modApp.PAG.I60)
        Dim row = Array.IndexOf(Rows(), Txt(AC788app.modLingue.IDS.WIFI_wifi_configurations))
        List().SelectedIndex = row
        Keys(13)
        Assert.Equal(Not wasOn, AC788app.modIo.gblnWIFIMenu)
        ' The library's ini stores the flag with two decimals, so on is "1.00" and off is "0.00".
        Assert.Equal(If(wasOn, "0.00", "1.00"), Ini("NANDFlash/ac/AC788lib_values.ini", "bWIFIMenu"))
        ' Read back through the library itself as well as from its ini, so both must hold the new
        ' state.
        AC788app.modIo.io_GetData(AC788app.modIo.TYPEDATA.VALUE, AC788app.modIo.IOSETUPVAL.bWIFIMenu, v, unused)
        Assert.Equal(If(wasOn, 0, 1), v)
        Open(AC788app.modApp.PAG.MENUSETUP)
        ' After Right in the setup menu, the WiFi item must be visible exactly when the flag is
        ' on.
        Keys(39)
        Assert.Equal(Not wasOn, Shown(Txt(AC788app.modLingue.IDS.WIFI_wifi_configurations)))
        ' A second toggle puts the flag back; Esc then leaves the page.
        Open(AC788app.modApp.PAG.I60)                                               ' back as it was
        List().SelectedIndex = row
        Keys(13, 27)
        Assert.Equal(wasOn, AC788app.modIo.gblnWIFIMenu)
        AC788app.modIo.gblnWIFIDllPresent = dll
    End Sub

    Private Function Registry() As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key or creates it, so the caller never gets Nothing even on a
        ' fresh registry.
        Return Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Comm\FEC1\Parms\TcpIp")
    End Function

    <Fact>
    Public Sub Ethernet_DhcpAndStaticAddress_GoToFec1CfgAndTheAdapterKey()
        Keep("NANDFlash/ac/FEC1.cfg")
        ' A static configuration to start from, so switching to DHCP is a visible change in both
        ' places.
        File.WriteAllText("NANDFlash/ac/FEC1.cfg", "[TYPE]" & vbCrLf & "AddressType = Static" & vbCrLf & "[IPInformation]" & vbCrLf &
                          "Ip = 127.0.0.1" & vbCrLf & "Subnet = 255.0.0.0" & vbCrLf & "Gateway = 127.0.0.1" & vbCrLf)
        ' Makes sure the adapter key exists before the page writes to it; the handle is closed at
        ' once.
        Registry().Close()
        Open(AC788app.modApp.PAG.MENUETHERNET)
        Keys(49)                                                                     ' DHCP
        Assert.Equal("DHCP", Ini("NANDFlash/ac/FEC1.cfg", "AddressType"))
        ' The page stores EnableDHCP as the integer 1.
        Assert.Equal(1, Registry().GetValue("EnableDHCP"))
        Open(AC788app.modApp.PAG.I80)
        ' Only the address is changed; the subnet and gateway shown come from the FEC1.cfg written
        ' above.
        Ctl(1).Text = "127.0.0.2"
        Keys(13)
        Assert.Equal({"Static", "127.0.0.2"}, {Ini("NANDFlash/ac/FEC1.cfg", "AddressType"), Ini("NANDFlash/ac/FEC1.cfg", "Ip")})
        ' The values are compared as strings so the integer EnableDHCP and the address strings fit
        ' one list; the subnet and gateway are the cfg's, unchanged.
        Assert.Equal({"0", "127.0.0.2", "255.0.0.0", "127.0.0.1"},
                     {"EnableDHCP", "IpAddress", "Subnetmask", "DefaultGateway"}.Select(Function(n) CStr(Registry().GetValue(n))))
        ' OK on the static address page returns to the setup menu, not to the Ethernet menu.
        Assert.Equal(AC788app.modApp.PAG.MENUSETUP, AC788app.modApp.gPag)
    End Sub

    Private Sub WiFiNetworks()
        ' Kept before it is rewritten. The new file has a card with no network connected, a strong
        ' Shop network with a key and addresses, and a weaker Guest network; its lines end in LF
        ' only.
        Keep("Windows/wifi.ini")
        File.WriteAllText("Windows/wifi.ini", "[Card]" & vbLf & "Name = WLAN1" & vbLf & "Mac = 00:1A:2B:3C:4D:5E" & vbLf & "Connected =" & vbLf &
                          "[Network Shop]" & vbLf & "Signal = -48" & vbLf & "Authentication = 7" & vbLf & "Privacy = 6" & vbLf & "Key = shop2024" & vbLf &
                          "Ip = 127.0.0.2" & vbLf & "Subnet = 255.0.0.0" & vbLf & "Gateway = 127.0.0.1" & vbLf & "Dhcp = 1" & vbLf &
                          "[Network Guest]" & vbLf & "Signal = -83" & vbLf & "Privacy = 1" & vbLf)
    End Sub

    <Fact>
    Public Sub WiFi_ScanListsTheNetworks_OkWithItsKeyConnects_OkAgainDisconnects_InfoShowsTheCard()
        WiFiNetworks()
        Open(AC788app.modApp.PAG.WIFI)
        ' A signal of -48 is stronger than -83, so Shop comes before Guest.
        Assert.Equal({"Shop", "Guest"}, Rows())                                      ' strongest first
        ' Enter on the first row, Shop, asks for its passcode in txtMobInput.
        Keys(13)                                                                     ' Shop: its passcode
        AC788app.modAppLayout.txtMobInput.Text = "shop2024"
        ' The passcode matches Shop's Key in the ini, so the connection is made.
        Keys(13)
        Idle() : Idle()                                                              ' the card's state is read after two
        Assert.Equal({"WLAN1", "Shop"}, {AC788app.modIo.gstrWFCardName, AC788app.modIo.gstrWFSSIDConnected})
        Assert.Equal("Shop", Ini("Windows/wifi.ini", "Connected"))
        ' The connected network is also marked as preferred in the ini.
        Assert.Equal("1", Ini("Windows/wifi.ini", "Preferred"))
        Open(AC788app.modApp.PAG.WIFI_INFO)
        ' The values are read from controls 1, 3, 5, 7, 9 and 11 in that order; Dhcp = 1 shows as
        ' "enabled".
        Assert.Equal({"WLAN1", "Shop", "127.0.0.2", "255.0.0.0", "127.0.0.1", "enabled"}, {1, 3, 5, 7, 9, 11}.Select(Function(i) Ctl(i).Text))
        Keys(27)
        Open(AC788app.modApp.PAG.WIFI)
        Keys(13, 27)                                                                 ' a network chosen, its passcode not given
        ' After this pair of keys the ini shows no connected network.
        Assert.Equal("", Ini("Windows/wifi.ini", "Connected"))
    End Sub

    <Fact>
    Public Sub WiFi_AWrongPasscodeIsRefused_NoCardLeavesThePage()
        WiFiNetworks()
        Open(AC788app.modApp.PAG.WIFI)
        Keys(13)
        ' Not Shop's key, so the connection must be refused.
        AC788app.modAppLayout.txtMobInput.Text = "guess"
        Keys(13)
        Assert.Equal("", Ini("Windows/wifi.ini", "Connected"))
        ' After the refusal the page stays open for another try.
        Assert.Equal(AC788app.modApp.PAG.WIFI, AC788app.modApp.gPag)
        Keys(27)
        ' A card section with no name: the WiFi page then refuses to open. Start is used instead
        ' of Open because the page is expected to send the app back to init.
        File.WriteAllText("Windows/wifi.ini", "[Card]" & vbLf)
        Start(AC788app.modApp.PAG.WIFI)
        Assert.Equal(AC788app.modApp.PAG.init, AC788app.modApp.gPag)
    End Sub

    ' The Reports row of Enablings switched (OK), then the Reports item of the functions menu keyed.
    Private Shared Sub ReportsEnabling(value As String)
        ' Each call toggles the Reports enabling once; the ini's Enabling key then holds value.
        Open(AC788app.modApp.PAG.I60)
        List().SelectedIndex = Array.IndexOf(Rows(), Txt(AC788app.modLingue.IDS.Reports))
        Keys(13)
        Assert.Equal(value, Ini("NANDFlash/ac/AC788app.ini", "Enabling"))
        Open(AC788app.modApp.PAG.MENUFUNCTIONS)
        ' 54 is the digit 6. The functions menu opens the reports menu only when reports are
        ' enabled; otherwise it stays on MENUFUNCTIONS.
        Keys(54)
    End Sub

    Private Sub Reports(ParamArray lines As String())
        ' Forced off in memory so the first toggle in ReportsEnabling turns reports on.
        AC788app.modApp.gauIni(AC788app.modApp.GINIKEY.ENABLING).Val = "0"           ' off, as the app reads its ini
        Keep("NANDFlash/ac/AC788reports.csv", "SDMemory/Reports/AC788reports.csv")
        ' The card copy is removed so the first export finds no file there.
        File.Delete("SDMemory/Reports/AC788reports.csv")
        File.WriteAllLines("NANDFlash/ac/AC788reports.csv", lines)
        ReportsEnabling("1")
        Assert.Equal(AC788app.modApp.PAG.MENUREPORTS, AC788app.modApp.gPag)
    End Sub

    <Fact>
    Public Sub Reports_ExportOnceToTheCard_PrintTotalsAndLines_ViewThem_Delete()
        Dim csv = {"AC788000001;2024/05/17;10:30;FIAT;Punto;AB123CD;12000;0.45;0.50;0;5;20", "AC788000001;2024/05/18;11:00;VW;Golf;XY987ZW;30000;0.55;;0;0;0"}
        Reports(csv)
        Keys(49, 13)                                                                 ' export, OK
        Assert.Equal(csv, File.ReadAllLines("SDMemory/Reports/AC788reports.csv"))
        ' A third record is added to the flash file after the export, so a second export would
        ' differ from the card copy; it is still refused.
        File.AppendAllLines("NANDFlash/ac/AC788reports.csv", {"AC788000001;2024/05/19;09:15;VW;Polo;ZZ111AA;5000;;0.75;0;0;0"})
        Keys(49, 13)                                                                 ' again: already on the card, refused
        Assert.Equal(csv, File.ReadAllLines("SDMemory/Reports/AC788reports.csv"))
        ' Deleted so that printer.txt holds only this print.
        File.Delete("printer.txt")
        Keys(51, 13)                                                                 ' print, OK
        Dim printed = File.ReadAllText("printer.txt")
        ' The eighth fields add up: 0.45 + 0.55 + (empty) = 1.000, after the dot padding; [.,]
        ' accepts either decimal separator.
        Assert.Matches(Txt(AC788app.modLingue.IDS.Recuperati) & "\.+1[.,]000 ", printed) ' the totals
        ' The ninth fields add up: 0.50 + (empty) + 0.75 = 1.250.
        Assert.Matches(Txt(AC788app.modLingue.IDS.Caricati) & "\.+1[.,]250 ", printed)
        ' Dates are printed as day/month/year with the time, converted from the stored
        ' year/month/day.
        Assert.Contains("17/05/2024 10:30", printed)
        Keys(52)                                                                     ' view
        Assert.Equal(AC788app.modApp.PAG.U64, AC788app.modApp.gPag)
        Dim view = AC788app.uReports.lstReports.Items.Cast(Of String)().ToArray()
        Assert.Equal(12, view.Length)                                                ' 4 weights: date, value, blank each
        ' Three entries per weight: the first record has two weights and the other two have one
        ' each, so the second record's date is at index 6 and the third's at index 9.
        Assert.Equal({"18/05/2024 11:00", "19/05/2024 09:15"}, {view(6), view(9)})
        ' Esc returns to the reports menu, 2 chooses delete and OK confirms.
        Keys(27, 50, 13)                                                             ' back, delete, OK
        Assert.False(File.Exists("NANDFlash/ac/AC788reports.csv"))
        ' Toggling again turns reports off, so 6 in the functions menu no longer leaves it.
        ReportsEnabling("0")                                                        ' the item grey again
        Assert.Equal(AC788app.modApp.PAG.MENUFUNCTIONS, AC788app.modApp.gPag)
    End Sub

    <Fact>
    Public Sub Update_Database_CopiesEachValidDbFromTheCardAsDbA()
        Keep("SDMemory/db/bad.db", "NANDFlash/ac/dbecold.dbA", "NANDFlash/ac/bad.dbA")       ' dbecold.db: on the card as start.sh lays it
        ' A .db file that is not a database; the update must skip it.
        File.WriteAllText("SDMemory/db/bad.db", "not a database")
        Open(AC788app.modApp.PAG.MENUUPDATE)
        Keys(50, 13)                                                                 ' database, OK
        ' Copied byte for byte, with the extension changed to .dbA.
        Assert.Equal(File.ReadAllBytes("SDMemory/db/dbecold.db"), File.ReadAllBytes("NANDFlash/ac/dbecold.dbA"))
        Assert.False(File.Exists("NANDFlash/ac/bad.dbA"))
    End Sub

    <Fact>
    Public Sub Update_Application_EndsTheAppForTheUpdater()
        Open(AC788app.modApp.PAG.MENUUPDATE)
        Keys(49, 13)                                                                 ' application, OK
        Try
            Assert.Equal(AC788app.modApp.SHUTDOWN.UPDATE, AC788app.modApp.gShutDown) ' standby's next second closes the app: launch.exe
            Assert.Equal(AC788app.modApp.PAG.STBY, AC788app.modApp.gPag)
        Finally
            ' Reset so later tests do not end the app.
            AC788app.modApp.gShutDown = AC788app.modApp.SHUTDOWN.NORMAL
            ' Puts the device library back on its IDLE procedure.
            AC788app.modIo.io_GoProcedure(AC788app.modIo.IOPROC.IDLE, 0)
        End Try
    End Sub

    <Fact>
    Public Sub Video_OkHandsTheChosenVideoToThePlayer()
        Keep("SDMemory/Multimedia/AC788_EN_0003_Recovery.wmv", "SDMemory/Multimedia/Intro.wmv", "NANDFlash/ac/player.exe")
        Directory.CreateDirectory("SDMemory/Multimedia")
        File.WriteAllText("SDMemory/Multimedia/AC788_EN_0003_Recovery.wmv", "")
        ' Kept first so that Dispose deletes it again.
        File.WriteAllText("SDMemory/Multimedia/Intro.wmv", "")                      ' a name without the four fields
        If saved("NANDFlash/ac/player.exe") Is Nothing Then                          ' where start.sh puts it
            ' The player comes from the stub build, found relative to the test assembly's folder,
            ' when the unit has none.
            File.Copy(Path.Combine(Path.GetDirectoryName(New Uri(GetType(SetupJobs).Assembly.CodeBase).LocalPath), "../../../../stubs/player/bin/Debug/net48/player.exe"), "NANDFlash/ac/player.exe")
        End If
        Open(AC788app.modApp.PAG.MENUFUNCTIONS)
        Keys(53)                                                                     ' video: the list
        ' The four-field name shows only its last field; the other name shows whole without its
        ' extension.
        Assert.Equal({"Recovery", "Intro"}, Rows())
        ' Enter plays the first row.
        Keys(13)
        Dim cmd = Function(d As String)                                              ' a process's arguments
                      ' /proc/<pid>/cmdline separates arguments with NUL characters. A read that
                      ' fails, for example because the process ended, gives one empty argument so
                      ' the search goes on.
                      Try : Return File.ReadAllText(d & "/cmdline").Split(ChrW(0)) : Catch : Return {""} : End Try
                  End Function
        Dim player As String = Nothing
        ' Polls up to 50 times at 100 ms, about five seconds, because the player starts without
        ' the app waiting for it.
        For i = 1 To 50
            ' A match has an argument ending in player.exe and also the arguments "0003" and "EN",
            ' the number and language fields of the file name.
            player = Directory.GetDirectories("/proc").FirstOrDefault(Function(d) cmd(d).Any(Function(a) a.EndsWith("player.exe")) AndAlso cmd(d).Contains("0003") AndAlso cmd(d).Contains("EN"))
            If player IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.NotNull(player)
        ' The /proc directory name is the process id. The player is killed so it does not outlive
        ' the test.
        Process.GetProcessById(CInt(Path.GetFileName(player))).Kill()
        Keys(27)
    End Sub
End Class
