' Starts the application. It shows a splash window, then brings up these parts in a fixed order:
' the I/O library, the WiFi library, the printer, a companion server process, the language, the
' database and a PelveBex server object. It then runs the main form until that form closes. Each
' step writes its name to the debug log and to the splash label, so a start that stalls shows
' where it stopped. Results are kept in shared globals: readiness flags such as gblnIoOk and
' gblnChecksumError, and feature switches read from the library. Settings saved in \NANDFlash\ are
' merged into the ini files before the library configuration is read a second time.
Imports AC788app.modApp
Imports System.Threading
Imports System.Runtime.InteropServices
Imports AC788app.modIo
Imports AC788app.modLingue

#Const TEST = False

Module modMain

    'Main Object
    Public WithEvents fMain As frmMain

    'Splash Windows
    Public WithEvents fSplash As frmSplash
    ''' <summary>
    ''' Handshake flag for goSplash: it is cleared before the splash is shown, and goSplash waits
    ''' until it turns True.
    ''' </summary>
    Public gblnOkSplash As Boolean

    ''' <summary>
    ''' The values run 0, 1, 2, so RecoveryOldValues makes one pass for each entry before last. A
    ''' new entry also needs a file pattern in that method's Select.
    ''' </summary>
    Private Enum INIUPDATE
        RECOVERY 'SAVE COMPLETE SETUP FILES
        UPDATE 'NEW VERSION OF APPLICATION
        last
    End Enum

    ''' <summary>
    ''' Declares the coredll entry point that frees a native library handle. SetLastError keeps the
    ''' Win32 error code, which Marshal.GetLastWin32Error can then read.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FreeLibrary", SetLastError:=True)> _
    Private Function FreeLibrary(ByVal hInstance As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Declares the coredll entry point that loads a native library by file name and returns its
    ''' handle, or IntPtr.Zero on failure.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="LoadLibrary", SetLastError:=True)> _
    Private Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Shows a new splash form and returns only once gblnOkSplash becomes True. It is called again
    ''' at shutdown for an update, so it must start from a cleared flag each time.
    ''' </summary>
    Sub goSplash()

        gblnOkSplash = False
        fSplash = New frmSplash
        fSplash.Show()

        ' The loop keeps the message pump running so the splash can paint and set the flag.
        ' Nothing else runs on this thread until the flag is set.
        While Not gblnOkSplash

            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Entry point that runs startup, the main message loop and shutdown in sequence. The hardware
    ''' block runs only when io_InitLibrary does not return a handle of 1. Language, database, page
    ''' and window setup run in either case. The main form is run only when gblnIoOk is set.
    ''' </summary>
    Sub main()

        ' These locals are reused for unrelated values. i holds the product version part, then a
        ' string index, then a sleep time in ms, then a loop counter and a checksum. idata is only
        ' a version part.
        Dim i, idata As Integer
        Dim result As Integer
        Dim nHandleLib As IntPtr
        ' Assigning Nothing to a Single gives 0, which is the value if io_GetData never writes it.
        Dim faData As Single = Nothing
        Dim versione As System.Version = Nothing
        ' The report PDF needs fonts that PDFsharp can't find by itself on this platform.
        PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()

#If Not TEST Then

        Dim SFile As String = Nothing
        Dim IniOkFile As Boolean = False
        Dim Vcom1, Vcom2 As String
        Dim dataFile As Date

#End If

#If Not TEST Then

        'Dump start of application
        '---------------------------------------------------------------
        io_DebugString("INIZIO....................", False)
        '---------------------------------------------------------------
#End If

        ' Registered before any risky step, so later unhandled exceptions are logged and shown
        ' through Application_EccezioniNonGestite.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, _
                  AddressOf Application_EccezioniNonGestite

        ' Starts as NORMAL. The shutdown Select at the end of main reacts to whatever value is
        ' held once the main loop has ended.
        gShutDown = SHUTDOWN.NORMAL

#If Not TEST Then

        'terminate program normal

        IniOkFile = app_ExistFiles("\NANDFlash\", "*.*")

        'application attributes
        '---------------------------------------------------------------
        ce_AppAttributi(GetType(frmMain).Assembly, Nothing)

        'application date/time
        '---------------------------------------------------------------
        dataFile = ce_AssemblyLastWriteTime()

        'application from version
        '--------------------------------------------------------------
        gstrRelApp = app_GetProductVersion(i, idata)
        ' When both parts are above -1 they are appended as "i.idata", so 3 and 7 give "<product
        ' version> 3.7". Otherwise the text falls back to "Rel. " plus App.strVersion.
        If i > -1 And idata > -1 Then
            gstrRelApp = gstrRelApp & " " & i & "." & idata
        Else
            gstrRelApp = App.strVersion
            gstrRelApp = "Rel. " & gstrRelApp
        End If

        'initialize I/O
        '---------------------------------------------------------------
        gblnIoOk = False

        'start splash window
        '--------------------------------------------------------------
        goSplash()

        ' The splash exists only after goSplash returns, so the version label can be set only from
        ' here on.
        fSplash.lblVer.Text = gstrRelApp
        fSplash.lblVer.Refresh()

        'attached to debug
        gstrDbgLog = "debug attached..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Cleared here, before any step that depends on it.
        gblnIde = False

        'application attributes
        '---------------------------------------------------------------
        gstrDbgLog = "attributes..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Called a second time now that the splash is up; the call before goSplash had no splash
        ' to report to.
        ce_AppAttributi(GetType(frmMain).Assembly, Nothing)

        'library I/O structure init
        '---------------------------------------------------------------
        gstrDbgLog = "I/O structure init..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        'i/o structure init

        io_Init()

        'devices reading

        gstrDbgLog = "registring message..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Registers three named window messages and keeps their ids in globals. The ids are known
        ' only at run time, so they cannot be constants.
        guiIdMsg_Ac_Eu_Value = ce_RegisterWindowMessage("MSG_AC_EU_VALUE")
        guiIdMsg_Ac_Eu_Keyb = ce_RegisterWindowMessage("MSG_AC_EU_KEYB")
        guiIdMsg_Ac_Eu_Logic = ce_RegisterWindowMessage("MSG_AC_EU_LOGIC")

        gstrDbgLog = "setup values..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Runs before the ini file name is built below. It does not depend on gstrNfIni being set.
        app_IniSetup()

        'initialize WifPS library
        '-----------------------------------------------------------------------------------

        gstrDbgLog = "WiFi library init..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' A readable file version is taken to mean the WiFi DLL is present. Nothing means the file
        ' is absent or unreadable, and the WiFi calls are skipped.
        versione = ce_GetFileVersion(App.strPath & "1234WFlib.dll")
        If Not IsNothing(versione) Then

            Vcom1 = Nothing

            gstrDbgLog = "WiFi Lib Rel. " & versione.Major.ToString & "." & versione.Minor.ToString & "." & versione.Build.ToString & "." & versione.Revision.ToString
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' The callback delegate is handed to the WiFi library, which calls back into
            ' modIo.WF_Callback.
            Dim delegateWf As WF_READVALUES
            delegateWf = New WF_READVALUES(AddressOf modIo.WF_Callback)
            result = WF_SetCallBack(delegateWf)

            ' Both strings are 256-character buffers filled with null characters for the library
            ' to write into. The text up to the first null is then taken as the value.
            Vcom2 = New String(vbNullChar, 256)
            Vcom1 = New String(vbNullChar, 256)
            gintWFStatus = WF_GetCardConnectedSSID(Vcom2, Vcom1)

            gstrWFCardName = "(none)"
            gstrWFSSIDConnected = "(none)"
            gblnWFIsConnected = False
            ' A status below 0 leaves the card and SSID as "(none)" and the state as not
            ' connected. A status of 0 means a card was found but no SSID. A status above 0 also
            ' reads the SSID and marks the state connected.
            If gintWFStatus >= 0 Then

                i = Vcom2.IndexOf(vbNullChar)
                gstrWFCardName = Vcom2.Substring(0, i)

                If gintWFStatus > 0 Then

                    i = Vcom1.IndexOf(vbNullChar)
                    gstrWFSSIDConnected = Vcom1.Substring(0, i)


                    gblnWFIsConnected = True
                End If
            End If
            ' i is reused as the splash pause in ms: 1 s when the DLL is found, 2 s when it is
            ' missing, applied by the Sleep below.
            i = 1000

            gblnWIFIDllPresent = True

        Else

            gstrDbgLog = "WiFi Dll Not Present"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            i = 2000
            gblnWIFIDllPresent = False

        End If

        Thread.Sleep(i)

        '-----------------------------------------------------------------------------------

        gstrNfIni = App.strPath & "AC788app.ini"

        ' The default configuration is written only when the ini file is missing. An existing file
        ' is never overwritten here.
        If Not System.IO.File.Exists(gstrNfIni) Then
            app_IniRewriteDefaultVals(gstrNfIni)
            gstrDbgLog = "write default configuration"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Thread.Sleep(2000)
        End If

        'I/O library initialize
        '--------------------------------------------------------------
        gstrDbgLog = "library init..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' The returned handle decides below whether the whole hardware block runs. The library's
        ' major and minor versions go to gintVerMajor and gintVerMinor.
        nHandleLib = io_InitLibrary(0, gintVerMajor, gintVerMinor)

        versione = ce_GetFileVersion(App.strPath & "AC788lib.dll")
        If Not IsNothing(versione) Then

            ' gstrRelDll is set only when AC788lib.dll's file version can be read. On failure it
            ' keeps its previous value and the splash pauses 1.5 s.
            gstrRelDll = "Rel. " & versione.Major.ToString & "." & versione.Minor.ToString & "." & versione.Build.ToString & "." & versione.Revision.ToString
        Else
            gstrDbgLog = "Lib version ERROR"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            Thread.Sleep(1500)

        End If

        ' Only a handle equal to 1 skips the block. Any other value, zero included, counts as a
        ' loaded library.
        If nHandleLib <> New IntPtr(1) Then

            'del errore nella libreria vado avanti comunque per verificare dalla
            'presentazione IOStat con che problemi sono partiti.

            gblnIoOk = True
            gblnSNError = False

            'get serial number
            '---------------------------------------------------------------
            gstrDbgLog = "get serial number ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' An 11-character buffer of spaces for io_IoUtility to fill with the serial number.
            gstrSerialNumber = Space(11)
            result = io_IoUtility(IOUTILITY.SERNUM, gstrSerialNumber, 0, -1, -1)

            ' Only an empty string counts as failure. An unchanged buffer of 11 spaces passes.
            If gstrSerialNumber = "" Then
                gstrSerialNumber = "SN ERROR"
                gblnSNError = True

                gstrDbgLog = "Serial Number ERROR"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()

                Thread.Sleep(1500)
            End If

            gstrSerialNumber_display = gstrSerialNumber

            ' Two characters at positions 9 and 10 that are blanks or XX are dropped from the
            ' displayed copy only. For example, "123456789XX" shows as "123456789". A 10-character
            ' value makes Substring throw, and the Catch shows that in a message box.
            If gstrSerialNumber_display.Length > 9 Then
                Try
                    Select Case gstrSerialNumber_display.Substring(9, 2)
                        Case Is = "  ", "XX", "xx"
                            gstrSerialNumber_display = gstrSerialNumber_display.Remove(9, 2)

                    End Select
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                End Try
            End If

            'write info file
            '-------------------------------------------------------------------------------
            app_WriteInfoUnitFile()

            'close COM Server_AC788 on this device (avoid unit hung)
            '--------------------------------------------------------------------------------

            Dim hWnd As IntPtr

            ' Looks up the window by its exact title. If it exists, the process is killed and
            ' startup waits 3 s before a fresh copy is started below.
            hWnd = FindWindow(IntPtr.Zero, "Server AC788")
            If hWnd <> IntPtr.Zero Then
                KillProcessbyWindowName("Server AC788")

                gstrDbgLog = "closing Server AC788"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Application.DoEvents()
                Thread.Sleep(3000)

            End If

            'Start COM Server_AC788 from windows ce
            '----------------------------------------------------------------------------------

            If Not System.IO.Directory.Exists("\Server\") Then
                ' Startup does not stop here. The folder is created and the steps below continue.
                MessageBox.Show("Cartella \Server\ NON esiste")
                MessageBox.Show("Tenataivo di Creazione")
                Dim e_dir As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory("\Server\")
                If e_dir.Exists Then
                End If
            End If

            'copy COM Server_AC788 configuration file (?)

            If System.IO.File.Exists("\NANDFlash\ac\FEC1.cfg") Then
                ' Overwrites the server's configuration with the copy from \NANDFlash\ each start,
                ' when that copy exists.
                System.IO.File.Copy("\NANDFlash\ac\FEC1.cfg", "\Server\FEC1.cfg", True)
            End If

            Const app_name = "SERVER_AC788.exe"

            Dim APP_WIN As String = "\Server\" & app_name
            Const APP_NFLASH As String = "\NANDFlash\ac\" & app_name


            'copy COM Server_AC788
            If System.IO.File.Exists(APP_NFLASH) Then
                ' The executable in \NANDFlash\ replaces the one in \Server\ on each start. The
                ' launch below uses whichever copy ends up in \Server\.
                System.IO.File.Copy(APP_NFLASH, APP_WIN, True)
            End If

            'start COM Server_AC788
            If System.IO.File.Exists(APP_WIN) Then

                ' The working directory is \Server\, so the server finds FEC1.cfg copied beside
                ' it.
                Dim proInfo As New System.Diagnostics.ProcessStartInfo
                proInfo.WorkingDirectory = "\Server\"
                proInfo.FileName = APP_WIN
                proInfo.UseShellExecute = True
                System.Diagnostics.Process.Start(proInfo)
            End If

            'I/O structure config
            '-------------------------------------------------------------------------------
            gstrDbgLog = "Library read config ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' The first read uses the current ini files. If recovery then changes them, the
            ' configuration is read again so the library sees the restored values.
            result = io_Readconfiguration(0)

            'recovery o old values
            '--------------------------------------------------------------------------------
            If IniOkFile Then

                ' Runs only when app_ExistFiles reported files in \NANDFlash\ at the start of
                ' main.
                RecoveryOldValues()

                'Read Configuration
                '--------------------------------------------------------------------------------

                io_Readconfiguration(0)

            End If

            'set I/O structure with buffers
            '-----------------------------------------------------------------------------
            gstrDbgLog = "library set I/O buffers..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' Buffer indices run 0 to 11 for ADC and 0 to 9 for data, so they must match the sizes
            ' of gauAdc and gauDat. A failure is only logged. The library keeps writing into them, so
            ' the garbage collector must not move them.
            GCHandle.Alloc(gauAdc, GCHandleType.Pinned)
            GCHandle.Alloc(gauDat, GCHandleType.Pinned)
            For i = 0 To 11
                result = io_SetMemoryAdcVal(gauAdc(i), i)
                If result <> 0 Then

                    ' Only the numeric error code is logged. The loop carries on with the next
                    ' index.
                    io_DebugString(result, False)
                End If
            Next
            For i = 0 To 9
                result = io_SetMemoryDatVal(gauDat(i), i)
                If result <> 0 Then

                    io_DebugString(result, False)
                End If
            Next

            'set main data
            gstrDbgLog = "get default data ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' Must follow the configuration reads above, since it copies library values 4 to 7
            ' into gauTare.
            SetTareConfiguration()

            'init stampante rude
            '-----------------------------------------------------------
            gstrDbgLog = "init printer ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            Application.DoEvents()
            ' Pumping messages first lets the splash repaint before a printer init that may take a
            ' while.
            result = prn_Init()

            'init printer ERROR
            '------------------------------------------------------------
            If result Then

                gstrDbgLog = "init printer ERROR"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Application.DoEvents()
                Thread.Sleep(2500)
            End If

            gstrDbgLog = "library setup thread ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' Runs last in the hardware block, after the configuration has been read and the
            ' buffers registered.
            result = io_SetupMainThread(0)

        End If

        'Load Default Values
        '--------------------------------------------------------------------------------
        gstrDbgLog = "load default values..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Runs on both paths, so the ini-based settings exist even when the hardware block was
        ' skipped.
        app_ReadIniValues()

        'set font
        '---------------------------------------------------------------------------------
        If Not lng_SetFont(True) Then
            gstrDbgLog = "FONT error..."
            io_DebugString(gstrDbgLog, True)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Thread.Sleep(500)
        End If

        'lib checksum
        '----------------------------------------------------------------------------

        gstrDbgLog = "checksum control..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Cleared first, so only a mismatch found below sets it.
        gblnChecksumError = False

        ' With no stored checksum, or after a recovery from \NANDFlash\, the checksum of
        ' AC788lib_gz.ini is recomputed and stored instead of compared.
        If gauIni(GINIKEY.CHECKSUM).Val = "" Or IniOkFile Then

            ' iniziallizzazione della applicazione

            gstrDbgLog = "checksum updating..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Thread.Sleep(500)

            i = app_FileChksum(App.strPath & "AC788lib_gz.ini")
            ' The checksum is saved as the key's text and written to the ini file at once.
            gauIni(GINIKEY.CHECKSUM).Val = i
            app_IniWriteVal(GINIKEY.CHECKSUM)

        Else

            'ci sono tutte le condizioni leggo il checksum e comparo
            '-------------------------------------------------------

            i = app_FileChksum(App.strPath & "AC788lib_gz.ini")

            ' The integer is compared as text. A stored "12345" matches a computed 12345, while
            ' any other value sets gblnChecksumError. Startup continues either way.
            SFile = i

            If SFile <> gauIni(GINIKEY.CHECKSUM).Val Then

                'impossibile avviare l'applicazione per errore della libreria
                '--------------------------------------------------------------

                gstrDbgLog = "checksum ERROR"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()

                Thread.Sleep(1500)
                gblnChecksumError = True
            End If

        End If


        'Application Time
        '---------------------------------------------------------------

        If gblnIoOk Then

            ' Logged with the True flag passed to io_DebugString, unlike most steps here.
            gstrDbgLog = "set application time " & gOreSpan & ":" & gMinutiSpan & " ..."
            io_DebugString(gstrDbgLog, True)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Thread.Sleep(500)

            result = 1

            If result = 0 Then

                io_DebugString(gstrDbgLog, True)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Thread.Sleep(5000)

                gstrDbgLog = "set first system time..."
                io_DebugString(gstrDbgLog, True)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()

                Application.DoEvents()
                Thread.Sleep(5000)
            End If

            ' Each library value becomes a flag by a threshold. For dye and oil-in the test is
            ' inverted: 0 enables the feature and 1 disables it. For the others, values above 0.1
            ' turn the feature on.
            io_GetData(TYPEDATA.APP, 26, faData, i)
            gblnDyeEnabled = IIf(faData > 0.1, False, True)

            io_GetData(TYPEDATA.APP, 27, faData, i)
            gblnOilInEnable = IIf(faData > 0.1, False, True)

            io_GetData(TYPEDATA.APP, 28, faData, i)
            gblnPoe = IIf(faData > 0.1, True, False)

            ' Index 5 also supplies gauTare(1). Here a value of 55 or less sets gblnStKit, so 50
            ' gives True and 60 gives False.
            io_GetData(TYPEDATA.APP, 5, faData, i)
            gblnStKit = IIf(faData <= 55, True, False)

            io_GetData(TYPEDATA.APP, 33, faData, i)
            gblnAsanetwork = IIf(faData > 0.1, True, False)

            io_GetData(TYPEDATA.APP, 35, faData, i)
            gblnWIFIMenu = IIf(faData > 0.1, True, False)

            io_GetData(TYPEDATA.APP, 36, faData, i)
            gblnCOREMenu = IIf(faData > 0.1, True, False)

            io_GetData(TYPEDATA.APP, 37, faData, i)
            gblnTecDoc = IIf(faData > 0.1, True, False)


        End If

        'load language
        '-------------------------------------------------------------------------------

        gstrDbgLog = "load language..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Loads the language only after the flags above are known, and before controls and windows
        ' are created.
        lng_Init("application")

        'initialize db and verify if db is exist
        '----------------------------------------------------------------------------

        gstrDbgLog = "db init..."
        ' The result becomes gblnDbOnLine. The database selection flags are reset right after.
        gblnDbOnLine = db_GetDBList()
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        gblnDbAutoSelected = False
        gblnDbPersonalSelected = False

        'selezione pagina iniziale
        '-------------------------------------------------------
        gPagp = PAG.init
        ' Both the global page and SetPag start at PAG.init before the controls and main form are
        ' created.
        SetPag(PAG.init)

        'create main controls
        '-----------------------------------------------------
        gstrDbgLog = "create ctls..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Controls are created before frmMain is constructed, which happens next.
        app_CreateCtls()

        Application.DoEvents()
        'create main windows
        '----------------------------------------------------------------
        gstrDbgLog = "create windows..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        fMain = New frmMain

        Application.DoEvents()

        'fullscreen
        '--------------------------------------------------------
        gstrDbgLog = "fullscreen..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        gstrDbgLog = "Registering to PelveBex..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Fills gstrPelveBexConfig. Index 0 is the host, index 1 the port, and indexes 2 and 3 are
        ' passed to the constructor as they are.
        Call app_LoadPelveBexSettings()
        Dim port As Integer = 0
        Try
            ' A missing or non-numeric port is ignored silently and leaves port at 0.
            port = CInt(CStr(gstrPelveBexConfig(1)))
        Catch ex As Exception

        End Try
        ' Always built with the https scheme, whatever the settings say.
        gPelvebex = New PelveBexServer( _
                                "https", _
                                CStr(gstrPelveBexConfig(0)), port, _
                                CStr(gstrPelveBexConfig(2)), _
                                CStr(gstrPelveBexConfig(3)))

        If Not gPelvebex Is Nothing Then
            gPelvebex.RegisterTaskTypes()

        End If

        ' Full screen is prepared for the application's resolution and switched on only after the
        ' main form exists.
        ce_FullScreenInit(App.intResX, App.intResY)

        Application.DoEvents()
        ce_FullScreen(True)

        'start application
        '--------------------------------------------------------
        If gblnIoOk Then
            gstrDbgLog = "start application"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()

            'run window principale
            ' Mono drops the quit the closing main form posts (a nested DoEvents takes it, or its window is
            ' gone when it is read) and a DoEvents can then wait for a next message: a timer ticks, and once
            ' the main form is gone each tick posts the quit again, until Run's loop takes it.
            Dim ctxMain As New ApplicationContext(fMain), tmrEnd As New System.Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
            AddHandler tmrEnd.Tick, Sub(o, e) If fMain.IsDisposed Then ctxMain.MainForm = Nothing : ctxMain.ExitThread()
            Application.Run(ctxMain)
            ' Disposed only after Run has returned, so the timer can no longer tick against a
            ' disposed form.
            tmrEnd.Dispose()

        Else

            ' Without working I/O, the splash shows the failure for 5 s and main falls through to
            ' shutdown.
            fSplash.Refresh()
            Application.DoEvents()
            gstrDbgLog = "Application doesn't run"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()
            Thread.Sleep(5000)

        End If

#End If

        'unload main windows
        '----------------------------------------------------
        gstrDbgLog = "Unload language..."
        ' Shutdown begins here. The language is unloaded and full screen turned off on every path,
        ' before gShutDown is checked.
        io_DebugString(gstrDbgLog, False)
        lng_UnLoadLanguage()

        gstrDbgLog = "Fullscreen (off)"
        io_DebugString(gstrDbgLog, False)
        ce_FullScreen(False)
        Thread.Sleep(1000)

        ' NORMAL only logs the end. UPDATE shows the splash again, starts \Windows\launch.exe and
        ' waits 5 s before main returns.
        Select Case gShutDown
            Case SHUTDOWN.NORMAL
                gstrDbgLog = "End application"
                io_DebugString(gstrDbgLog, False)

            Case SHUTDOWN.UPDATE
                goSplash()
                Application.DoEvents()

                gstrDbgLog = "Restart for update"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                System.Diagnostics.Process.Start("\Windows\launch.exe", "")
                Thread.Sleep(5000)

        End Select

#If Not TEST Then

        'Dump end of application
        '---------------------------------------------------------------
        io_DebugString("FINE......................", False)
        ' An empty entry separates this run from the next one in the debug log.
        io_DebugString("", False)
        '---------------------------------------------------------------
#End If

    End Sub

    ''' <summary>
    ''' Handles unhandled exceptions from any thread of the domain. It logs the exception text and
    ''' shows it in an OK-only box. If formatting or display fails, it logs a fatal error, warns
    ''' that the application will end, and calls Application.Exit in a Finally, so the exit happens
    ''' even if that warning also fails.
    ''' </summary>
    Public Sub Application_EccezioniNonGestite(ByVal sender As [Object], ByVal e As UnhandledExceptionEventArgs)
        Try
            ' displays the exception as an Error message.
            gstrDbgLog = String.Format("EX!An error has occurred:{0}{0}{1}{0}{0}{2}", ControlChars.Cr, e.ExceptionObject.ToString(), e.ExceptionObject.ToString())

            io_DebugString(gstrDbgLog, True)

            Dim result As DialogResult = MessageBox.Show(gstrDbgLog, App.strName, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

            If result = DialogResult.Abort Then
                ' exits the application releasing all the resources.
                Application.Exit()
            End If

        Catch
            Try
                gstrDbgLog = "EX! FATAL ERROR"
                io_DebugString(gstrDbgLog, False)

                MessageBox.Show("The application will be terminated", _
                                "Fatal Error", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Warning, _
                                MessageBoxDefaultButton.Button1)
            Finally

                ' exits the application releasing all the resources.
                Application.Exit()
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Copies library APP values 4 to 7 into gauTare slots 0 to 3 in order. The result code is read
    ''' but not checked, and a value never written stays 0.
    ''' </summary>
    Public Sub SetTareConfiguration()
        Dim faData As Single = Nothing
        Dim result As Integer

        io_GetData(TYPEDATA.APP, 4, faData, result)
        gauTare(0).sngTara = faData

        io_GetData(TYPEDATA.APP, 5, faData, result)
        gauTare(1).sngTara = faData

        io_GetData(TYPEDATA.APP, 6, faData, result)
        gauTare(2).sngTara = faData

        io_GetData(TYPEDATA.APP, 7, faData, result)
        gauTare(3).sngTara = faData


    End Sub


    ''' <summary>
    ''' Merges saved settings from \NANDFlash\ into the application's ini files. The first pass uses
    ''' *.ini files as preserved values and the second uses *.iniupd files as updates. Within a
    ''' matched file the sources are tried in order: GINIKEY keys, then IOSETUPVAL names, then ADC
    ''' names 0 to 11. A later source is tried only if the earlier ones gave nothing. Any other file
    ''' left in \NANDFlash\ is restored when missing from the application folder, then deleted.
    ''' </summary>
    Private Sub RecoveryOldValues()

        Dim Flist() As String
        Dim k As Integer
        Dim i, j As Integer
        Dim check As Boolean
        Dim itype As INIUPDATE = INIUPDATE.RECOVERY
        Dim value As String
        Dim sfilePattern As String
        Dim SFile As String
        Dim supdDir() As String = Nothing
        Dim sdir() As String = Nothing
        Dim nomeFileSrc, nomeFileDst As String

        ' The splash colour shows the phase: yellow during recovery, yellow-green while
        ' preserving, orange while updating.
        fSplash.BackColor = System.Drawing.Color.Yellow
        fSplash.lblMsg.BackColor = System.Drawing.Color.Yellow
        fSplash.Refresh()

        Do

            sfilePattern = ""

            Select Case itype

                Case INIUPDATE.RECOVERY

                    sfilePattern = "*.ini"

                Case INIUPDATE.UPDATE

                    sfilePattern = "*.iniupd"

            End Select

            'file *.ini
            supdDir = System.IO.Directory.GetFiles("\NANDFlash\", sfilePattern)

            sdir = System.IO.Directory.GetFiles(App.strPath, "*.ini")

            ' A pass merges only when the flash folder has files of its pattern and the
            ' application folder has ini files. Otherwise it only deletes the pattern files below.
            If supdDir.Length > 0 And sdir.Length > 0 Then

                Select Case itype

                    Case INIUPDATE.RECOVERY

                        fSplash.BackColor = System.Drawing.Color.YellowGreen
                        fSplash.lblMsg.BackColor = System.Drawing.Color.YellowGreen
                        fSplash.Refresh()

                    Case INIUPDATE.UPDATE

                        fSplash.BackColor = System.Drawing.Color.Orange
                        fSplash.lblMsg.BackColor = System.Drawing.Color.Orange
                        fSplash.Refresh()

                End Select

                For i = 0 To sdir.Length - 1
                    For k = 0 To supdDir.Length - 1
                        nomeFileSrc = System.IO.Path.GetFileNameWithoutExtension(supdDir(k))
                        nomeFileDst = System.IO.Path.GetFileNameWithoutExtension(sdir(i))
                        check = False
                        ' Base names are compared ignoring case, so \NANDFlash\setup.INI matches
                        ' Setup.ini in App.strPath.
                        If nomeFileDst.ToUpper = nomeFileSrc.ToUpper Then

                            check = False

                            ' Every GINIKEY before last is read from the flash file. A non-empty
                            ' value is written back through app_IniWriteVal, which receives only
                            ' the key index.
                            For j = 0 To GINIKEY.last - 1

                                value = app_IniGetVal(CType(j, GINIKEY), supdDir(k))

                                If value <> "" Then

                                    gstrDbgLog = IIf(itype = INIUPDATE.RECOVERY, "preserve ", "update ") & CType(j, GINIKEY).ToString & " " & value

                                    io_DebugString(gstrDbgLog, False)
                                    fSplash.lblMsg.Text = gstrDbgLog
                                    fSplash.lblMsg.Refresh()
                                    Thread.Sleep(150)
                                    check = True
                                    app_IniWriteVal(j)

                                End If

                            Next

                            If Not check Then

                                For j = 0 To IOSETUPVAL.last - 1

                                    value = app_IniGetValGeneral(CType(j, IOSETUPVAL).ToString, supdDir(k))

                                    If value <> "" Then
                                        gstrDbgLog = IIf(itype = INIUPDATE.RECOVERY, "preserve ", "update ") & CType(j, IOSETUPVAL).ToString & " " & value
                                        io_DebugString(gstrDbgLog, False)
                                        fSplash.lblMsg.Text = gstrDbgLog
                                        fSplash.lblMsg.Refresh()
                                        Thread.Sleep(150)
                                        check = True
                                        app_IniWriteValGeneral(CType(j, IOSETUPVAL).ToString, value, sdir(i))
                                    End If

                                Next

                            End If

                            If Not check Then

                                ' Twelve ADC names, matching the 0 to 11 buffer range used in
                                ' main.
                                For j = 0 To 11
                                    value = app_IniGetValGeneral(CType(j, ADCVAL).ToString, supdDir(k))
                                    If value <> "" Then
                                        gstrDbgLog = IIf(itype = INIUPDATE.RECOVERY, "preserve ", "update ") & CType(j, ADCVAL).ToString & " " & value
                                        io_DebugString(gstrDbgLog, False)
                                        fSplash.lblMsg.Text = gstrDbgLog
                                        fSplash.lblMsg.Refresh()
                                        Thread.Sleep(150)
                                        check = True
                                        app_IniWriteValGeneral(CType(j, ADCVAL).ToString, value, sdir(i))
                                    End If
                                Next

                            End If

                        End If

                        ' Once a flash file has supplied at least one value, the remaining flash
                        ' files are skipped for this ini file.
                        If check Then
                            Exit For
                        End If

                    Next

                Next

            End If

            ' Every file of the pass's pattern is deleted, matched or not, so it is not applied
            ' again.
            If supdDir.Length > 0 Then

                For i = 0 To supdDir.Length - 1

                    System.IO.File.Delete(supdDir(i))
                Next i

            End If

            ' Steps the enum to the next pass. The loop stops after UPDATE, because last - 1
            ' equals UPDATE.
            itype += 1

        Loop While itype <= INIUPDATE.last - 1

        ' Reads what is left in the flash folder after both passes.
        Flist = System.IO.Directory.GetFiles("\NANDFlash\", "*.*")

        For i = 0 To Flist.Length - 1

            SFile = System.IO.Path.GetFileName(Flist(i))

            If (Not System.IO.File.Exists(App.strPath & SFile)) Then

                gstrDbgLog = "restore file  " & SFile
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Thread.Sleep(500)

                System.IO.File.Copy(Flist(i), App.strPath & SFile)

            End If

            ' Deleted even when the target already existed and nothing was copied, which empties
            ' the flash folder.
            System.IO.File.Delete(Flist(i))

        Next i

    End Sub


End Module
