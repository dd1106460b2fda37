' Holds the state every page shares and the plumbing around it: global flags and enums, the page
' dispatcher, key and button routing, INI and CSV file handling, network and Bluetooth setup, and
' XML and CSV result writers. Control enters through app_StartPag, app_OnKey or app_BtnClick,
' which either set gPag or turn input into key codes; app_LanciaAutoma then hands mode, parameter
' and option to the current page's automa. app_IniSetup must fill gauIni before any INI read,
' because gauIni also caches the values read from disk. The result writers take measured values
' straight from the page modules, so they run only after those pages have filled them.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports Microsoft.Win32

Imports System.Runtime.InteropServices.Marshal

Module modApp
#Region " DECLARATION "

    Public Const WM_SETTINGCHANGE As Long = &H1AL
    Private Const WM_CLOSE As Integer = &H10

    ''' <summary>
    ''' Returns the device handle as an Integer. app_Renew_Network wraps it in an IntPtr for
    ''' CloseHandle and converts it back with CInt for DeviceIoControl.
    ''' </summary>
    Public Declare Function CreateFile Lib "coredll" (ByVal lpFileName As String, _
     ByVal dwDesiredAccess As Integer, _
     ByVal dwShareMode As Integer, _
     ByVal lpSecurityAttributes As Integer, _
     ByVal dwCreationDisposition As Integer, _
     ByVal dwFLagsAndAttributes As Integer, _
     ByVal hTemplateFile As Integer _
  ) As Integer

    ''' <summary>
    ''' The runtime marshals the String input buffer, so callers pass its size in bytes themselves.
    ''' app_Renew_Network does this with two bytes per character plus the terminator.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="DeviceIoControl")> _
    Private Function DeviceIoControl(ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As String, ByVal nInBufferSize As Integer, ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    End Function

    Private Const INFINITE As Integer = -1  ' Timeout infinito
    ''' <summary>
    ''' Both are used only by KillProcessbyWindowName. The process handle is opened with SYNCHRONIZE
    ''' access so that WaitForSingleObject can wait on it, and INFINITE gives that wait no timeout.
    ''' </summary>
    Private Const SYNCHRONIZE As Integer = &H100000 '  Parametro di accesso dell'oggetto processo

    Private Const GENERIC_READ As Integer = &H80000000
    ''' <summary>
    ''' Passed to CreateFile as the creation disposition, so the NDS0: device is opened only if it
    ''' already exists.
    ''' </summary>
    Private Const OPEN_EXISTING As Integer = &H3
    ''' <summary>
    ''' Control code that app_Renew_Network sends to the NDS0: device, with the adapter name as
    ''' input and no output buffer.
    ''' </summary>
    Private Const IOCTL_NDIS_REBIND_ADAPTER As UInteger = &H17002E
    Declare Function CloseHandle Lib "Coredll" (ByVal hObject As System.IntPtr) As System.IntPtr

#End Region

#Region " DICHIARAZIONI GENERALI "

    ''' <summary>
    ''' Cleared by app_StartPag each time it starts a page in mode -1.
    ''' </summary>
    Public gMultiEdit As Boolean = False
    ''' <summary>
    ''' In this module only strPath is read, and always as a prefix joined straight to a file name,
    ''' so it has to end with a path separator.
    ''' </summary>
    Public Structure UDT_APP
        Public strPath As String
        Public strName As String

        Public strVersion As String
        Public intVersionMax As Integer
        Public intVersionMin As Integer
        Public intVersionRev As Integer
        Public intVersionBld As Integer

        Public intResX As Integer
        Public intResY As Integer

        Public OsVersionMax As Integer
        Public OsVersionMin As Integer
        Public OsVersionRev As Integer
        Public OsVersionBld As Integer
        Public strOsVersion As String

        Public FwVersionMax As Integer
        Public FwVersionMin As Integer
        Public FwVersionRev As Integer
        Public FwVersionBld As Integer
        Public strFwVersion As String
        Public Platform As Integer
        Public strPlatform As String

        Public strTitle As String
        Public strCompany As String
        Public strProduct As String
        Public strCopyright As String
        Public strTrademark As String
        Public strGuid As String

        Public strDesc As String
    End Structure

    Public gblnIde As Boolean
    Public gblnModeLayout As Boolean
    Public gblnAbortProcId As Integer
    Public gstrRelDll As String
    Public gstrRelApp As String

    ''' <summary>
    ''' Raised by app_GotoPag while it returns the target page; no code in this module clears it.
    ''' </summary>
    Public gblnOnChangePag As Boolean = False
    ''' <summary>
    ''' Set when key 119 arrives in app_OnKey. Cleared together with gblnAbortProc when app_StartPag
    ''' is called with dapag 0 or 89.
    ''' </summary>
    Public gblnAbortUser As Boolean = False
    Public gblnAbortProc As Boolean = False
    Public gblnChangeFilterRequest As Boolean = False
    Public gblnRequestVacuumFromAbortRecovery As Boolean = False
    Public gblnRequestVacumm As Boolean = False
    Public gblnBrowseDbRequest As Boolean = False
    Public gPagReturn As PAG = PAG.init
    Public gstrData As String = ""
    Public gstrOra As String = ""
    ''' <summary>
    ''' Hours and minutes that app_ReadIniValues parses from the TS setting written as "h:m". Both
    ''' fall back to 0 when the text does not parse.
    ''' </summary>
    Public gOreSpan As Integer = 0
    Public gMinutiSpan As Integer = 0
    Public gblnShipMode As Boolean = False
    Public gblnChecksumError As Boolean = False
    Public gblnSNError As Boolean = False
    ''' <summary>
    ''' app_ReadIniValues sets this to True for any non-empty EULA value and to False for an empty
    ''' one.
    ''' </summary>
    Public gblnEulaOk As Boolean = True
    Public gblnSubscriptionOk As Boolean = True
    ''' <summary>
    ''' Both come from the PT setting. A numeric value turns the boot test on and supplies its
    ''' number; anything else leaves the test off with number 0.
    ''' </summary>
    Public gblnProductionTestOnBoot As Boolean = False
    Public gintProductionTest As Integer = 0
    ''' <summary>
    ''' Gates app_SendIXTEVIOMessageToServerApp, which sends only when this is True or the caller
    ''' forces the send.
    ''' </summary>
    Public gblnIXTEVIOTask As Boolean = False

#Region "Structures for passing data to dll"
    ''' <summary>
    ''' Only the two test-time fields are read in this module, by the IXTEVIO result writer;
    ''' Clear_DatiIXTEVIO empties all eight.
    ''' </summary>
    Public Structure IXTEVIOServiceRunning
        Public ordine As String
        Public targa As String
        Public marca As String
        Public type As String
        Public km As String
        Public other_data As String
        Public ora_inizio_test As String
        Public ora_fine_test As String
    End Structure

    Public IXTEVIORunningService As IXTEVIOServiceRunning
#End Region


    Public gblncCodeOk As Boolean = False
    Public gblnAbilitation_Ok As Boolean = False
    Public glbnWrongCcode As Boolean = False
    Public gstrProcedureInProgress As String = ""
    ''' <summary>
    ''' Title, phase and message are joined with semicolons into the strings sent by
    ''' app_RemoteAssistance, app_RemoteDesktop and app_SendIXTEVIOMessageToServerApp. A semicolon
    ''' inside any of them shifts every later field for the receiver.
    ''' </summary>
    Public gstrTitleProcedure As String = ""
    Public gstrPhaseProcedure As String = ""
    Public gstrMsgProcedure As String = ""
    Public gblnDrawRemote As Boolean = False
    ''' <summary>
    ''' Sent as the status field of the remote-assistance message, in place of the io layer's own
    ''' status reply.
    ''' </summary>
    Public gblnEVStatus As Integer = 0
    Public gblnAsanetProcedure As Boolean = False
    Public gblnPelveBexProcedureDb As Boolean = False 'procedure and analisi
    Public gblnPelveBexAnalisiDb As Boolean = False
    Public gblnPelveBexProcedurePDF As Boolean = False
    Public gblnPelveBexIntroProc As Boolean = False

    Public gblnKeyboardDisabled As Boolean = False

    Public gblnTecDocTypeFound As Boolean = False

    Public gPelvebexConnected As Boolean = False
    Public gstrTecDocType As String = ""
    Public gblnMoreTecDocType As Boolean = False
    Public gQuantiTecDoc As Integer = 0

    Public ggarageData As PelveBexWorkshop = Nothing
    Public gblnPelveBexProcedureCompleted As Boolean = False
    Public gblnPelveBexProcedureCanceled As Boolean = False

    Public ias As Integer = -1

    ''' <summary>
    ''' init is -1 and STBY is 0, and each later member is one above the member before it. Inserting
    ''' or moving a member therefore renumbers every member after it. app_StartPag receives the page
    ''' as a plain Integer, so callers that pass numbers depend on this order.
    ''' </summary>
    Public Enum PAG
        init = -1
#Region "STANDBY E MEZZO"
        STBY = 0
#End Region

#Region "Impostazioni"
        I10
        I20
        I30
        I50
        I60
        I70
        I80
#End Region

#Region "Aggiornamento software"
        U00
        U10
        U22
        U30
        U50
        U64
#End Region

#Region "DATA BASE UTENTI"
        D11
        D20
        D21
        D22
        D23
#End Region

#Region "SERVICE"
        S50
        S60
        S70
#End Region

#Region "CAL  GS100"
        CF0
#End Region

#Region "PRODUZIONE"
        T10
        T20
        T30
        T40
        T50
        T60


#End Region

        MXX
        TXX
        TTX
        D2X
        F00
        R00
        V00
        C00
        A00


        SCA
        AIR
        IUP
        ESI
        U80
        U90
        TT0
        UL0
        CC0

        RECUPERO
        CARICA
        VUOTO
        AUTOMATICA
        DIAGNOSI
        FLUSHING

        INSTALL
        PRODUCTIONTEST1
        PRODUCTIONTEST2
        PRODUCTIONTEST3
        MENUMAIN
        MENUSETUP
        MENUFUNCTIONS
        MENUUPDATE
        MENURRR
        MENUREPORTS
        MENUDBASE
        MENUSERVICE
        MENUTARATURE
        MENUPRODUCTION
        MENUDBPERSONALE
        MENUTESTFINALI
        MENUBLUETOOTH
        MENUETHERNET
        MENUDEVELOPMENT
        MENUWIFI

        MENUNETWORKINFO

        INSTALLVALIDATION

        VERSION

        MANUALAIRPURGE
        COUNTERS
        GESTIONEREFRIGERANTE
        KEYPAD
        DISPLAY
        BRAND
        OUTTEST
        INTEST
        SERVICEDISPLAY
        BOARDTEST
        SNAPSHOT
        HF0


        BLUETOOTH
        ASANET
        CHP
        WIFI
        WIFI_INFO
        WIFI_SIGNAL_STRENGHT
        PRINTERTEST
        PELVEBEX_CFG
        PELVEBEX
        ''' <summary>
        ''' Sentinel after the real pages; app_LanciaAutoma has no case for it.
        ''' </summary>
        last
    End Enum

    ''' <summary>
    ''' Mode codes handed to every page automa through app_LanciaAutoma. The enums and constants
    ''' below are aliases of these same numbers.
    ''' </summary>
    Public Enum AUTOMA As Integer
        none = 0
        INIT = 1
        GOTOSTS = 2
        KEYPC = 3
        IOMESSAGE = 4
    End Enum

    ' The names some pages give the AUTOMA modes, and the -1 "none" of their parameters.
    Public Enum AUTOMA_MODE
        OUT2IN_TRIGGER = AUTOMA.none
        OUT2IN_INIT = AUTOMA.INIT
        OUT2IN_SETSTS = AUTOMA.GOTOSTS
        OUT2IN_KEY = AUTOMA.KEYPC
        IO2APP_MSG = AUTOMA.IOMESSAGE
    End Enum
    Public Enum AUTOMA_CMD
        RUN = AUTOMA.none
        INIT = AUTOMA.INIT
        SET_STATUS = AUTOMA.GOTOSTS
        USERINPUT = AUTOMA.KEYPC
        MSGIO = AUTOMA.IOMESSAGE
    End Enum
    ''' <summary>
    ''' The names here sit one step off the AUTOMA values: gotosts is AUTOMA.INIT (1) and
    ''' gotosts_ret is AUTOMA.GOTOSTS (2).
    ''' </summary>
    Public Enum Enuappstsmode
        idle = AUTOMA.none
        gotosts = AUTOMA.INIT
        gotosts_ret = AUTOMA.GOTOSTS
        gotosts_message = AUTOMA.KEYPC
        gotosts_evento = AUTOMA.IOMESSAGE
    End Enum
    ''' <summary>
    ''' Has no member for 0, so AUTOMA.none cannot be written as a umod.
    ''' </summary>
    Public Enum umod
        initonly = AUTOMA.INIT
        forcests = AUTOMA.GOTOSTS
        sendmsg = AUTOMA.KEYPC
        sendinputmsg = AUTOMA.IOMESSAGE
    End Enum
    Public Enum PAG_WFI
        NOP = AUTOMA.none
        INIT = AUTOMA.INIT
        EXEC = AUTOMA.GOTOSTS
    End Enum
    Public Enum WFI_ITM
        NOP = -1
        USERINPUT = AUTOMA.KEYPC
    End Enum
    Public Enum WFI_OPT
        NOP = -1
    End Enum
    Public Enum IO_MSG
        TOKEN = AUTOMA.IOMESSAGE
    End Enum
    Public Enum AUTOMA_OLDSTS
        excp = -2
    End Enum
    Public Const AUTOMA_CLEAR As Integer = AUTOMA.none
    Public Const AUTOMA_INIT As Integer = AUTOMA.INIT
    Public Const AUTOMA_SETSTS As Integer = AUTOMA.GOTOSTS
    Public Const AUTOMA_SENDKEY As Integer = AUTOMA.KEYPC
    Public Const AUTOMA_SENDMSG As Integer = AUTOMA.IOMESSAGE
    ''' <summary>
    ''' AUTOMA_EXIT and the -1 constants after it share the value this module uses for "none".
    ''' app_StartPag's defaults, app_OnKey's intDo and PAG.init are all -1 as well.
    ''' </summary>
    Public Const AUTOMA_EXIT As Integer = -1
    Public Const PARAM_NONE As Integer = -1
    Public Const INT_NULL As Integer = -1
    Public Const TYP_NULL As Integer = -1
    Public Const INVALIDO As Integer = -1

    ''' <summary>
    ''' gstrSerialNumber is written to unitinfo.txt. The _display form goes into report lines, the
    ''' personal database header and the subscription check.
    ''' </summary>
    Public gstrSerialNumber As String
    Public gstrSerialNumber_display As String
    Public gNow As Date

    'assignement
    Public gblnBTEnabled As Boolean
    Public gblnBTConnectionInProgress As Boolean
    Public gBTCounter As Integer

    'PELVEBEX OBJECT
    Public gstrMsgFromDll As String

    'pelvebex
    Public gPelvebex As PelveBexServer
    Public glstMoreTecDocTypeData As List(Of List(Of String))
    Public gmeasuresProcedure As List(Of PelveBexReport.Measure)
    Public gvehicleData As PelveBexReport.Vehicle
    Public gPelveBexSelectedTask As PelveBexTask
    '/PELVEBEX
    Public Enum SHUTDOWN
        NORMAL  'no shutdown, it's a pag selection
        UPDATE  'no shutdown, it's a pag selection
        ERROR_SN
        PRODUCTIONTEST2
    End Enum
    Public gShutDown As SHUTDOWN

#Region "GESTIONE STRINGHE"
    ''' <summary>
    ''' The astr parameters of app_ReadTextFileInLines and app_DBpGetRecords shadow this field, so
    ''' those functions never touch it.
    ''' </summary>
    Public astr() As String
#End Region

    Public gstrTTime As String
#End Region

#Region " DICHIARAZIONI SPECIFICHE "
#Region " GESTIONE FLAG CICLO "
    ''' <summary>
    ''' gPag selects the automa in app_LanciaAutoma and the key rules in app_OnKey. gPagp keeps the
    ''' page that was current before the last SetPag.
    ''' </summary>
    Public gPag As PAG
    Public gPagp As PAG
    ''' <summary>
    ''' Saves the old page before overwriting it, so gPagp is always the page replaced by the last
    ''' call. Only real pages are signed through modAppLayout. Going from STBY to I10 leaves gPagp =
    ''' STBY and gPag = I10 and signs "I10", while SetPag(PAG.init) changes both fields but signs
    ''' nothing.
    ''' </summary>
    Public Sub SetPag(ByVal newPag As PAG)
        gPagp = gPag
        gPag = newPag
        If newPag > PAG.init Then
            modAppLayout.app_PageSign(newPag.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Does not change gPag. It only raises gblnOnChangePag and returns newPag, so the caller
    ''' decides when to apply the change.
    ''' </summary>
    Public Function app_GotoPag(ByVal newPag As PAG) As PAG
        gblnOnChangePag = True
        app_GotoPag = newPag
    End Function

#End Region

#End Region


    ''' <summary>
    ''' Only mode -1 does anything; any other mode returns with no effect. intparam is the page
    ''' handed to SetPag. With its default of -1 the page becomes PAG.init, and the INIT call that
    ''' follows reaches no automa.
    ''' </summary>
    Public Sub app_StartPag(ByVal dapag As Integer, Optional ByVal mode As Integer = -1, Optional ByVal intparam As Integer = -1)
        Select Case mode
            Case -1
                Select Case dapag
                    ' A call with dapag 0 or 89 clears both abort flags, so an abort raised
                    ' earlier does not carry into the page being started.
                    Case 0, 89
                        gblnAbortUser = False
                        gblnAbortProc = False
                End Select

                gMultiEdit = False

                SetPag(intparam)
                ' STBY is sent straight into a status with GOTOSTS and parameter 5. Every other
                ' page gets INIT with no parameter.
                If gPag = PAG.STBY Then
                    app_LanciaAutoma(AUTOMA.GOTOSTS, 5, -1)
                Else
                    app_LanciaAutoma(AUTOMA.INIT, -1, -1)
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Hands mode, parameter and option to the automa of the current page gPag. A page that no
    ''' module serves (init, UL0, BLUETOOTH) gets nothing.
    ''' </summary>
    Public Sub app_LanciaAutoma(ByVal intMode As AUTOMA, ByVal intParam As Integer, ByVal intOption As Integer)
        ' Handlers shared by several pages get no page argument, so any difference among those
        ' pages has to come from global state such as gPag. This applies to the menus, D21 to D23,
        ' T10 to T40, T50 and T60, and WIFI_INFO with WIFI_SIGNAL_STRENGHT. Besides the pages
        ' named in the summary, others such as U00, D20, MXX and last also have no case and get
        ' nothing.
        Select Case gPag
            Case PAG.STBY : wStby_Automa(intMode, intParam, intOption)
            Case PAG.MENUMAIN, PAG.MENUSETUP, PAG.MENUFUNCTIONS, PAG.MENUUPDATE, PAG.MENURRR, PAG.MENUREPORTS, _
                 PAG.MENUDBASE, PAG.MENUSERVICE, PAG.MENUTARATURE, PAG.MENUPRODUCTION, PAG.MENUDBPERSONALE, _
                 PAG.MENUTESTFINALI, PAG.MENUBLUETOOTH, PAG.MENUETHERNET, PAG.MENUDEVELOPMENT, PAG.MENUWIFI, _
                 PAG.MENUNETWORKINFO
                wMenu_Automa(intMode, intParam, intOption)
            Case PAG.RECUPERO : wwRecovery_Automa(intMode, intParam, intOption)
            Case PAG.VUOTO : wwVacuum_Automa(intMode, intParam, intOption)
            Case PAG.CARICA : wwCharge_Automa(intMode, intParam, intOption)
            Case PAG.AUTOMATICA : wwAutomatic_Automa(intMode, intParam, intOption)
            Case PAG.FLUSHING : wwFlushing_Automa(intMode, intParam, intOption)
            Case PAG.DIAGNOSI : wwDiagnosi_Automa(intMode, intParam, intOption)
            Case PAG.INSTALL : wwInstall_Automa(intMode, intParam, intOption)
            Case PAG.PRODUCTIONTEST1 : wwProductionTest1_Automa(intMode, intParam, intOption)
            Case PAG.PRODUCTIONTEST2 : wwProductionTest2_Automa(intMode, intParam, intOption)
            Case PAG.PRODUCTIONTEST3 : wwProductionTest3_Automa(intMode, intParam, intOption)
            Case PAG.R00 : wRecupero_Automa(intMode, intParam, intOption)
            Case PAG.V00 : wVacuum_Automa(intMode, intParam, intOption)
            Case PAG.C00 : wCarica_Automa(intMode, intParam, intOption)
            Case PAG.A00 : wAutomatica_Automa(intMode, intParam, intOption)
            Case PAG.F00 : wFlush_Automa(intMode, intParam, intOption)
            Case PAG.SCA : wScaricoOlio_Automa(intMode, intParam, intOption)
            Case PAG.AIR : wAirPurge_Automa(intMode, intParam, intOption)
            Case PAG.IUP : wIntroproc_Automa(intMode, intParam, intOption)
            Case PAG.ESI : wEsiti_Automa(intMode, intParam, intOption)
            Case PAG.HF0 : wHoseFlush_Automa(intMode, intParam, intOption)
            Case PAG.U10 : wTestPressioni_Automa(intMode, intParam, intOption)
            Case PAG.U22 : uDiagnosi_Automa(intMode, intParam, intOption)
            Case PAG.U30 : wTankRefill_Automa(intMode, intParam, intOption)
            Case PAG.U50 : wTaratureVeloci_Automa(intMode, intParam, intOption)
            Case PAG.U64 : uReports_Automa(intMode, intParam, intOption)
            Case PAG.U80 : wChangeVacuumOil_Automa(intMode, intParam, intOption)
            Case PAG.U90 : wReplaceFilter_Automa(intMode, intParam, intOption)
            Case PAG.I10 : uLingue_Automa(intMode, intParam, intOption)
            Case PAG.I20 : uDataOra_Automa(intMode, intParam, intOption)
            Case PAG.I30 : uMetrica_Automa(intMode, intParam, intOption)
            Case PAG.I50 : uAnagrafica_Automa(intMode, intParam, intOption)
            Case PAG.I60 : uAbilitazioni_Automa(intMode, intParam, intOption)
            Case PAG.I70 : uSerialN_Automa(intMode, intParam, intOption)
            Case PAG.I80 : uLanConfig_Automa(intMode, intParam, intOption)
            Case PAG.D11 : wDbase_Automa(intMode, intParam, intOption)
            Case PAG.D21, PAG.D22, PAG.D23 : uDbaseP_Automa(intMode, intParam, intOption)
            Case PAG.S50 : wTestElio_Automa(intMode, intParam, intOption)
            Case PAG.S60 : uStazione_Automa(intMode, intParam, intOption)
            Case PAG.S70 : wScaricoOlioManuale_Automa(intMode, intParam, intOption)
            Case PAG.CF0 : wCollaudi_Automa(intMode, intParam, intOption)
            Case PAG.T10, PAG.T20, PAG.T30, PAG.T40 : wTaratureTXX_Automa(intMode, intParam, intOption)
            Case PAG.T50, PAG.T60 : wTaratureTemperatura_Automa(intMode, intParam, intOption)
            Case PAG.TT0 : wSetTankTare_Automa(intMode, intParam, intOption)
            Case PAG.CC0 : wCalibrationCheck_Automa(intMode, intParam, intOption)
            Case PAG.VERSION : uVersioni_Automa(intMode, intParam, intOption)
            Case PAG.COUNTERS : uContatori_Automa(intMode, intParam, intOption)
            Case PAG.GESTIONEREFRIGERANTE : uGestioneRefrigerante_Automa(intMode, intParam, intOption)
            Case PAG.KEYPAD : uKeypad_Automa(intMode, intParam, intOption)
            Case PAG.DISPLAY : uDisplay_Automa(intMode, intParam, intOption)
            Case PAG.BRAND : uBrand_Automa(intMode, intParam, intOption)
            Case PAG.INTEST : wTestIn_Automa(intMode, intParam, intOption)
            Case PAG.OUTTEST : wTestOut_Automa(intMode, intParam, intOption)
            Case PAG.SERVICEDISPLAY : wServiceDisplay_Automa(intMode, intParam, intOption)
            Case PAG.BOARDTEST : wBoardTest_Automa(intMode, intParam, intOption)
            Case PAG.SNAPSHOT : wSnapshot_Automa(intMode, intParam, intOption)
            Case PAG.MANUALAIRPURGE : wManualAirPurge_Automa(intMode, intParam, intOption)
            Case PAG.INSTALLVALIDATION : wInstallValidation_Automa(intMode, intParam, intOption)
            Case PAG.CHP : wCompressorHpCycleTest_Automa(intMode, intParam, intOption)
            Case PAG.PRINTERTEST : wPrinterTest_Automa(intMode, intParam, intOption)
            Case PAG.WIFI : uWiFi_Automa(intMode, intParam, intOption)
            Case PAG.WIFI_INFO, PAG.WIFI_SIGNAL_STRENGHT : uWiFiInfo_Automa(intMode, intParam, intOption)
            Case PAG.ASANET : uAsanet_Automa(intMode, intParam, intOption)
            Case PAG.PELVEBEX : uPelveBex_Automa(intMode, intParam, intOption)
            Case PAG.PELVEBEX_CFG : uPelveBexConfig_Automa(intMode, intParam, intOption)
        End Select
    End Sub

    ''' <summary>
    ''' riceve impulsi da tasto pressed dalla tastiera
    ''' </summary>
    ''' <param name="intKey"></param>
    ''' <remarks></remarks>
    Public Sub app_OnKey(ByVal intKey As Integer)
        ' intDo is the value sent to the automa as its parameter. It starts at -1, and only values
        ' above -1 reach app_LanciaAutoma.
        Dim intDo As Integer = -1
        Select Case gPag
            ' On D11 the raw key is preset, so a key that no later case changes still reaches the
            ' automa there.
            Case PAG.D11
                intDo = intKey
        End Select
        'PAG in modo D11 & Co gli arrivano gli impulsi istantanei da tastiera
        Select Case intKey
            ' Tab returns at once, before the KEYPAD and STBY rules below, so it never reaches any
            ' automa.
            Case 9 'TAB NEXT KEY
                intDo = -1 ' keypads
                Return

            ' Esc forwards the control id at position 0 of the horizontal map, but only when that
            ' id indexes gCtl.Ctl and its evnSet is True. If the map holds -1, intDo keeps its
            ' earlier value: 27 on D11 and -1 elsewhere.
            Case 27
                'Esc
                If gCtl.MapidBtnHor(0) > -1 Then
                    intDo = gCtl.MapidBtnHor(0)
                    If intDo < gCtl.Ctl.Length Then
                        If Not gCtl.Ctl(intDo).evnSet Then intDo = -1
                    Else
                        intDo = -1
                    End If
                End If
            ' Enter follows the same rule, using position 1 of the horizontal map.
            Case 13
                'Enter
                If gCtl.MapidBtnHor(1) > -1 Then
                    intDo = gCtl.MapidBtnHor(1)
                    If intDo < gCtl.Ctl.Length Then
                        If Not gCtl.Ctl(intDo).evnSet Then intDo = -1
                    Else
                        intDo = -1
                    End If
                End If
            ' With gblnOpenAllKeys the raw code passes through. Otherwise the key becomes an
            ' index, 49 giving 0 and 57 giving 8. The index is kept when the vertical map has an
            ' entry at it and the index is below gCtl.Ctl.Length; otherwise it becomes -1.
            Case 49 To 57
                'F1-F7
                If gblnOpenAllKeys Then
                    intDo = intKey
                Else
                    intDo = intKey - 49
                    If gCtl.MapidBtnVer(intDo) > -1 Then
                        If intDo < gCtl.Ctl.Length Then
                            If Not gCtl.Ctl(intDo).evnSet Then
                                'inibire tasto se ctrl.handle = IntPtr.Zero
                            End If
                        Else
                            intDo = -1
                        End If
                    Else
                        intDo = -1
                    End If
                End If
            ' Keys 112 to 118, and the ranges below, pass their raw code unchanged.
            Case 112 To 118
                intDo = intKey
            ' Key 119 also raises gblnAbortUser and sends a USER notification to the io layer
            ' before the code itself goes to the automa.
            Case 119
                intDo = intKey
                gblnAbortUser = True
                io_Notify(IONOTIFY.USER, 0, 0, 0)
            Case 120 To 123 'PGU PGD ARROWS
                intDo = intKey
            Case 37 To 40
                intDo = intKey
        End Select

        ' On KEYPAD every key except Tab reaches the automa as its raw code, overriding whatever
        ' the cases above chose.
        If gPag = PAG.KEYPAD Then intDo = intKey

        ' On STBY, digit keys 49 to 57 build a sequence in the Static buffer, which persists
        ' between calls; each key adds its digit, so 49 adds "1" and 50 adds "2". Any other key
        ' clears the buffer, and keys 124 to 126 then pass through directly. The whole buffer is
        ' compared after each digit, so after a wrong digit only a non-digit key can restart the
        ' match. When no sequence matches, the value chosen by the cases above is still sent.
        If gPag = PAG.STBY Then
            Static strKeySeq As String = ""
            If intKey < 49 Or intKey > 57 Then
                strKeySeq = ""
                If intKey = 124 Or intKey = 125 Or intKey = 126 Then
                    intDo = intKey
                End If
            Else
                strKeySeq &= CStr(intKey - 49 + 1)
                ' A complete match replaces intDo with 124, 125 or 126, the same codes that arrive
                ' directly from keys 124 to 126.
                If strKeySeq = "7378423" Then intDo = 124
                If strKeySeq = "4678255" Then intDo = 125
                If strKeySeq = "724388466" Then intDo = 126
            End If
        End If

        If intDo > -1 Then app_LanciaAutoma(AUTOMA.KEYPC, intDo, -1)
    End Sub

    ''' <summary>
    ''' UDMMOLTIPLICATORE is declared equal to UDMPRESSIONI, so both are 0 and cannot be told apart
    ''' by value.
    ''' </summary>
    Public Enum EVNT
        VAIA = -1
        UDMPRESSIONI
        UDMMOLTIPLICATORE = UDMPRESSIONI
    End Enum


    ''' <summary>
    ''' Turns a button click into the key code a physical key would produce. The code goes to the io
    ''' layer as a keyboard notification, not to app_OnKey directly.
    ''' </summary>
    Public Sub app_BtnClick(ByVal sender As Object, ByVal e As EventArgs)

        ' The sender is cast to Button before gblnInternalButton is checked. Even a click that is
        ' about to be ignored must therefore come from a Button whose Tag converts to an Integer.
        Dim dacontrollo As Integer = CType(sender, Button).Tag
        If gblnInternalButton Then Exit Sub

        Dim idKeypad As Integer = -1
        'Recuper id tast orizzontali
        Dim i As Integer
        ' A match at position 0 becomes Esc (27) and a match at position 1 becomes Enter (13). A
        ' match at any later position leaves idKeypad at -1 and ends the loop, so the vertical map
        ' is still searched.
        For i = 0 To gCtl.MapidBtnHor.Length - 1
            If dacontrollo = gCtl.MapidBtnHor(i) Then
                Select Case i
                    Case 0
                        idKeypad = 27 '"Esc"
                    Case 1
                        idKeypad = 13 'Enter
                End Select
                Exit For
            End If
        Next

        If idKeypad = -1 Then
            'Recuper id tast verticali
            For i = 0 To gCtl.MapidBtnVer.Length - 1
                If dacontrollo = gCtl.MapidBtnVer(i) Then
                    'F1-F7
                    idKeypad = 49 + i
                    Exit For
                End If
            Next
        End If
        ' A button found in neither map sends nothing.
        If idKeypad > -1 Then
            io_Notify(IONOTIFY.KEYB, idKeypad, 0, 0)
        End If
    End Sub

#Region " DICHIARAZIONI VARIE "

    ''' <summary>
    ''' Writes the market's three load-cell values and its pump capacity to the io library and to
    ''' NF_INIVALUES. Each key is named after its IOSETUPVAL member and each value has two decimals.
    ''' EMEA gives 0.00 for the load cells and 600.00 for the pump; USA gives 1.00 and 300.00.
    ''' GMARKET.last matches no case and writes nothing. The format follows the current culture, so
    ''' the decimal separator does too.
    ''' </summary>
    Public Sub app_SetDataLibrary(ByVal mode As modApp.GMARKET)
        Select Case mode

            Case GMARKET.EMEA
                Dim i As IOSETUPVAL
                Dim val As Single
                Dim a As String
                i = IOSETUPVAL.bNoLoadCellOilIn
                val = GK_EMEA_LOADCELLS
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
                i = IOSETUPVAL.bNoLoadCellOilOut
                val = GK_EMEA_LOADCELLS
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
                i = IOSETUPVAL.bNoLoadCellDye
                val = GK_EMEA_LOADCELLS
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
                i = IOSETUPVAL.fPumpCapacity
                val = GK_EMEA_PUMPCAPACITY
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
            Case GMARKET.USA
                Dim i As IOSETUPVAL
                Dim val As Single
                Dim a As String
                i = IOSETUPVAL.bNoLoadCellOilIn
                val = GK_USA_LOADCELLS
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
                i = IOSETUPVAL.bNoLoadCellOilOut
                val = GK_USA_LOADCELLS
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
                i = IOSETUPVAL.bNoLoadCellDye
                val = GK_USA_LOADCELLS
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
                i = IOSETUPVAL.fPumpCapacity
                val = GK_USA_PUMPCAPACITY
                a = String.Format("{0:F2}", val)
                io_SetData(TYPEDATA.VALUE, i, val, -1)
                io_IniWriteValueString(NF_INIVALUES, Nothing, i.ToString, a)
        End Select
    End Sub


    ''' <summary>
    ''' Default metric system; app_ReadIniValues replaces it with the UDM setting.
    ''' </summary>
    Public gidMetrica As GMETRICA = GMETRICA.EU

    ''' <summary>
    ''' Both printer functions set this from the selected language before they program the printer.
    ''' </summary>
    Public gCodePage As Byte

    Public gidMarket As GMARKET = GMARKET.EMEA
    ''' <summary>
    ''' app_ReadIniValues matches the MARKET setting against these member names, so renaming a
    ''' member changes which INI text is accepted. USA is 0 and EMEA is 1; last marks the end of
    ''' that search.
    ''' </summary>
    Public Enum GMARKET
        USA = 0
        EMEA = 1
        last

    End Enum

    ''' <summary>
    ''' Matched by name against the UDM setting, in the same way as GMARKET; last ends the search at
    ''' 2.
    ''' </summary>
    Public Enum GMETRICA As Integer
        EU = 0
        EN = 1
        last = 2
    End Enum

#End Region

#Region " PASSWORD "
    Public Const STRPWD_SERVICE As String = "12345"
    Public Const STRPWD_PRODUCTION As String = "54321"
    Public Const STRPWD_DEVELOPMENT As String = "54321"
    Public Const STRPWD_REFRIGERANTMANAGEMENT As String = "8635"
#End Region

#Region " TARATURE "
    ''' <summary>
    ''' app_SetDataLibrary reads these for the matching market.
    ''' </summary>
    Public Const GK_USA_LOADCELLS As Single = 1.0!
    Public Const GK_USA_PUMPCAPACITY As Single = 300

    Public Const GK_EMEA_LOADCELLS As Single = 0.0!
    Public Const GK_EMEA_PUMPCAPACITY As Single = 600


    Public Const GK_OILINTARE_LOADCELLS As Single = 90.0!
    Public Const GK_OILINTARE_PAGSTKIT_LOADCELLS As Single = 55

#End Region

#Region " DIRECTORY E FILE "

    Public Const FONT_DEFAULT As String = "Arial"

    ''' <summary>
    ''' Default INI path used by app_IniGetVal and app_IniWriteVal. It must be set before either of
    ''' them runs.
    ''' </summary>
    Public gstrNfIni As String

    ''' <summary>
    ''' A bare file name. The Bluetooth functions hand it to the io layer as it is, while
    ''' app_SetShipMode deletes it under App.strPath.
    ''' </summary>
    Public Const NF_INI As String = "AC788app.ini"
    Public Const NF_INIGZ As String = "AC788lib_gz.ini"
    Public Const NF_INIVALUES As String = "AC788lib_values.ini"
    Public Const NF_LIB As String = "AC788lib.dll"
    Public Const NF_LIBGPIO As String = "AC788pro_io.dll"
    Public Const NF_LIBADC As String = "AC788pro_adc.dll"
    Public Const NF_LIBPRN As String = "AC788pro_MiniPlus.dll"
    Public Const NF_LIBWF As String = "1234WFlib.dll"
    Public Const NF_PLAYER As String = "player.exe"
    Public Const NF_PRODUCTVERSION As String = "FullPackageVers.txt"
    Public Const NF_ASANET_SERVICES As String = "AsanetServices.txt"
    ''' <summary>
    ''' Absolute path of the OS version file, read by app_GetOSTime and app_WriteInfoUnitFile.
    ''' </summary>
    Public Const NF_OSTIMESTAMP As String = "\Windows\osversion"
    Public Const NF_LAUNCH As String = "\Windows\launch.exe"

    ''' <summary>
    ''' Both CSV files sit under App.strPath. AppendLineInReport appends to the report file, and the
    ''' app_DBp functions rewrite the personal database whole.
    ''' </summary>
    Public Const NF_REPORTS As String = "AC788reports.csv"
    Public Const NF_DBPERSONAL As String = "AC788dbp.csv"

    ''' <summary>
    ''' Each member's ToString name is the section header text that app_IniRewriteDefaultVals writes
    ''' and app_ReadIni matches.
    ''' </summary>
    Public Enum GINISEZ As Integer
        APPLICATION
        SERVICE
        GARAGE
        TARATURE
        LAYOUT
    End Enum

    ''' <summary>
    ''' The member order is the gauIni index. app_IniRewriteDefaultVals walks the keys in this order
    ''' and opens a new section header whenever Sez changes. Keys of one section must therefore stay
    ''' next to each other, or their header is written twice. Each key text keeps only the first
    ''' letter of the name in upper case: BTADDRESS becomes "Btaddress", the literal the Bluetooth
    ''' functions read.
    ''' </summary>
    Public Enum GINIKEY As Integer
        LANGUAGE
        UDM
        BRAND

        EULA
        SUBSCRIPTION

        TS
        PT

        BTADDRESS
        ENABLING
        MARKET
        BUZZER

        NAME
        ADDRESS
        CITY
        TEL
        FAX
        MAIL

        TANK
        INOIL
        OUTOIL
        DYE
        CHECKSUM
        LOGO
        PRINTHEADER
        BACKGROUND
        VALUESBACKCOLOR
        VALUESFORECOLOR
        MENUFORECOLOR
        BUTTONBACKCOLOR
        LBLTITLE
        UNIONE

        last
    End Enum
    Public Const unione As GINIKEY = GINIKEY.UNIONE
    ' Other names the pages give GINIKEY members.
    Public Enum INI
        GARAGENAME = GINIKEY.NAME
        GARAGEADDR = GINIKEY.ADDRESS
        GARAGECITTA = GINIKEY.CITY
        GARAGETEL = GINIKEY.TEL
        GARAGEFAX = GINIKEY.FAX
        GARAGEWEB = GINIKEY.MAIL
        CODICE_SEZ_STR_S = GINIKEY.SUBSCRIPTION
        APP_FILELIB = GINIKEY.CHECKSUM
    End Enum
    Public Enum INIFILE
        METRICA = GINIKEY.UDM
    End Enum

    ''' <summary>
    ''' app_IniSetup sizes this to one entry per GINIKEY member. Val holds the value last read, and
    ''' "" means it has not been read yet.
    ''' </summary>
    Public gauIni() As UDT_INI

#Region " DIRECTORY "

    Public Const PATH_INSTALL As String = "SDMemory\i\"

    Public Const NP_SDMEMORY_UPDB As String = "\SDMemory\db\"
    Public Const NP_SDMEMORY_UPGRADE As String = "\SDMemory\u\"
    Public Const NP_SDMEMORY As String = "\SDMemory\"
    Public Const NP_SDMEMORY_MULTIMEDIA As String = "\SDMemory\Multimedia\"
    Public Const NP_SDMEMORY_REPORTS As String = "\SDMemory\Reports\"
    Public Const NP_NANDFLASH As String = "\NANDFlash\"
    Public Const NF_INSTALLER As String = "updAC788.exe"

    Public Const NP_NANDFLASH_AC As String = "\NANDFlash\ac\"
    ''' <summary>
    ''' NF_NETWORK and NF_PELVEBEX must already exist. Their loaders do nothing otherwise, and
    ''' app_WriteIni neither creates a missing file nor adds a missing key.
    ''' </summary>
    Public Const NF_NETWORK As String = "\NANDFlash\ac\FEC1.cfg"
    Public Const NF_PELVEBEX As String = "\NANDFlash\ac\PELVEBEX.cfg"
#End Region

#End Region

#Region " MESSAGGI "
    Public Const MSG_AC_EU_VALUE As String = "MSG_AC_EU_VALUE"
    Public Const MSG_AC_EU_KEYB As String = "MSG_AC_EU_KEYB"
    Public Const MSG_AC_EU_LOGIC As String = "MSG_AC_EU_LOGIC"

    Public Const MSG_ASANET_STATUS_PROGRAM As Integer = 91
    Public Const MSG_ASANET_SELECT_ITEM_OK As Integer = 92
    Public Const MSG_ASANET_SERVICES As Integer = 93

    Public Const MSG_IXTEVIO_AUTOMATIC As Integer = 95
    Public Const MSG_IXTEVIO_RECOVERY As Integer = 96
    Public Const MSG_IXTEVIO_CHARGE As Integer = 97
    Public Const MSG_IXTEVIO_FLUSH As Integer = 98
    Public Const MSG_IXTEVIO_VACUUM As Integer = 99

    Public guiIdMsg_Ac_Eu_Value As UInteger
    Public guiIdMsg_Ac_Eu_Keyb As UInteger
    Public guiIdMsg_Ac_Eu_Logic As UInteger

#End Region

#Region " garage "
    ''' <summary>
    ''' Each array's upper bound is its GID enum's last - 1: 6 garage fields, 4 LAN, 5 PelveBex, 2 PelveBex
    ''' db.
    ''' </summary>
    Public gastrGarage(5) As String
    Public gstrLanConfig(3) As String
    Public gstrPelveBexConfig(4) As String
    Public gstrPelveBexDb(1) As String
    ''' <summary>
    ''' Column order of the lines app_AggiornaReport appends. Its header fills SN through KM, and
    ''' each operation fills only its own columns among RER, REC, OIR, OIC and VUO, leaving the rest
    ''' empty. A recovery line ends ";&lt;refrigerant&gt;;;&lt;oil&gt;;;", so RER and OIR are set
    ''' while REC, OIC and VUO are empty.
    ''' </summary>
    Public Enum GIDREPORT As Integer
        SN
        DATA
        ORA
        MARCA
        MODELLO
        TARGA
        KM
        RER
        REC
        OIR
        OIC
        VUO
        last
    End Enum
    ''' <summary>
    ''' Indices into gastrGarage, which app_ReadIniValues fills in this order from the GARAGE
    ''' section.
    ''' </summary>
    Public Enum GIDGARAGE As Integer
        NAME
        ADDRESS
        CITY
        TEL
        FAX
        MAIL
        last
    End Enum
    ''' <summary>
    ''' Indices into gstrLanConfig, which the network setting routines load and save.
    ''' </summary>
    Public Enum GIDLANCONFIG As Integer
        TYPE
        IP
        SUBNET
        GATEWAY
        last
    End Enum
    ''' <summary>
    ''' Indices 0 to 3 match the settings() order in app_SavePelveBexSettings.
    ''' </summary>
    Public Enum GIDCOWOCONFIG As Integer
        IP
        PORT
        USER
        PASSWD
        STATUS
        last
    End Enum
    Public Enum GIDCOWODB As Integer
        REFRIGERANT
        OIL
        last
    End Enum
#End Region
#Region " structs lists "

    ''' <summary>
    ''' Display and Value are read-only views of des and val. Value turns the Integer into a String
    ''' through implicit conversion.
    ''' </summary>
    Public Structure UDT_LST
        Public des As String

        Public val As Integer
#Region " get "

        Public ReadOnly Property Display() As String
            Get
                Return (des)
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return (val)
            End Get
        End Property

#End Region
    End Structure
#End Region

#Region " INIZIALIZZAZIONE "

    Public App As UDT_APP
    Public uLstLog As UDT_LST

#Region " GESTIONE FILE INI "

    ''' <summary>
    ''' One INI entry holds the section and key text and the following values. Val is the cached
    ''' value read from disk. ValDef is the text that app_IniRewriteDefaultVals writes. IdDef is the
    ''' enum value used until the stored text matches a member name, and is -1 when not set.
    ''' </summary>
    Public Structure UDT_INI
        Public Sez As String
        Public Key As String
        Public Val As String
        Public ValDef As String
        Public IdDef As Integer
    End Structure

    Private Function app_ReadBynary(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String
        Dim outBuffer(3) As Byte
        Dim ris As String = ""
        If Not File.Exists(strF) Then Return ris
        Dim fstr As FileStream = File.OpenRead(strF)
        fstr.Read(outBuffer, 0, 4)
        fstr.Close()
        Return ris
    End Function

    ''' <summary>
    ''' Returns "" when the file is missing. With blnWithCrlf True every line is followed by CRLF,
    ''' the last one included. With False the lines are joined with no separator, so a file holding
    ''' "a" and "b" gives either "a" &amp; vbCrLf &amp; "b" &amp; vbCrLf or "ab".
    ''' </summary>
    Public Function app_ReadTextFile(ByVal strF As String, Optional ByVal blnWithCrlf As Boolean = True) As String
        Dim res As String = ""
        app_ReadTextFile = res
        If Not File.Exists(strF) Then Exit Function

        Dim sr As StreamReader = File.OpenText(strF)
        Do While sr.Peek() >= 0
            res = res & sr.ReadLine() & IIf(blnWithCrlf, vbCrLf, "")
        Loop
        sr.Close()
        app_ReadTextFile = res
    End Function

    ''' <summary>
    ''' Returns -1 when the file is missing and otherwise the number of lines read. astr is resized
    ''' to exactly that many lines. An empty file returns 0 and leaves astr as it was, even if that
    ''' is Nothing.
    ''' </summary>
    Public Function app_ReadTextFileInLines(ByVal strF As String, ByRef astr() As String) As Integer
        app_ReadTextFileInLines = -1
        If Not File.Exists(strF) Then Exit Function

        Dim n As Integer = 0
        Dim sr As StreamReader = File.OpenText(strF)
        Do While sr.Peek() >= 0
            Dim s As String = sr.ReadLine()
            ReDim Preserve astr(n)
            astr(n) = s
            n += 1
        Loop
        sr.Close()
        app_ReadTextFileInLines = n
    End Function

    ''' <summary>
    ''' Returns the value of a key, or "" when the file or the key is missing. Section and key match
    ''' without regard to case, while the value keeps its case. An empty section name searches every
    ''' line of the file, so the first matching key in any section wins.
    ''' </summary>
    Private Function app_ReadIni(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String
        app_ReadIni = ""
        If Not File.Exists(strF) Then Exit Function
        Dim blnSezInit As Boolean
        Dim blnSez As Boolean
        Dim lenK As Integer
        Dim inK As Integer

        blnSezInit = False
        ' blnSezInit stays True for the whole read, which is what lets an empty section name match
        ' keys everywhere.
        If strS = "" Then blnSezInit = True

        strS = "[" & strS.ToLower & "]"
        strK = strK.ToLower

        lenK = Len(strK)
        Dim sr As StreamReader = File.OpenText(strF)

        Do While sr.Peek() >= 0
            Dim s As String
            s = sr.ReadLine()

            ' A line is skipped when the character after it in the stream has code 0. At end of
            ' file Peek gives -1, so the last line is still examined.
            If sr.Peek = 0 Then Continue Do

            ' Any line holding both brackets ends the current section. The check below turns the
            ' section back on only if this header is the one sought.
            If InStr(s, "[") > 0 And InStr(s, "]") > 0 Then blnSez = False

            Dim orig As String = s
            s = s.ToLower
            'taglio gli spazi alla fine
            s = s.TrimEnd
            'taglio gli spazi all'inizio
            s = s.TrimStart
            If s = strS Then blnSez = True 'trovato sezione

            If blnSez Or blnSezInit Then
                'cedo il blocco
                Dim kiniav As String = ""
                If s.Length > 0 Then
                    '2spazi consentiti in chiave
                    inK = s.IndexOf("="c, 1)
                    If inK > -1 Then
                        kiniav = s.Substring(0, inK)
                        kiniav = kiniav.Trim
                    End If
                End If

                If kiniav = strK Then
                    'taglio gli spazi alla fine
                    orig = orig.TrimEnd
                    'taglio gli spazi all'inizio
                    orig = orig.TrimStart

                    Dim temp As String
                    'Prelevo il valore e lo ritorno
                    temp = Trim(Microsoft.VisualBasic.Right(orig, Microsoft.VisualBasic.Len(orig) - lenK - 1))
                    If temp.StartsWith("=") Then temp = temp.Remove(0, 1)
                    'la value finchè non finisce la riga
                    app_ReadIni = temp.Trim
                    ' Only the first match is returned.
                    Exit Do
                End If
            End If
        Loop
        sr.Close()
    End Function

    ''' <summary>
    ''' CreateText overwrites any existing file with the given text.
    ''' </summary>
    Private Sub app_ReWriteIniDefault(ByVal strF As String, ByVal strIniContent As String)
        Dim sr As StreamWriter = File.CreateText(strF)
        sr.Write(strIniContent)
        sr.Close()
    End Sub

    ''' <summary>
    ''' Replaces every line in the section whose key matches with "key = value". The key is spelled
    ''' as the caller passed it, not as the file had it. A key that is not present is never added,
    ''' and the file is rewritten only when at least one line matched. An empty section name
    ''' replaces matching keys in every section.
    ''' </summary>
    Private Sub app_WriteIni(ByVal strF As String, ByVal strS As String, ByVal strK As String, ByVal strV As String)

        If Not File.Exists(strF) Then Exit Sub
        Dim blnFound As Boolean = False
        Dim blnSezInit As Boolean
        Dim blnSez As Boolean
        Dim lenK As Integer
        Dim inK As Integer
        Dim stri As String
        Dim ks As String

        Dim nuovoBlocco As String = ""

        blnSezInit = False
        ks = strK
        If strS = "" Then blnSezInit = True

        strS = "[" & strS.ToLower & "]"
        strK = strK.ToLower

        lenK = Len(strK)
        Dim sr As StreamReader = File.OpenText(strF)

        Do While sr.Peek() >= 0
            Dim s As String
            s = sr.ReadLine()

            ' A line skipped here is also left out of the text rebuilt below, so it disappears
            ' when the file is rewritten.
            If sr.Peek = 0 Then Continue Do

            If InStr(s, "[") > 0 And InStr(s, "]") > 0 Then blnSez = False

            stri = s
            s = s.ToLower
            'taglio gli spazi alla fine
            s = s.TrimEnd
            'taglio gli spazi all'inizio
            s = s.TrimStart
            If s = strS Then blnSez = True 'trovato sezione


            If blnSez Or blnSezInit Then
                'cedo il blocco
                Dim kiniav As String = ""
                If s.Length > 0 Then
                    '2spazi consentiti in chiave
                    inK = s.IndexOf("="c, 1)
                    If inK > -1 Then
                        kiniav = s.Substring(0, inK)
                        kiniav = kiniav.Trim
                    End If
                End If

                If kiniav = strK Then

                    Dim newriga As String
                    newriga = ks & " = " & strV
                    blnFound = True
                    stri = newriga
                End If
            End If
            ' While the rebuilt text is still empty, blank lines are absorbed, so leading blank
            ' lines are dropped. The file from app_IniRewriteDefaultVals begins with one, and the
            ' first rewrite removes it.
            nuovoBlocco = IIf(nuovoBlocco = "", stri, nuovoBlocco & vbCrLf & stri)
        Loop
        sr.Close()


        'Scrivo
        If blnFound Then

            'Write a new file.
            File.Delete(strF)
            Dim sw As StreamWriter = File.CreateText(strF)

            sw.Write(nuovoBlocco & vbCrLf)

            sw.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes the cached Val of entry quale, so the caller sets gauIni(quale).Val first. The key
    ''' has to exist already in gstrNfIni.
    ''' </summary>
    Public Sub app_IniWriteVal(ByVal quale As Integer)
        app_WriteIni(gstrNfIni, gauIni(quale).Sez, gauIni(quale).Key, gauIni(quale).Val)
    End Sub

    ''' <summary>
    ''' With an empty section, every matching key in the file is replaced.
    ''' </summary>
    Public Sub app_IniWriteValGeneral(ByVal strKey As String, ByVal strVal As String, ByVal strNf As String)
        app_WriteIni(strNf, "", strKey, strVal)
    End Sub
    Public Sub app_IniWriteGeneral2(ByVal strNf As String, ByVal strSection As String, ByVal strKey As String, ByVal strVal As String)
        app_WriteIni(strNf, strSection, strKey, strVal)
    End Sub
    ''' <summary>
    ''' Reads the file only when the cached value is empty or an alternate file is named, and stores
    ''' the result in gauIni either way. A value read from an alternate file therefore becomes the
    ''' cached value, and later calls without strNfAlt return it. A key whose value is empty is read
    ''' from disk again on every call.
    ''' </summary>
    Public Function app_IniGetVal(ByVal quale As GINIKEY, Optional ByVal strNfAlt As String = "") As String
        Dim blnNfAlt As Boolean
        Dim strNf As String

        blnNfAlt = IIf(strNfAlt = "", False, True)
        strNf = IIf(blnNfAlt, strNfAlt, gstrNfIni)

        If gauIni(CType(quale, Integer)).Val = "" Or blnNfAlt Then gauIni(CType(quale, Integer)).Val = app_ReadIni(strNf, gauIni(CType(quale, Integer)).Sez, gauIni(CType(quale, Integer)).Key)

        app_IniGetVal = gauIni(CType(quale, Integer)).Val
    End Function
    ''' <summary>
    ''' Not cached: each call reads the file, and with no section the first matching key anywhere
    ''' wins.
    ''' </summary>
    Public Function app_IniGetValGeneral(ByVal strKey As String, ByVal strNf As String) As String
        Dim res As String

        res = app_ReadIni(strNf, "", strKey)

        app_IniGetValGeneral = res
    End Function
    ''' <summary>
    ''' Writes every key with its ValDef, putting a blank line and a header before each new section,
    ''' e.g. "[APPLICATION]" followed by "Language = EN". A ValDef of a single space, as in GARAGE,
    ''' is written as "Name =  " and app_ReadIni reads it back as "".
    ''' </summary>
    Public Sub app_IniRewriteDefaultVals(ByVal strF As String)
        Dim sezPre As String = ""
        Dim i As Integer


        Dim cData As String = ""
        For i = 0 To GINIKEY.last - 1
            If Not sezPre = gauIni(i).Sez Then
                sezPre = gauIni(i).Sez
                cData &= vbCrLf & "[" & gauIni(i).Sez & "]" & vbCrLf

            End If
            cData &= gauIni(i).Key & " = " & gauIni(i).ValDef & vbCrLf
        Next i
        app_ReWriteIniDefault(strF, cData)
    End Sub
    ''' <summary>
    ''' Allocates one entry per GINIKEY member and clears every cached value, so calling it again
    ''' makes every later app_IniGetVal read the file. It must run before any other gauIni access.
    ''' Only LANGUAGE, UDM and MARKET get an IdDef; all other entries keep -1.
    ''' </summary>
    Public Sub app_IniSetup()
        gauIni = New UDT_INI(GINIKEY.last - 1) {}
        Dim i As GINIKEY

        For i = 0 To GINIKEY.last - 1
            gauIni(i).Key = ""
            gauIni(i).Sez = ""
            gauIni(i).Val = ""
            gauIni(i).ValDef = ""
            gauIni(i).IdDef = -1
        Next i

        Dim sez As String
        'APPLICATION
        sez = GINISEZ.APPLICATION.ToString

        i = GINIKEY.LANGUAGE
        gauIni(i).Sez = sez
        ' For example, PRINTHEADER gives "Printheader".
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).IdDef = 1
        gauIni(i).ValDef = LNGG.EN.ToString

        i = GINIKEY.UDM
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).IdDef = 0
        gauIni(i).ValDef = GMETRICA.EU.ToString

        i = GINIKEY.BRAND
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""

        i = GINIKEY.EULA
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""

        i = GINIKEY.SUBSCRIPTION
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""

        i = GINIKEY.TS
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        ' app_ReadIniValues parses this as hours and minutes.
        gauIni(i).ValDef = "0:0"

        i = GINIKEY.PT
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""


        i = GINIKEY.BTADDRESS
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        ' The Bluetooth functions treat "0" as no stored address.
        gauIni(i).ValDef = "0"
        'SERVICE
        sez = GINISEZ.SERVICE.ToString
        i = GINIKEY.ENABLING
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "0"

        i = GINIKEY.MARKET
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).IdDef = 1
        gauIni(i).ValDef = GMARKET.EMEA.ToString

        i = GINIKEY.BUZZER
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "1"
        'GARAGE
        sez = GINISEZ.GARAGE.ToString
        i = GINIKEY.NAME
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = " "

        i = GINIKEY.ADDRESS
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = " "

        i = GINIKEY.CITY
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = " "

        i = GINIKEY.TEL
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = " "

        i = GINIKEY.FAX
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = " "

        i = GINIKEY.MAIL
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = " "

        'TARATURE
        sez = GINISEZ.TARATURE.ToString
        i = GINIKEY.TANK
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "-"

        i = GINIKEY.INOIL
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "-"

        i = GINIKEY.OUTOIL
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "-"

        i = GINIKEY.DYE
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "-"

        i = GINIKEY.CHECKSUM
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""

        'LAYOUT--------------------
        sez = GINISEZ.LAYOUT.ToString

        i = GINIKEY.LOGO
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "default.gif"

        i = GINIKEY.PRINTHEADER
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""


        i = GINIKEY.BACKGROUND
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        ' The system control colour as "R,G,B" text, taken at the moment app_IniSetup runs.
        gauIni(i).ValDef = System.Drawing.SystemColors.Control.R & "," & System.Drawing.SystemColors.Control.G & "," & System.Drawing.SystemColors.Control.B

        i = GINIKEY.VALUESBACKCOLOR
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = Color.Black.R & "," & Color.Black.G & "," & Color.Black.B


        i = GINIKEY.VALUESFORECOLOR
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = Color.White.R & "," & Color.White.G & "," & Color.White.B


        i = GINIKEY.MENUFORECOLOR
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = Color.Blue.R & "," & Color.Blue.G & "," & Color.Blue.B  'carattere main menu

        i = GINIKEY.BUTTONBACKCOLOR
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower

        ' gcolApplication is read at this point. It must be set before app_IniSetup, or the
        ' default captures whatever value it held earlier.
        gauIni(i).ValDef = gcolApplication.R & "," & gcolApplication.G & "," & gcolApplication.B

        ' The brand title uBrand stores, and the key-release pulse frmMain sends when "1".
        i = GINIKEY.LBLTITLE
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = ""

        i = GINIKEY.UNIONE
        gauIni(i).Sez = sez
        gauIni(i).Key = i.ToString.Substring(0, 1) & i.ToString.Remove(0, 1).ToLower
        gauIni(i).ValDef = "0"

    End Sub

    ''' <summary>
    ''' Changes the caller's string, because it is ByRef: every ',' becomes '.', so "12,5" comes
    ''' back as "12.5" and the result is True. Empty text and a lone separator return False. Any mix
    ''' of digits and punctuation passes, so "1.2.3" or "-" also return True, and a later numeric
    ''' conversion can still fail.
    ''' </summary>
    Public Function app_IsNumericString(ByRef str As String) As Boolean
        Dim res As Boolean = True
        If str.Length = 0 Then Return False

        str = str.Replace(","c, "."c)
        If str = "." Then Return False

        Dim i As Integer
        For i = 0 To str.Length - 1
            If Not Char.IsNumber(str, i) AndAlso Not Char.IsPunctuation(str, i) Then
                res = False
                Exit For
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Reads the settings into the globals in a fixed order. Each enum choice starts from the
    ''' entry's IdDef and is replaced only when the stored text equals a member name.
    ''' </summary>
    Public Sub app_ReadIniValues()

        gidLngg = CType(gauIni(CType(GINIKEY.LANGUAGE, Integer)).IdDef, LNGG)
        Dim strLng As String

        strLng = app_IniGetVal(GINIKEY.LANGUAGE)
        Dim i As Integer

        ' Walks the numeric values from LNGG.IT up to 20. A value with no LNGG member prints as
        ' digits and so never matches a name.
        For l As LNGG = LNGG.IT To CType(20, LNGG)
            If l.ToString = strLng Then
                gidLngg = l
                Exit For
            End If
        Next

        gidMetrica = CType(gauIni(CType(GINIKEY.UDM, Integer)).IdDef, GMETRICA)
        strLng = app_IniGetVal(GINIKEY.UDM)

        For udm As GMETRICA = GMETRICA.EU To GMETRICA.last - 1
            If udm.ToString = strLng Then
                gidMetrica = udm
                Exit For
            End If
        Next

        'garage
        For i = GINIKEY.NAME To GINIKEY.MAIL
            strLng = app_IniGetVal(i)
            Select Case i
                Case GINIKEY.NAME
                    gastrGarage(0) = strLng
                Case GINIKEY.ADDRESS
                    gastrGarage(1) = strLng
                Case GINIKEY.CITY
                    gastrGarage(2) = strLng
                Case GINIKEY.TEL
                    gastrGarage(3) = strLng
                Case GINIKEY.FAX
                    gastrGarage(4) = strLng
                Case GINIKEY.MAIL
                    gastrGarage(5) = strLng
            End Select
        Next

        strLng = app_IniGetVal(GINIKEY.EULA)
        ' Any non-empty EULA value counts as accepted.
        gblnEulaOk = IIf(gauIni(GINIKEY.EULA).Val = "", False, True)
        strLng = app_IniGetVal(GINIKEY.SUBSCRIPTION)
        gblnSubscriptionOk = IIf(gauIni(GINIKEY.SUBSCRIPTION).Val = app_GetCodeSubscription(gstrSerialNumber_display), True, False)
        gblnSubscriptionOk = True


        'Service
        strLng = app_IniGetVal(GINIKEY.ENABLING)
        strLng = app_IniGetVal(GINIKEY.TS)
        Dim ats() As String
        ' "2:30" gives 2 hours and 30 minutes. Text without a colon, or with a part that is not a
        ' number, throws inside the Try. The Catch then sets both values to 0, even if the hours
        ' were already assigned.
        Try
            ats = strLng.Split(":"c)
            gOreSpan = CInt(ats(0))
            gMinutiSpan = CInt(ats(1))
        Catch ex As Exception
            strLng = "0:0"
            ats = strLng.Split(":"c)
            gOreSpan = CInt(ats(0))
            gMinutiSpan = CInt(ats(1))
        End Try

        'selezione test
        Dim it As Integer = 0
        strLng = app_IniGetVal(GINIKEY.PT)
        gblnProductionTestOnBoot = False
        gintProductionTest = it
        ' The value is tested through the cache entry itself, so a ',' in it also becomes '.' in
        ' gauIni. A numeric value such as "3" turns the boot test on with number 3. An empty value
        ' gives 0, and a non-numeric value also leaves the number at 0 with the test off.
        If app_IsNumericString(gauIni(GINIKEY.PT).Val) Then
            it = CInt(gauIni(GINIKEY.PT).Val)
            gblnProductionTestOnBoot = True
        End If

        gintProductionTest = IIf(gauIni(GINIKEY.PT).Val = "", 0, it)

        strLng = app_IniGetVal(GINIKEY.BTADDRESS)


        gidMarket = CType(gauIni(CType(GINIKEY.MARKET, Integer)).IdDef, GMARKET)
        strLng = app_IniGetVal(GINIKEY.MARKET)

        For m As GMARKET = GMARKET.USA To GMARKET.last - 1
            If m.ToString = strLng Then
                gidMarket = m
                Exit For
            End If
        Next


        ' Read only to fill the cache for later direct reads of gauIni, such as the BRAND lookup
        ' in the result writers.
        strLng = app_IniGetVal(GINIKEY.CHECKSUM)
        strLng = app_IniGetVal(GINIKEY.BUZZER)
        strLng = app_IniGetVal(GINIKEY.BRAND)

        app_GetIniLayout()



    End Sub

    ''' <summary>
    ''' Each colour starts from a hard-coded default and takes the stored value only when it parses
    ''' as three numbers.
    ''' </summary>
    Public Sub app_GetIniLayout()
        Dim res As String
        Dim b As Boolean
        Dim col As Color
        'Layout
        res = app_IniGetVal(GINIKEY.LOGO)

        ' The logo file name comes from gstrNfBitmapLogo, not from the LOGO value read above.
        gBmpLogo = CType(ce_GetBitmapFromFile(NP_NANDFLASH_AC & gstrNfBitmapLogo), Bitmap)

        ' Existence is tested on a fixed path, but the bitmap is loaded from App.strPath. Both
        ' must name the same folder for the IXTEVIO logo to load.
        If File.Exists("\NandFlash\ac\logoIXTEVIO.bmp") Then
            gBmpIXTEVIOLogo = CType(ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp"), Bitmap)
        End If

        'printheader
        res = app_IniGetVal(GINIKEY.PRINTHEADER)

        'backcolor
        res = app_IniGetVal(GINIKEY.BACKGROUND)
        gColBackground = SystemColors.Control

        ' The ValDef passed here is used only if splitting the stored text throws. An empty or
        ' malformed value simply keeps the hard-coded default.
        b = StringRGB2Color(res, gauIni(GINIKEY.BACKGROUND).ValDef, col)
        If b Then
            gColBackground = col
        End If

        'VALUESBACKCOLOR
        res = app_IniGetVal(GINIKEY.VALUESBACKCOLOR)
        gColBackValuesUdm = Color.Black

        b = StringRGB2Color(res, gauIni(GINIKEY.VALUESBACKCOLOR).ValDef, col)
        If b Then
            gColBackValuesUdm = col
        End If

        'VALUESFORECOLOR
        res = app_IniGetVal(GINIKEY.VALUESFORECOLOR)
        gColForeValuesUdm = Color.White

        b = StringRGB2Color(res, gauIni(GINIKEY.VALUESFORECOLOR).ValDef, col)
        If b Then
            gColForeValuesUdm = col
        End If

        'MENU FORE COLOR
        res = app_IniGetVal(GINIKEY.MENUFORECOLOR)
        gColForeMenu = Color.Blue
        b = StringRGB2Color(res, gauIni(GINIKEY.MENUFORECOLOR).ValDef, col)
        If b Then
            gColForeMenu = col
        End If

        'Pulsanti
        'BUTTONBACKCOLOR
        res = app_IniGetVal(GINIKEY.BUTTONBACKCOLOR)
        gColBackButton = gcolApplication
        b = StringRGB2Color(res, gauIni(GINIKEY.BUTTONBACKCOLOR).ValDef, col)
        If b Then
            gColBackButton = col
        End If

    End Sub
    ''' <summary>
    ''' Returns True and sets col only when there are exactly three numeric parts: "10,20,30" gives
    ''' the colour (10, 20, 30), while "10,20" returns False and leaves col untouched. A part above
    ''' 255 makes CByte throw an OverflowException, which is not caught here.
    ''' </summary>
    Private Function StringRGB2Color(ByVal strcol As String, ByVal strcoldefault As String, ByRef col As Color) As Boolean
        Dim b As Boolean = False
        Dim acol() As String
        Try
            acol = strcol.Split(","c)
        Catch ex As Exception
            acol = strcoldefault.Split(","c)
        End Try
        If acol.Length = 3 Then
            If app_IsNumericString(acol(0)) And app_IsNumericString(acol(1)) And app_IsNumericString(acol(2)) Then
                Dim r As Byte, g As Byte, bl As Byte
                r = CByte(acol(0))
                g = CByte(acol(1))
                bl = CByte(acol(2))
                col = Color.FromArgb(r, g, bl)
                b = True
            End If
        End If
        Return b
    End Function
    'gestione database personale

    Public Function app_DBpInsertRecord(ByVal strRecord As String) As Integer
        Dim atemp() As String = Nothing
        Dim apersonale() As String = Nothing
        app_DBpInsertRecord = -1 'Db update error
        Dim fLes As String = App.strPath & NF_DBPERSONAL
        Dim i As Integer
        Dim iter As Integer = 0
        Dim newstr As String
        Dim intLc As Integer = -1

        ' A new file gets header "0;serial" and first record "0;record", so the first record
        ' shares id 0 with the counter.
        If Not File.Exists(fLes) Then
            'Creo il file e aggiorno intestazione e record used = 1
            'Aggiungi riga di intestazione con prossimo indice di lista
            newstr = iter & ";" & gstrSerialNumber_display
            intLc += 1
            ReDim Preserve apersonale(intLc)
            apersonale(intLc) = newstr
            newstr = iter & ";" & strRecord
            intLc += 1
            ReDim Preserve apersonale(intLc)
            apersonale(intLc) = newstr
            app_DBpInsertRecord = 0
        Else
            i = -1
            Dim srw As StreamReader
            srw = File.OpenText(fLes)
            Try
                newstr = srw.ReadLine
            Catch ex As Exception
                MessageBox.Show("app_DBpInsertRecord() Error " & Err.Number & vbCrLf & Err.Description)
                Exit Function
            End Try


            atemp = newstr.Split(";"c)
            ' A header "4;serial" becomes "5;serial", and the new line is "5;record". A
            ' non-numeric counter shows a message and returns -1 without writing.
            If app_IsNumericString(atemp(0)) Then
                iter = CType(atemp(0), Integer)
                iter += 1
            Else
                srw.Close()
                MessageBox.Show("app_DBpInsertRecord() Error idx")
                Exit Function
            End If

            'Aggiungi riga di intestazione con prossimo indice di lista
            newstr = iter & ";" & gstrSerialNumber_display
            intLc += 1
            ReDim Preserve apersonale(intLc)
            apersonale(intLc) = newstr

            'Rileggi la memory card line by line and update 
            Do While srw.Peek() >= 0
                i += 1
                newstr = srw.ReadLine
                intLc += 1
                ReDim Preserve apersonale(intLc)
                apersonale(intLc) = newstr
            Loop

            srw.Close()
            newstr = iter & ";" & strRecord
            intLc += 1
            ReDim Preserve apersonale(intLc)
            apersonale(intLc) = newstr
            app_DBpInsertRecord = 1

        End If

        'Cancello il file, ora tutto è in buffer
        File.Delete(fLes)

        'Ricrea il file con informazione aggiornata nel buffer
        Dim swr As StreamWriter
        'Write a new file.
        swr = File.CreateText(fLes)
        For i = 0 To apersonale.Length - 1
            swr.WriteLine(apersonale(i))
        Next
        swr.Close()

    End Function

    ''' <summary>
    ''' Returns the index of the last record: -1 means a missing file or no records, and one record
    ''' returns 0. The header line is skipped. astr is resized to the record count, and is left as
    ''' it was when there are no records.
    ''' </summary>
    Public Function app_DBpGetRecords(ByRef astr() As String) As Integer
        app_DBpGetRecords = -1
        Dim fLes As String = App.strPath & NF_DBPERSONAL

        If Not File.Exists(fLes) Then
            'Non c'è ancora l'intestazione, è come prendere 0 records
            Exit Function
        End If

        Dim i As Integer = -1
        Dim iter As Integer
        Dim srw As StreamReader = File.OpenText(fLes)

        iter = -1
        Do While srw.Peek() >= 0
            i += 1
            Dim newstr As String = srw.ReadLine
            If i > 0 Then
                iter += 1
                ReDim Preserve astr(iter)
                astr(iter) = newstr

            End If
        Loop
        srw.Close()
        app_DBpGetRecords = iter
    End Function

    ''' <summary>
    ''' Drops every record whose id equals idx and keeps the header. The header counter is not
    ''' lowered, so ids are not reused. Returns 1 when something was removed, 0 when no id matched
    ''' (file untouched) and -1 when the file is missing. Lines whose id is not numeric are left out
    ''' of the rewritten file.
    ''' </summary>
    Public Function app_DBpDeleteRecord(ByVal idx As Integer) As Integer
        Dim atemp() As String = Nothing
        Dim apersonale() As String = Nothing
        app_DBpDeleteRecord = -1 'Db update error
        Dim fLes As String = App.strPath & NF_DBPERSONAL

        If Not File.Exists(fLes) Then
            Exit Function
        End If


        Dim i As Integer = -1
        Dim intLc As Integer = -1
        Dim tt As Integer
        Dim newstr As String
        Dim srw As StreamReader = File.OpenText(fLes)
        Dim found As Boolean = False
        'Rileggi la memory card line by line and update 
        While srw.Peek() >= 0
            i += 1
            newstr = srw.ReadLine
            If i > 0 Then
                atemp = newstr.Split(";"c)
                If app_IsNumericString(atemp(0)) Then
                    tt = CType(atemp(0), Integer)
                    If tt = idx Then
                        found = True
                    Else
                        intLc += 1
                        ReDim Preserve apersonale(intLc)
                        apersonale(intLc) = newstr
                    End If
                End If
            Else
                intLc += 1
                ReDim Preserve apersonale(intLc)
                apersonale(intLc) = newstr
            End If
        End While

        srw.Close()
        app_DBpDeleteRecord = 0

        If found Then

            File.Delete(fLes)
            'Ricrea il file con informazione aggiornata nel buffer
            Dim swr As StreamWriter
            'Write a new file.
            swr = File.CreateText(fLes)
            For i = 0 To apersonale.Length - 1
                swr.WriteLine(apersonale(i))
            Next
            swr.Close()
            app_DBpDeleteRecord = 1
        End If

    End Function


    ''' <summary>
    ''' strExt is a search pattern such as "*.txt". Directory.GetFiles throws if the folder does not
    ''' exist.
    ''' </summary>
    Public Function app_ExistFiles(ByVal strPath As String, ByVal strExt As String) As Boolean
        Dim Files() As String
        Dim res As Boolean
        Files = Directory.GetFiles(strPath, strExt)
        res = IIf(Files.Length > 0, True, False)
        app_ExistFiles = res
    End Function

    ''' <summary>
    ''' Sums the character codes of the file text read without line breaks, so the line-ending style
    ''' does not change the result: "AB" gives 65 + 66 = 131. Returns -1 when the file is missing
    ''' and 0 for an empty file.
    ''' </summary>
    Public Function app_FileChksum(ByVal strPath As String) As Integer
        app_FileChksum = -1
        If File.Exists(strPath) Then
            Dim i, w As Integer
            Dim s As String = app_ReadTextFile(strPath, False)
            w = 0
            For i = 0 To s.Length - 1
                w += Asc(Mid(s, i + 1, 1))
            Next
            app_FileChksum = w
        End If
    End Function

#End Region

#Region " GESTIONE FILE "

    ''' <summary>
    ''' Returns the serial number unchanged, so the subscription check compares the stored value
    ''' with the serial text itself.
    ''' </summary>
    Public Function app_GetCodeSubscription(ByVal strSN As String) As String
        app_GetCodeSubscription = strSN
    End Function

    ''' <summary>
    ''' Deletes the INI under App.strPath. Values already cached in gauIni stay in memory.
    ''' </summary>
    Public Sub app_SetShipMode()
        File.Delete(App.strPath & NF_INI)
        gintProductionTest = 0
        gblnProductionTestOnBoot = False
        gblnShipMode = True
    End Sub

    ''' <summary>
    ''' The file holds a name followed by a version in its last word. "Full Package 3.12" returns
    ''' "Full Package" with major 3 and minor 12, and a third part such as ".7" is ignored. A single
    ''' word is returned unchanged with both numbers at -1. A missing file returns "" with -1 and
    ''' -1.
    ''' </summary>
    Public Function app_GetProductVersion(ByRef major As Integer, ByRef minor As Integer) As String
        Dim res As String = ""
        Dim tarr() As String
        Dim i, l As Integer

        major = -1
        minor = -1

        If File.Exists(App.strPath & NF_PRODUCTVERSION) Then
            res = app_ReadTextFile(App.strPath & NF_PRODUCTVERSION, False)
            tarr = res.Split(" "c)
            l = tarr.Length
            If l > 1 Then
                res = ""
                For i = 0 To l - 2
                    res &= " " & tarr(i)
                Next
                res = res.TrimEnd
                Dim s As String
                s = tarr(l - 1)
                tarr = s.Split("."c)
                If tarr.Length > 1 Then
                    If app_IsNumericString(tarr(0)) Then major = CType(tarr(0), Integer)
                    If app_IsNumericString(tarr(1)) Then minor = CType(tarr(1), Integer)
                End If
            End If

        End If
        app_GetProductVersion = res.Trim
    End Function

    ''' <summary>
    ''' Takes the second line of the file and drops its first character, the LF left over from
    ''' splitting on CR. It then splits that line on '/' and joins the three parts last first. The
    ''' parts are joined as written, without padding, and Val turns the result into a number. A file
    ''' with fewer than two lines, or a second line with fewer than three parts, makes the indexing
    ''' throw to the caller.
    ''' </summary>
    Public Function app_GetOSTime(ByRef lngDate As Long) As Boolean
        If File.Exists(NF_OSTIMESTAMP) Then
            Dim res As String = app_ReadTextFile(NF_OSTIMESTAMP, True)
            Dim l As Integer
            Dim tArr() As String = res.Split(vbCr)
            l = tArr.Length
            If l >= 0 Then
                Dim t() As String = Mid(tArr(1), 2).Split("/"c) '11/1/2008
                lngDate = CLng(Val(t(2) & t(1) & t(0)))

                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes spaces next to parentheses and collapses runs of spaces. It then splits at the space
    ''' nearest the middle, checking at or after the middle before each step back. For "ab cd ef" (8
    ''' characters) the middle is 4. Positions 4 and 5 hold letters and position 3 holds the space,
    ''' so the result is "ab" and "cd ef". Text with no space raises an exception from Mid.
    ''' </summary>
    Public Function app_DividiStringaAMeta(ByVal strOrig As String) As String()
        Dim idx As Short = 0
        Dim meta As Short
        Dim pos As Short
        Dim delta As Short = 0
        pos = 0

        strOrig = strOrig.Replace(" )", ")")
        strOrig = strOrig.Replace(") ", ")")
        strOrig = strOrig.Replace("( ", "(")
        strOrig = strOrig.Replace(" (", "(")
        strOrig = strOrig.Replace("    ", " ")
        strOrig = strOrig.Replace("   ", " ")
        strOrig = strOrig.Replace("  ", " ")

        meta = CShort(strOrig.Length / 2)
        Dim res(1) As String

        For idx = meta To CShort(strOrig.Length)
            Dim strDopo As String = Mid(strOrig, idx, 1)
            If strDopo = " " Then
                pos = idx
                Exit For
            End If
            Dim strPrima As String = Mid(strOrig, meta - delta, 1)
            If strPrima = " " Then
                pos = meta - delta
                Exit For
            End If
            delta += 1
        Next

        res(0) = Mid(strOrig, 1, pos - 1)
        res(1) = Mid(strOrig, pos + 1, strOrig.Length)
        Return res
    End Function

    ''' <summary>
    ''' Same clean-up as app_DividiStringaAMeta, without the split: "f ( x )" becomes "f(x)".
    ''' </summary>
    Public Function app_TogliSpazi(ByVal strOrig As String) As String
        strOrig = strOrig.Replace(" )", ")")
        strOrig = strOrig.Replace(") ", ")")
        strOrig = strOrig.Replace("( ", "(")
        strOrig = strOrig.Replace(" (", "(")
        strOrig = strOrig.Replace("    ", " ")
        strOrig = strOrig.Replace("   ", " ")
        strOrig = strOrig.Replace("  ", " ")
        Return strOrig
    End Function
#End Region

#End Region

#Region " RETE "

    ''' <summary>
    ''' Reads five keys from the PELVEBEXInformation section. A missing file leaves the array as it
    ''' was, and a missing key stores "".
    ''' </summary>
    Public Sub app_LoadPelveBexSettings()
        If File.Exists(NF_PELVEBEX) Then
            gstrPelveBexConfig(GIDCOWOCONFIG.STATUS) = app_ReadIni(NF_PELVEBEX, "PELVEBEXInformation", "LAST_CONNECTION_STATUS")
            gstrPelveBexConfig(GIDCOWOCONFIG.IP) = app_ReadIni(NF_PELVEBEX, "PELVEBEXInformation", "Ip")
            gstrPelveBexConfig(GIDCOWOCONFIG.PORT) = app_ReadIni(NF_PELVEBEX, "PELVEBEXInformation", "TCPPort")
            gstrPelveBexConfig(GIDCOWOCONFIG.USER) = app_ReadIni(NF_PELVEBEX, "PELVEBEXInformation", "User")
            gstrPelveBexConfig(GIDCOWOCONFIG.PASSWD) = app_ReadIni(NF_PELVEBEX, "PELVEBEXInformation", "Password")
        End If
    End Sub

    Public Sub app_SavePelveBexSettings(ByVal settings() As String)
        ' app_WriteIni only replaces existing keys, so PELVEBEX.cfg must already contain them.
        ' settings indices 0 to 3 follow GIDCOWOCONFIG IP, PORT, USER, PASSWD.
        ' LAST_CONNECTION_STATUS is not written here.
        app_IniWriteGeneral2(NF_PELVEBEX, "PELVEBEXInformation", "Ip", settings(0))
        app_IniWriteGeneral2(NF_PELVEBEX, "PELVEBEXInformation", "TCPPort", settings(1))
        app_IniWriteGeneral2(NF_PELVEBEX, "PELVEBEXInformation", "User", settings(2))
        app_IniWriteGeneral2(NF_PELVEBEX, "PELVEBEXInformation", "Password", settings(3))
    End Sub

    ''' <summary>
    ''' The address type comes from section TYPE and the three addresses from section IPInformation.
    ''' </summary>
    Public Sub app_LoadNetworkSetting()
        If File.Exists(NF_NETWORK) Then
            gstrLanConfig(GIDLANCONFIG.TYPE) = app_ReadIni(NF_NETWORK, "TYPE", "AddressType")
            gstrLanConfig(GIDLANCONFIG.IP) = app_ReadIni(NF_NETWORK, "IPInformation", "Ip")
            gstrLanConfig(GIDLANCONFIG.SUBNET) = app_ReadIni(NF_NETWORK, "IPInformation", "Subnet")
            gstrLanConfig(GIDLANCONFIG.GATEWAY) = app_ReadIni(NF_NETWORK, "IPInformation", "Gateway")
        End If
    End Sub

    ''' <summary>
    ''' Each app_WriteIni call rewrites the whole file, so saving the four values rewrites it four
    ''' times.
    ''' </summary>
    Public Sub app_SaveNetworkSetting()
        If File.Exists(NF_NETWORK) Then
            app_WriteIni(NF_NETWORK, "TYPE", "AddressType", gstrLanConfig(GIDLANCONFIG.TYPE))
            app_WriteIni(NF_NETWORK, "IPInformation", "Ip", gstrLanConfig(GIDLANCONFIG.IP))
            app_WriteIni(NF_NETWORK, "IPInformation", "Subnet", gstrLanConfig(GIDLANCONFIG.SUBNET))
            app_WriteIni(NF_NETWORK, "IPInformation", "Gateway", gstrLanConfig(GIDLANCONFIG.GATEWAY))
        End If
    End Sub

    ''' <summary>
    ''' Reloads gstrLanConfig from FEC1.cfg first, so the registry receives the saved file, not
    ''' unsaved edits; app_SaveNetworkSetting has to run first to apply new values. Only the exact
    ''' text "DHCP" selects DHCP. Any other type writes a static address and clears WINS and DNS.
    ''' Without the registry key nothing is written and the adapter is not rebound.
    ''' </summary>
    Public Sub app_ChangeNetworkSetting()
        Dim key As RegistryKey

        app_LoadNetworkSetting()
        key = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp", True)
        If key IsNot Nothing Then
            If gstrLanConfig(GIDLANCONFIG.TYPE) = "DHCP" Then
                key.SetValue("EnableDHCP", "1", RegistryValueKind.DWord)
            Else
                key.SetValue("EnableDHCP", "0", RegistryValueKind.DWord)
                key.SetValue("WINS", "")
                key.SetValue("DNS", "")
                key.SetValue("DefaultGateway", gstrLanConfig(GIDLANCONFIG.GATEWAY))
                key.SetValue("Subnetmask", gstrLanConfig(GIDLANCONFIG.SUBNET))
                key.SetValue("IpAddress", gstrLanConfig(GIDLANCONFIG.IP))
            End If
            key.Flush()
            key.Close()
            app_Renew_Network()
        End If
    End Sub

    ''' <summary>
    ''' Opens the NDS0: device for read and write and asks it to rebind adapter FEC1.
    ''' app_ChangeNetworkSetting calls this after its registry writes. The input size counts two
    ''' bytes per character plus a terminator, so "FEC1" gives (4 + 1) * 2 = 10. Exceptions from the
    ''' call are swallowed, and the handle is closed either way.
    ''' </summary>
    Public Sub app_Renew_Network()
        Dim bytesReturned As Integer = 0
        Dim hDevice As IntPtr
        Dim outBuffer() As Byte
        Dim adapterName As String = "FEC1"
        outBuffer = Nothing

        hDevice = CType(CreateFile("NDS0:", &HC0000000, 0, 0, OPEN_EXISTING, 0, 0), IntPtr)
        Try
            DeviceIoControl(CInt(hDevice), IOCTL_NDIS_REBIND_ADAPTER, adapterName, (adapterName.Length + 1) * 2, outBuffer, 0, bytesReturned, CInt(IntPtr.Zero))
        Catch ex As Exception
        End Try
        CloseHandle(hDevice)
    End Sub

    ''' <summary>
    ''' Needs the stored Btaddress to be exactly 12 characters after NULs and spaces are removed,
    ''' and not "0"; otherwise it returns False and does nothing. The address is read as a hex
    ''' number through the "&amp;H" prefix, the link is dropped and the association's ServiceId is
    ''' overwritten. Returns True only when BT_STOPINQUIRY returns 0. Unlike BlueTooh_Disable, it
    ''' keeps the stored address and the boot setting.
    ''' </summary>
    Public Function BlueTooh_Disconnect() As Boolean
        Dim res As Boolean
        Dim key As RegistryKey
        Dim strAddress As String

        res = False
        strAddress = io_IniGetValueString(NF_INI, "APPLICATION", "Btaddress")
        strAddress = strAddress.Replace(vbNullChar, "")
        strAddress = strAddress.Replace(" ", "")
        If strAddress <> "0" AndAlso strAddress.Length = 12 Then
            Dim strHex As String = "&H" & strAddress
            ' Twelve hex digits fit in a Long, and CULng then turns the value into the unsigned
            ' form that BT_DISCONNECT takes.
            BT_DISCONNECT(CULng(CLng(strHex)))
            gblnBTEnabled = False
            If BT_STOPINQUIRY() = 0 Then
                res = True
            End If
            key = Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Associations\" & strAddress, True)
            If key IsNot Nothing Then
                key.SetValue("ServiceId", "{00000000-0000-0000-0000-000000000000}")
                key.Flush()
                key.Close()
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' First turns off PAN activation at boot, then disconnects as BlueTooh_Disconnect does. It
    ''' also writes "0" as the stored address, so later calls skip the disconnect part until a new
    ''' address is stored.
    ''' </summary>
    Public Sub BlueTooh_Disable()
        Dim key As RegistryKey
        Dim strAddress As String

        key = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Bluetooth\pan", True)
        If key IsNot Nothing Then
            key.SetValue("ActivateOnBoot", "0", RegistryValueKind.DWord)
            key.Flush()
            key.Close()
        End If

        strAddress = io_IniGetValueString(NF_INI, "APPLICATION", "Btaddress")
        strAddress = strAddress.Replace(vbNullChar, "")
        strAddress = strAddress.Replace(" ", "")
        If strAddress <> "0" AndAlso strAddress.Length = 12 Then
            Dim strHex As String = "&H" & strAddress
            BT_DISCONNECT(CULng(CLng(strHex)))
            gblnBTEnabled = False
            BT_STOPINQUIRY()
            io_IniWriteValueString(NF_INI, "APPLICATION", "Btaddress", "0")
            key = Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Associations\" & strAddress, True)
            If key IsNot Nothing Then
                key.SetValue("ServiceId", "{00000000-0000-0000-0000-000000000000}")
                key.Flush()
                key.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports a connection when the first DHCP address recorded for BTPAN1 is among this host's
    ''' addresses. A missing key or an empty value gives False.
    ''' </summary>
    Public Function app_Bluetooth_IsConnected() As Boolean
        Dim res As Boolean
        Dim i As Integer
        Dim key As RegistryKey

        res = False
        key = Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Parms\TCPIP\", True)
        If key IsNot Nothing Then
            Dim found As Boolean = False
            Dim dhcpAddress As Array = DirectCast(key.GetValue("DhcpIPAddress"), Array)
            If dhcpAddress IsNot Nothing AndAlso dhcpAddress.Length > 0 Then
                Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
                For i = 0 To host.AddressList.Length - 1
                    Dim strIp As String = host.AddressList(i).ToString()
                    If strIp = DirectCast(dhcpAddress.GetValue(0), String) Then
                        found = True
                        Exit For
                    End If
                Next
            End If
            key.Close()
            If found Then
                res = True
            End If
        End If
        Return res
    End Function

#End Region

    ''' <summary>
    ''' The message is "TODXP_MESSAGE;" followed by the title and the phase, each followed by a
    ''' semicolon.
    ''' </summary>
    Public Sub app_SendIXTEVIOMessageToServerApp(Optional ByVal ForcedSend As Boolean = False)
        'mandare questo evento se il task e ixtevio oppure se ho una richiesta da ac788lib
        If gblnIXTEVIOTask Or ForcedSend Then
            ce_SendEventDataIXTEVIO(String.Concat(New String() {"TODXP_MESSAGE;", gstrTitleProcedure, ";", gstrPhaseProcedure, ";"}))
        End If
    End Sub

#Region "Stampa"

    ''' <summary>
    ''' Picks a printer file and a code page number from the current language, shows a wait box and
    ''' programs the printer from NP_NANDFLASH_AC. Returns the prn_Program result, where 0 is
    ''' reported as success and any other value as an error. Returns -1 when the file is missing or
    ''' an exception occurs. The keyboard is disabled throughout and re-enabled in Finally on every
    ''' path.
    ''' </summary>
    Public Function app_VerifyAndProgramPrinter() As Integer
        Dim res As Integer
        Dim strName As String

        Try
            res = -1

            'Setto il codepage standard per l'inglese per il messaggio di attesa
            strName = "PLUS_CP1252.PSW"

            gblnKeyboardDisabled = True


            '_________________________________________________________Determinazione del valore del codepage per la programmazione della stampante

            Select Case gidLngg
                ' gCodePage is set even when the matching file turns out to be missing.
                Case LNGG.BG, LNGG.RU 'RUSSIAN
                    strName = "PLUS_CP1251.PSW"
                    gCodePage = 46

                Case LNGG.TK 'TURKISH
                    strName = "PLUS_CP1254.PSW"
                    gCodePage = 48

                Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO 'CENTRAL EUROPEAN
                    strName = "PLUS_CP1250.PSW"
                    gCodePage = 45

                Case LNGG.GR
                    strName = "PLUS_CP1253.PSW"
                    gCodePage = 47

                Case Else
                    strName = "PLUS_CP1252.PSW"
                    gCodePage = &H10

            End Select
            If File.Exists(NP_NANDFLASH_AC & strName) Then
                app_MsgBox(True, MSGBOXTYP.WAIT, lng_Gets(IDS.Attendere_prego) & vbLf & lng_Gets(IDS.Language_Printer_Programming) & vbLf & "(" & lng_Gets(IDS.approx) & " 40 " & lng_Gets(IDS.sec) & ")", -1, False, "")
                Application.DoEvents()
                io_IoUtility(IOUTILITY.START_PROGRESSBAR, "", -1, -1, -1)
                Application.DoEvents()

                res = prn_Program(NP_NANDFLASH_AC & strName)

                ' The wait box is closed only if it is still showing, before the result box
                ' replaces it.
                If gblnMsgBoxView Then
                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                End If
                Application.DoEvents()
                If res Then
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.Errore) & " : " & res, 3000, False, "")
                Else
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.successfully), 3000, False, "")
                End If
            Else
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.Printer_file_not_found_for_selected_language), 3000, False, "")
            End If

        Catch ex As Exception
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.non_eseguito), 3000, False, "")
            gblnKeyboardDisabled = False
            res = -1
        Finally
            gblnKeyboardDisabled = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Uses the same language-to-code-page table as app_VerifyAndProgramPrinter but sends only the
    ''' number, with no file. Returns the printer library's result.
    ''' </summary>
    Public Function app_VerifyAndProgramPrinter_mPLUS2() As Integer

        Select Case gidLngg
            Case LNGG.BG, LNGG.RU 'RUSSIAN
                gCodePage = 46

            Case LNGG.TK 'TURKISH
                gCodePage = 48

            Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO 'CENTRAL EUROPEAN
                gCodePage = 45

            Case LNGG.GR
                gCodePage = 47

            Case Else
                gCodePage = &H10

        End Select
        Dim res As Integer = eacPrnSelectPrinterCodePage(gCodePage)
        Return res


    End Function


    Public Sub app_WriteInfoUnitFile()
        Dim i, l As Integer
        'Scrivo nel file unitinfo.txt SerialNumber OsVersion CPU ProductVersion

        Dim t As String
        Dim item() As String

        If File.Exists("\Server\unitinfo.txt") Then
            File.Delete("\Server\unitinfo.txt")
        Else
            If Not Directory.Exists("\Server\") Then
                Directory.CreateDirectory("\Server\")
            End If
        End If

        Dim writer As StreamWriter = File.CreateText("\Server\unitinfo.txt")

        writer.WriteLine(gstrSerialNumber)
        Dim cRes As String

        If File.Exists(NF_OSTIMESTAMP) Then
            item = Nothing
            cRes = ""
            ' The OS file's lines are trimmed of trailing spaces and joined with single spaces. A
            ' missing file writes OSVERSIONERROR instead.
            l = app_ReadTextFileInLines(NF_OSTIMESTAMP, item)
            If l > 0 Then
                For i = 0 To l - 1
                    cRes = cRes & item(i).TrimEnd(" "c) & " "
                Next
                cRes = cRes.TrimEnd(" "c)
            End If

            writer.WriteLine(cRes)
        Else
            writer.WriteLine("OSVERSIONERROR")
        End If


        t = ""
        Dim h As Integer
        h = io_IoUtility(IOUTILITY.GW_GETINFOCPU, t, 1, 1, 1)

        ' The CPU line is whatever t holds after io_IoUtility returns.
        writer.WriteLine(t)

        Dim major As Integer
        Dim minor As Integer
        cRes = ""
        cRes = app_GetProductVersion(major, minor)
        ' The version suffix is added only when both numbers were parsed, so "Full Package"
        ' becomes "Full Package 3.12".
        If major > -1 And minor > -1 Then cRes &= " " & major & "." & minor

        writer.WriteLine(cRes)

        writer.Close()
    End Sub
#End Region

#Region "IXTEVIO MODE"


    '</START_TEST>
    Public Sub app_GetTaskIXTEVIODetails(ByRef customer_Name As String, ByRef auto_Make As String, ByRef auto_Model As String, ByRef auto_Plate As String, ByRef auto_Odometer As String, ByRef auto_VIN As String)
        ' Fills the six outputs, in order, from the first six lines of the details file: customer,
        ' make, model, plate, odometer and VIN. A missing file leaves them unchanged. A file with
        ' fewer than six lines, or with none, makes the indexing throw; outputs already set keep
        ' their new values and an alarm is shown.
        Try
            'Read the Details file from the server
            If File.Exists("\Server\TaskIXTEVIODetails.txt") Then
                Dim lines() As String = Nothing
                Dim l As Integer = app_ReadTextFileInLines("\Server\TaskIXTEVIODetails.txt", lines)

                customer_Name = IIf(lines(0) IsNot Nothing, lines(0), "")
                auto_Make = IIf(lines(1) IsNot Nothing, lines(1), "")
                auto_Model = IIf(lines(2) IsNot Nothing, lines(2), "")
                auto_Plate = IIf(lines(3) IsNot Nothing, lines(3), "")
                auto_Odometer = IIf(lines(4) IsNot Nothing, lines(4), "")
                auto_VIN = IIf(lines(5) IsNot Nothing, lines(5), "")
            End If

        Catch ex As Exception
            app_MsgBox(True, MSGBOXTYP.ALARM, "IXTEVIO Details file reading error", 5000, False, "")
        End Try
    End Sub

    Public Sub app_IXTEVIOObject_WriteResultDataFile(ByVal pagina As modApp.PAG)
        ' Lays out RESULTS with a RESULTSHEADER (country, customer, vehicle, workshop) and a
        ' RESULT. The RESULT holds the equipment header, a refrigerant section and the sections of
        ' the finished operation. Pages other than RECUPERO, VUOTO, CARICA, AUTOMATICA and
        ' FLUSHING get only the refrigerant section. Refrigerant is in kg with three decimals. Oil
        ' and dye are given in m3 (the ml value divided by 1,000,000) plus the ml value as a
        ' second DISP value, so 150 ml gives "0.000150" and "150".
        Dim XmlResultDoc As New XmlDocument()
        ' The document is built in memory and written to ResultIXTEVIO.xml, replacing any earlier
        ' file. Any exception shows a message box instead of propagating.
        Try
            Dim Declaration As XmlDeclaration = XmlResultDoc.CreateXmlDeclaration("1.0", "UTF-8", String.Empty)
            XmlResultDoc.AppendChild(Declaration)
            XmlResultDoc.AppendChild(XmlResultDoc.CreateComment("DOCTYPE RESULTS SYSTEM ""awnres.dtd"""))

            Dim xResults As XmlElement = XmlResultDoc.CreateElement("RESULTS")
            xResults.Attributes.Append(XmlResultDoc.CreateAttribute("VERSION"))
            xResults.Attributes("VERSION").Value = "5.0"

            Dim xResultsRoot As XmlNode = XmlResultDoc.AppendChild(xResults)

            'header
            Dim xResultsHeader As XmlNode = xResultsRoot.AppendChild(XmlResultDoc.CreateElement("RESULTSHEADER"))

            Dim xTmpElement As XmlNode = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("COUNTRY"))
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("REGULATION")).InnerText = "GERMAN"
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("LANGUAGE")).InnerText = gidLngg.ToString.ToUpper

            xTmpElement = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("CUSTOMER"))
            xTmpElement.AppendChild(XmlResultDoc.CreateComment("customer information"))
            ' gastrCliente holds name, make, model, plate and odometer at indices 0 to 4.
            ' app_AggiornaReport uses indices 1 to 4 in the same way.
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("NAME")).InnerText = gastrCliente(0)

            xTmpElement = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("VEHICLE"))
            Dim xvehinfo As XmlNode = xTmpElement.AppendChild(XmlResultDoc.CreateElement("IDENT"))
            xvehinfo.AppendChild(XmlResultDoc.CreateComment("vehicle ident information"))
            'Informazioni sul veicolo
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("REGISTRATION")).InnerText = gastrCliente(3)
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = gastrCliente(1)
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = gastrCliente(2)

            xvehinfo = xTmpElement.AppendChild(XmlResultDoc.CreateElement("DATA"))
            xvehinfo.AppendChild(XmlResultDoc.CreateComment("vehicle data"))
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("ODOMETER")).InnerText = gastrCliente(4)

            xTmpElement = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("WORKSHOP"))
            xTmpElement.AppendChild(XmlResultDoc.CreateComment("workshop information"))
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("NAME")).InnerText = gastrGarage(0)
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("ADDRESS")).InnerText = gastrGarage(1)
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("CITY")).InnerText = gastrGarage(2)
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("TEL")).InnerText = gastrGarage(3)
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("FAX")).InnerText = gastrGarage(4)

            'result
            Dim XnodeResult As XmlNode = xResults.AppendChild(XmlResultDoc.CreateElement("RESULT"))
            XnodeResult.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
            XnodeResult.Attributes("OBJECT").Value = "AIRCONDITION"
            XnodeResult.Attributes.Append(XmlResultDoc.CreateAttribute("METHOD"))
            XnodeResult.Attributes("METHOD").Value = "DETAILED"
            XnodeResult.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = lng_Gets(IDS.AC_Service)

            xTmpElement = XnodeResult.AppendChild(XmlResultDoc.CreateElement("HEADER"))
            xvehinfo = XmlAdd_EQUIPMENT(XmlResultDoc, xTmpElement, "AIRCONDITION", lng_Gets(IDS.AC_Service_Station))
            ' Reads the cached BRAND value directly, so it depends on app_ReadIniValues having
            ' loaded it. An empty brand falls back to a fixed maker name.
            Dim manuf As String = gauIni(GINIKEY.BRAND).Val
            If manuf = "" Then manuf = "IXDALIN Automotive Service Solutions"
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = manuf
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = gstrRelApp
            Dim major As Integer, minor As Integer
            modApp.app_GetProductVersion(major, minor)
            ' Without the version file both numbers are -1, and the text is "-1.-1".
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("VERSION")).InnerText = major & "." & minor
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("START_TEST")).InnerText = IXTEVIORunningService.ora_inizio_test
            xTmpElement.AppendChild(XmlResultDoc.CreateElement("END_TEST")).InnerText = IXTEVIORunningService.ora_fine_test

            Dim xSectAirSysRefr As XmlNode = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "REFRIGERANT", lng_Gets(IDS.Refrigerante))
            ' gblnRefrigerantType chooses which of two refrigerant names is written, with SOURCE
            ' HAND.
            If gblnRefrigerantType Then
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT_ID", lng_Gets(IDS.Refrigerante), "HFO-1234yf", Nothing, "HAND")
            Else
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT_ID", lng_Gets(IDS.Refrigerante), "R134a", Nothing, "HAND")
            End If


            Dim xRefrSummary As XmlNode
            xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
            ' Summary results use "1". The leak test writes "1" when it passed and "2" when it
            ' failed.
            XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.AC_Refrigerant_Result), "", "1")

            Select Case pagina
                Case PAG.RECUPERO
                    'RECUPERO
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "RECOVERY", lng_Gets(IDS.Recupero))
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_recovered), String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato), Nothing, Nothing, "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", lng_Gets(IDS.Olio_scaricato), _
                                   String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), Nothing, Nothing, "m3", Nothing, Nothing, Nothing, _
                                   Nothing, Nothing, Nothing, String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")

                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "RECOVERY", lng_Gets(IDS.Esito_recupero), "", "1")

                Case PAG.VUOTO
                    'VUOTO
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "VACUUM", lng_Gets(IDS.Vuoto))
                    ' The vacuum time in minutes is written as hh:mm:00 and again in seconds: 20
                    ' minutes gives "00:20:00" and "1200".
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "TIME", lng_Gets(IDS.Vacuum_Run_Time), _
                                   app_FormatXMLTime(wVacuum.gsngTempoVuoto), Nothing, Nothing, "TIME", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                                     CStr(CInt(wVacuum.gsngTempoVuoto) * 60), "DISP", "s")
                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "VACUUM", lng_Gets(IDS.Esito_vuoto), "", "1")
                    ' A LEAKTEST section is added only when the vacuum page ran the leak test.
                    If wVacuum.gblnExecLeakTest Then
                        xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "LEAKTEST", lng_Gets(IDS.Test_tenuta))
                        If wVacuum.gblnEsitoLeakTest Then
                            XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "1")
                        Else
                            XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "2")
                        End If
                    End If

                Case PAG.CARICA
                    'CARICA
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "CHARGE", lng_Gets(IDS.Carica))
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato), Nothing, Nothing, "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", lng_Gets(IDS.Olio_caricato), String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), Nothing, Nothing, "m3", _
                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "CONTRAST_MEDIUM", lng_Gets(IDS.Tracciante), String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), Nothing, Nothing, "m3", _
                        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "CHARGE", lng_Gets(IDS.Esito_carica), "", "1")
                Case PAG.AUTOMATICA
                    'RECUPERO
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "RECOVERY", lng_Gets(IDS.Recupero))
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_recovered), String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato), Nothing, Nothing, "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", lng_Gets(IDS.Olio_scaricato), String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), Nothing, Nothing, "m3", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")

                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "RECOVERY", lng_Gets(IDS.Esito_recupero), "", "1")
                    'VUOTO
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "VACUUM", lng_Gets(IDS.Vuoto))
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "TIME", lng_Gets(IDS.Tempo_di_vuoto), _
                                app_FormatXMLTime(wVacuum.gsngTempoVuoto), Nothing, Nothing, "TIME", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(CInt(wVacuum.gsngTempoVuoto) * 60), "DISP", "s")
                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "VACUUM", lng_Gets(IDS.Esito_vuoto), "", "1")
                    If wVacuum.gblnExecLeakTest Then
                        xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "LEAKTEST", lng_Gets(IDS.Test_tenuta))
                        If wVacuum.gblnEsitoLeakTest Then
                            XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "1")
                        Else
                            XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "2")
                        End If
                    End If
                    'CARICA
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "CHARGE", lng_Gets(IDS.Carica))
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato), Nothing, Nothing, "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", lng_Gets(IDS.Olio_caricato), String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), Nothing, Nothing, "m3", _
                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")

                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "CONTRAST_MEDIUM", lng_Gets(IDS.Tracciante), String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), Nothing, Nothing, "m3", _
                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "CHARGE", lng_Gets(IDS.Esito_carica), "", "1")
                Case PAG.FLUSHING

                    'FLUSHING
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "FLUSHING", lng_Gets(IDS.Flushing))
                    ' The cycle count is fixed at "3", matching the three steps below. Those steps
                    ' take each cycle's charged refrigerant from gsngRefrigeranteCaricatoFlush
                    ' indices 0 to 2.
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "COUNT", lng_Gets(IDS.AC_Flushing_Cycles), "3")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "TIME", lng_Gets(IDS.Tempo_di_vuoto), _
                                   app_FormatXMLTime(wVacuum.gsngTempoVuoto), Nothing, Nothing, "TIME", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(CInt(wVacuum.gsngTempoVuoto) * 60), "DISP", "s")
                    XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", lng_Gets(IDS.Olio_scaricato), String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), Nothing, Nothing, "m3", _
                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                    Dim xNodeFlushCycle As XmlNode = XmlAdd_STEP(XmlResultDoc, xSectAirSysRefr, "1", "NO", "1. " & lng_Gets(IDS.Flushing))
                    XmlAdd_MEAS(XmlResultDoc, xNodeFlushCycle, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(0)), Nothing, Nothing, "Kg")
                    xNodeFlushCycle = XmlAdd_STEP(XmlResultDoc, xSectAirSysRefr, "2", "NO", "2. " & lng_Gets(IDS.Flushing))
                    XmlAdd_MEAS(XmlResultDoc, xNodeFlushCycle, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(1)), Nothing, Nothing, "Kg")
                    xNodeFlushCycle = XmlAdd_STEP(XmlResultDoc, xSectAirSysRefr, "3", "NO", "3. " & lng_Gets(IDS.Flushing))
                    XmlAdd_MEAS(XmlResultDoc, xNodeFlushCycle, xTmpElement, xvehinfo, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(2)), Nothing, Nothing, "Kg")
                    xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "FLUSHING", lng_Gets(IDS.Esito_flushing), "", "1")
                    If wVacuum.gblnExecLeakTest Then
                        xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "LEAKTEST", lng_Gets(IDS.Test_tenuta))
                        If wVacuum.gblnEsitoLeakTest Then
                            XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "1")
                        Else
                            XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "2")
                        End If

                    End If

            End Select

            Dim strName As String = "\NANDFlash\ac\" & "ResultIXTEVIO" & ".xml"

            If File.Exists(strName) Then
                File.Delete(strName)
                Application.DoEvents()
            End If

            Dim writer As New XmlTextWriter(strName, System.Text.Encoding.UTF8)
            writer.Formatting = System.Xml.Formatting.Indented

            XmlResultDoc.Save(writer)
            writer.Close()

            XmlResultDoc.RemoveAll()
        Catch ex As Exception
            MessageBox.Show("Niente file Result")
        End Try

    End Sub
    ''' <summary>
    ''' Appends the optional comments to the parent first, then the element with one attribute and a
    ''' TITLE child, and finally the optional extra attribute. In VB, comparing a String with
    ''' Nothing treats Nothing as "", so an empty comment or an empty attribute name counts as
    ''' absent.
    ''' </summary>
    Private Function XmlAddElement(ByRef XmlResultDoc As XmlDocument, _
                                               ByVal Result As XmlNode, _
                                               ByVal sName As String, _
                                               ByVal sNameAttrib As String, _
                                               ByVal sAttrib As String, _
                                               ByVal sTitle As String, _
                                               Optional ByVal sTitleAttributeName As String = Nothing, _
                                               Optional ByVal sTitleAttributeValue As String = Nothing, _
                                               Optional ByVal sComment As String = Nothing, _
                                               Optional ByVal sComment2 As String = Nothing _
                                               ) As XmlNode

        If sComment <> Nothing Then
            Result.AppendChild(XmlResultDoc.CreateComment(sComment))
        End If
        If sComment2 <> Nothing Then
            Result.AppendChild(XmlResultDoc.CreateComment(sComment2))
        End If

        Dim xNode As XmlNode = Result.AppendChild(XmlResultDoc.CreateElement(sName))
        xNode.Attributes.Append(XmlResultDoc.CreateAttribute(sNameAttrib))
        xNode.Attributes(sNameAttrib).Value = sAttrib
        xNode.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = sTitle
        If sTitleAttributeName <> Nothing Then
            xNode.Attributes.Append(XmlResultDoc.CreateAttribute(sTitleAttributeName))
            xNode.Attributes(sTitleAttributeName).Value = sTitleAttributeValue
        End If
        Return xNode
    End Function

    Private Function XmlAdd_EQUIPMENT(ByRef XmlResultDoc As XmlDocument, _
                                                  ByVal Result As XmlNode, _
                                                  ByVal sType As String, _
                                                  ByVal sTitle As String, _
                                                  Optional ByVal sTitleAttributeName As String = Nothing, _
                                                  Optional ByVal sTitleAttributeValue As String = Nothing, _
                                                  Optional ByVal sComment As String = Nothing, _
                                                  Optional ByVal sComment2 As String = Nothing _
                                                    ) As XmlNode

        Dim xNode As XmlNode = XmlAddElement(XmlResultDoc, Result, "EQUIPMENT", "TYPE", sType, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)
        Return xNode
    End Function
    Private Function XmlAdd_SECTION(ByRef XmlResultDoc As XmlDocument, _
                                                ByVal Result As XmlNode, _
                                                ByVal sObject As String, _
                                                ByVal sTitle As String, _
                                                Optional ByVal sTitleAttributeName As String = Nothing, _
                                                Optional ByVal sTitleAttributeValue As String = Nothing, _
                                                Optional ByVal sComment As String = Nothing, _
                                                Optional ByVal sComment2 As String = Nothing _
                                               ) As XmlNode

        Dim xNode As XmlNode = XmlAddElement(XmlResultDoc, Result, "SECTION", "OBJECT", sObject, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)
        Return xNode
    End Function

    ''' <summary>
    ''' sNumber only picks the attribute name: any non-empty value gives attribute NO, an empty one
    ''' gives OBJECT, and sObject is always the value. The flushing steps pass "1", "2" and "3" as
    ''' sObject and "NO" as sNumber, giving STEP NO="1" and so on.
    ''' </summary>
    Private Function XmlAdd_STEP(ByRef XmlResultDoc As XmlDocument, _
                                             ByVal Result As XmlNode, _
                                             ByVal sObject As String, _
                                             ByVal sNumber As String, _
                                             ByVal sTitle As String, _
                                             Optional ByVal sTitleAttributeName As String = Nothing, _
                                             Optional ByVal sTitleAttributeValue As String = Nothing, _
                                             Optional ByVal sComment As String = Nothing, _
                                             Optional ByVal sComment2 As String = Nothing _
                                            ) As XmlNode

        Dim xNode As XmlNode
        If sNumber <> "" Then
            xNode = XmlAddElement(XmlResultDoc, Result, "STEP", "NO", sObject, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)
        Else
            xNode = XmlAddElement(XmlResultDoc, Result, "STEP", "OBJECT", sObject, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)
        End If
        Return xNode
    End Function

    ''' <summary>
    ''' Builds one MEAS element with an OBJECT attribute, an optional TITLE, and a VALUE whose
    ''' optional attributes come in the order TYPE, RESULT, SOURCE, UNIT, LOWLIM1, HIGHLIM1. sezione
    ''' and sezione1 are ByVal and reassigned here, so the nodes callers pass for them are neither
    ''' used nor changed.
    ''' </summary>
    Private Sub XmlAdd_MEAS(ByRef XmlResultDoc As XmlDocument, _
                            ByVal Section As XmlNode, _
                            ByVal sezione As XmlNode, _
                            ByVal sezione1 As XmlNode, _
                            ByVal sObject As String, _
                            ByVal sTitle As String, _
                            Optional ByVal sValue As String = Nothing, _
                            Optional ByVal sResult As String = Nothing, _
                            Optional ByVal sSource As String = Nothing, _
                            Optional ByVal sUnit As String = Nothing, _
                            Optional ByVal sLowLim As String = Nothing, _
                            Optional ByVal sHighLim As String = Nothing, _
                            Optional ByVal sType As String = Nothing, _
                            Optional ByVal sComment As String = Nothing, _
                            Optional ByVal sTitleAttributeName As String = Nothing, _
                            Optional ByVal sTitleAttributeValue As String = Nothing, _
                            Optional ByVal sValue2 As String = Nothing, _
                            Optional ByVal sType2 As String = Nothing, _
                            Optional ByVal sUnit2 As String = Nothing _
                            )

        If sComment <> Nothing Then
            Section.AppendChild(XmlResultDoc.CreateComment(sComment))
        End If

        sezione = Section.AppendChild(XmlResultDoc.CreateElement("MEAS"))
        sezione.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
        sezione.Attributes("OBJECT").Value = sObject
        If sTitleAttributeName <> Nothing Then
            sezione.Attributes.Append(XmlResultDoc.CreateAttribute(sTitleAttributeName))
            sezione.Attributes(sTitleAttributeName).Value = sTitleAttributeValue
        End If
        If sTitle <> Nothing Then
            sezione.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = sTitle
        End If

        sezione1 = XmlResultDoc.CreateElement("VALUE")
        If sType <> Nothing Then
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("TYPE")).InnerText = sType
        End If
        If sResult <> Nothing Then
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("RESULT")).InnerText = sResult
        End If
        If sSource <> Nothing Then
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("SOURCE")).InnerText = sSource
        End If
        If sUnit <> Nothing Then
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("UNIT")).InnerText = sUnit
        End If
        If sLowLim <> Nothing Then
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("LOWLIM1")).InnerText = sLowLim
        End If
        If sHighLim <> Nothing Then
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("HIGHLIM1")).InnerText = sHighLim
        End If
        ' A Nothing sValue leaves the VALUE element empty.
        sezione.AppendChild(sezione1).InnerText = sValue

        ' A second VALUE is added only when sUnit2 is given. Callers reach it by position: the oil
        ' calls pass unit "m3" and six Nothings for sLowLim through sTitleAttributeValue, then the
        ' ml text, "DISP" and "ml".
        If sUnit2 <> Nothing Then
            sezione1 = XmlResultDoc.CreateElement("VALUE")
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("UNIT")).InnerText = sUnit2
            If sType2 <> Nothing Then
                sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("TYPE")).InnerText = sType2
            End If
            sezione.AppendChild(sezione1).InnerText = sValue2
        End If
    End Sub

    ''' <summary>
    ''' Rounds the text to whole minutes, wraps at 1440 so whole days are dropped, and formats the
    ''' rest as hh:mm:00. 75 gives "01:15:00" and 1500 gives "01:00:00". Text that CInt cannot
    ''' convert gives "".
    ''' </summary>
    Public Function app_FormatXMLTime(ByVal minutes As String) As String
        Dim res As String
        Try

            Dim timeInMinutes As Integer = CInt(minutes)
            timeInMinutes = timeInMinutes Mod 1440

            Dim hours As Integer = timeInMinutes \ 60
            Dim mins As Integer = timeInMinutes Mod 60

            minutes = FormatTwoDigits(hours) & ":" & FormatTwoDigits(mins) & ":00"
            res = minutes
        Catch ex As Exception
            res = ""
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Pads only values below 10. After the wrap in app_FormatXMLTime the hours stay below 24, so
    ''' two digits are enough.
    ''' </summary>
    Private Function FormatTwoDigits(ByVal i As Integer) As String
        If (10 > i) Then
            Return "0" & i.ToString
        End If

        Return i.ToString
    End Function


    ''' <summary>
    ''' Empties all eight fields, so the result writer writes empty start and end times until they
    ''' are set again.
    ''' </summary>
    Public Sub Clear_DatiIXTEVIO()
        IXTEVIORunningService.ordine = ""
        IXTEVIORunningService.targa = ""
        IXTEVIORunningService.marca = ""
        IXTEVIORunningService.type = ""
        IXTEVIORunningService.km = ""
        IXTEVIORunningService.other_data = ""
        IXTEVIORunningService.ora_inizio_test = ""
        IXTEVIORunningService.ora_fine_test = ""
    End Sub

#End Region

#Region "ASANET MODE"

    Public Sub app_ASANETObject_WriteResultDataFile(ByVal pagina As modApp.PAG)
        ' Same layout as the IXTEVIO writer, but with fixed German texts, model and refrigerant. There
        ' is no exception handling here, so errors reach the caller.
        Dim XmlResultDoc As New XmlDocument()
        Dim Declaration As XmlDeclaration = XmlResultDoc.CreateXmlDeclaration("1.0", "UTF-8", String.Empty)
        XmlResultDoc.AppendChild(Declaration)
        XmlResultDoc.AppendChild(XmlResultDoc.CreateComment("DOCTYPE RESULTS SYSTEM ""awnres.dtd"""))

        Dim xResults As XmlElement = XmlResultDoc.CreateElement("RESULTS")
        xResults.Attributes.Append(XmlResultDoc.CreateAttribute("VERSION"))
        xResults.Attributes("VERSION").Value = "5.0"

        Dim xResultsRoot As XmlNode = XmlResultDoc.AppendChild(xResults)

        'header
        Dim xResultsHeader As XmlNode = xResultsRoot.AppendChild(XmlResultDoc.CreateElement("RESULTSHEADER"))

        Dim xTmpElement As XmlNode = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("COUNTRY"))
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("REGULATION")).InnerText = "GERMAN"
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("LANGUAGE")).InnerText = "GERMAN"

        xTmpElement = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("CUSTOMER"))
        xTmpElement.AppendChild(XmlResultDoc.CreateComment("customer information"))
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("NAME")).InnerText = gastrCliente(0)

        xTmpElement = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("VEHICLE"))
        Dim xvehinfo As XmlNode = xTmpElement.AppendChild(XmlResultDoc.CreateElement("IDENT"))
        xvehinfo.AppendChild(XmlResultDoc.CreateComment("vehicle ident information"))
        'Informazioni sul veicolo
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("REGISTRATION")).InnerText = gastrCliente(3)
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = gastrCliente(1)
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = gastrCliente(2)

        'Dati aggiuntivi del servizio Asanet
        Dim astrDati() As String = uAsanet.AsanetRunningService.other_data.Split(";"c)
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("TYPE")).InnerText = astrDati(8)
        Dim astrKeys() As String = astrDati(10).Split(" "c)
        ' KEY2 and KEY3 are written only when field 10 has at least two space-separated words; any
        ' further words are ignored.
        If astrKeys.Length > 1 Then
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("KEY2")).InnerText = astrKeys(0)
            xvehinfo.AppendChild(XmlResultDoc.CreateElement("KEY3")).InnerText = astrKeys(1)
        End If
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("VIN")).InnerText = astrDati(7)
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("EMISSIONCODE")).InnerText = astrDati(9)

        xvehinfo = xTmpElement.AppendChild(XmlResultDoc.CreateElement("DATA"))
        xvehinfo.AppendChild(XmlResultDoc.CreateComment("vehicle data"))
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("ODOMETER")).InnerText = gastrCliente(4)

        xTmpElement = xResultsHeader.AppendChild(XmlResultDoc.CreateElement("WORKSHOP"))
        xTmpElement.AppendChild(XmlResultDoc.CreateComment("workshop information"))
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("NAME")).InnerText = gastrGarage(0)
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("ADDRESS")).InnerText = gastrGarage(1)
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("CITY")).InnerText = gastrGarage(2)
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("TEL")).InnerText = gastrGarage(3)
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("FAX")).InnerText = gastrGarage(4)

        'result
        Dim XnodeResult As XmlNode = xResults.AppendChild(XmlResultDoc.CreateElement("RESULT"))
        XnodeResult.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
        XnodeResult.Attributes("OBJECT").Value = "AIRCONDITION"
        XnodeResult.Attributes.Append(XmlResultDoc.CreateAttribute("METHOD"))
        XnodeResult.Attributes("METHOD").Value = "DETAILED"
        XnodeResult.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = "Klimaservice"

        xTmpElement = XnodeResult.AppendChild(XmlResultDoc.CreateElement("HEADER"))
        xvehinfo = XmlAdd_EQUIPMENT(XmlResultDoc, xTmpElement, "AIRCONDITION", "Klimaservicegerät")
        Dim manuf As String = gauIni(GINIKEY.BRAND).Val
        If manuf = "" Then manuf = "IXDALIN Automotive Service Solutions"
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = manuf
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = "AC788PRO"
        Dim major As Integer, minor As Integer
        app_GetProductVersion(major, minor)
        xvehinfo.AppendChild(XmlResultDoc.CreateElement("VERSION")).InnerText = major & "." & minor
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("START_TEST")).InnerText = uAsanet.AsanetRunningService.ora_inizio_test
        xTmpElement.AppendChild(XmlResultDoc.CreateElement("END_TEST")).InnerText = uAsanet.AsanetRunningService.ora_fine_test

        Dim xSectAirSysRefr As XmlNode = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "REFRIGERANT", "Kältemittel")
        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT_ID", "Kältemittel", "R134a", Nothing, "HAND")

        Dim xRefrSummary As XmlNode
        xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
        XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "REFRIGERANT", "Ergebnis Kältemittel", "", "1")

        Select Case pagina
            Case PAG.RECUPERO
                'RECUPERO
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "RECOVERY", "Rückgewinnung")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", "Altkältemittel", String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato), Nothing, Nothing, "Kg")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", "Altöl", String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "RECOVERY", "Ergebnis Rückgewinnung", "", "1")

            Case PAG.VUOTO
                'VUOTO
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "VACUUM", "Vakuum")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "TIME", "Laufzeit Pumpe", _
                            app_FormatXMLTime(wVacuum.gsngTempoVuoto), Nothing, Nothing, "TIME", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(CInt(wVacuum.gsngTempoVuoto) * 60), "DISP", "s")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "VACUUM", "Ergebnis Vakuum", "", "1")
                If wVacuum.gblnExecLeakTest Then
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "LEAKTEST", "Lecktest")
                    If wVacuum.gblnEsitoLeakTest Then
                        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", "Ergebnis Lecktest", "", "1")
                    Else
                        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", "Ergebnis Lecktest", "", "2")
                    End If
                End If

            Case PAG.CARICA
                'CARICA
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "CHARGE", "Wiederbefüllung")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", "Neukältemittel", String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato), Nothing, Nothing, "Kg")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", "Neuöl", String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "CONTRAST_MEDIUM", "Zugesetztes Kontrastmittel", String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "CHARGE", "Ergebnis Wiederbefüllung", "", "1")

            Case PAG.AUTOMATICA
                'RECUPERO
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "RECOVERY", "Rückgewinnung")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", "Altkältemittel", String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato), Nothing, Nothing, "Kg")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", "Altöl", String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "RECOVERY", "Ergebnis Rückgewinnung", "", "1")
                'VUOTO
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "VACUUM", "Vakuum")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "TIME", "Laufzeit Pumpe", _
                            app_FormatXMLTime(wVacuum.gsngTempoVuoto), Nothing, Nothing, "TIME", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(CInt(wVacuum.gsngTempoVuoto) * 60), "DISP", "s")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "VACUUM", "Ergebnis Vakuum", "", "1")
                If wVacuum.gblnExecLeakTest Then
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "LEAKTEST", "Lecktest")
                    If wVacuum.gblnEsitoLeakTest Then
                        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", "Ergebnis Lecktest", "", "1")
                    Else
                        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", "Ergebnis Lecktest", "", "2")
                    End If
                End If
                'CARICA
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "CHARGE", "Wiederbefüllung")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "REFRIGERANT", "Neukältemittel", String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato), Nothing, Nothing, "Kg")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", "Neuöl", String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "CONTRAST_MEDIUM", "Zugesetztes Kontrastmittel", String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "CHARGE", "Ergebnis Wiederbefüllung", "", "1")

            Case PAG.FLUSHING
                'FLUSHING
                xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "FLUSHING", "Spülung")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "COUNT", "Anzahl Spülvorgänge", "3")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "TIME", "Laufzeit Pumpe", _
                            app_FormatXMLTime(wVacuum.gsngTempoVuoto), Nothing, Nothing, "TIME", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(CInt(wVacuum.gsngTempoVuoto) * 60), "DISP", "s")
                XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "OIL", "Altöl", String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), Nothing, Nothing, "m3", _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                xRefrSummary = XmlAdd_STEP(XmlResultDoc, xSectAirSysRefr, "1", "NO", "1. Spülung")
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "REFRIGERANT", "Neukältemittel", String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(0)), Nothing, Nothing, "Kg")
                xRefrSummary = XmlAdd_STEP(XmlResultDoc, xSectAirSysRefr, "2", "NO", "2. Spülung")
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "REFRIGERANT", "Neukältemittel", String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(1)), Nothing, Nothing, "Kg")
                xRefrSummary = XmlAdd_STEP(XmlResultDoc, xSectAirSysRefr, "3", "NO", "3. Spülung")
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "REFRIGERANT", "Neukältemittel", String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(2)), Nothing, Nothing, "Kg")
                xRefrSummary = xSectAirSysRefr.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS(XmlResultDoc, xRefrSummary, xTmpElement, xvehinfo, "FLUSHING", "Ergebnis Spülung", "", "1")
                If wVacuum.gblnExecLeakTest Then
                    xSectAirSysRefr = XmlAdd_SECTION(XmlResultDoc, XnodeResult, "LEAKTEST", "Lecktest")
                    If wVacuum.gblnEsitoLeakTest Then
                        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", "Ergebnis Lecktest", "", "1")
                    Else
                        XmlAdd_MEAS(XmlResultDoc, xSectAirSysRefr, xTmpElement, xvehinfo, "LEAKTEST", "Ergebnis Lecktest", "", "2")
                    End If
                End If

        End Select

        'il nome del file contiene ordine e esito
        Dim astrOrdine() As String = uAsanet.AsanetRunningService.ordine.Split("/"c)
        If astrOrdine.Length > 1 Then
            Dim strEsito As String = "Y"
            If wVacuum.gblnExecLeakTest And Not wVacuum.gblnEsitoLeakTest Then
                strEsito = "N"
            End If
            Dim strName As String = "\NANDFlash\AC\" & astrOrdine(0) & "_" & astrOrdine(1) & "_" & strEsito & "_AsanetResult.xml"
            If File.Exists(strName) Then
                File.Delete(strName)
            End If

            Dim writer As New XmlTextWriter(strName, System.Text.Encoding.UTF8)
            writer.Formatting = System.Xml.Formatting.Indented
            XmlResultDoc.Save(writer)
            writer.Close()
        End If

        XmlResultDoc.RemoveAll()
    End Sub

#End Region

#Region "Report"

    ''' <summary>
    ''' Builds one semicolon-separated line: serial, date as year/month/day, time as hours:minutes,
    ''' then make, model, plate and odometer. The operation's values follow in GIDREPORT column
    ''' order. Pages with no case add no values, leaving a seven-field line. Always returns 0; the
    ''' result of the append is not passed on.
    ''' </summary>
    Public Function app_AggiornaReport(ByVal quale As PAG) As Integer
        Dim res As Integer
        Dim strValori As String
        Dim strIntestazione As String = ""
        strValori = ""
        res = 0

        strIntestazione = gstrSerialNumber_display & ";" & _
            String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & _
            String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";" & _
            gastrCliente(1) & ";" & gastrCliente(2) & ";" & gastrCliente(3) & ";" & gastrCliente(4)

        Select Case quale
            Case PAG.RECUPERO
                strValori = ";" & String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato) & ";;" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & ";;"
            Case PAG.VUOTO
                strValori = ";;;;;" & String.Format("{0:F0}", wVacuum.gsngTempoVuoto)
            Case PAG.FLUSHING
                strValori = ";;;" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & ";;" & String.Format("{0:F0}", wVacuum.gsngTempoVuoto)
            Case PAG.CARICA
                strValori = ";;" & String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato) & ";;" & String.Format("{0:F0}", wCarica.gsngOlioCaricato) & ";"
            ' An oil drain on its own fills only the OIR column.
            Case PAG.SCA
                strValori = ";;;" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & ";;"
            ' The automatic cycle is the only case that fills all five value columns.
            Case PAG.AUTOMATICA
                strValori = ";" & String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato) & _
                    ";" & String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato) & _
                    ";" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & _
                    ";" & String.Format("{0:F0}", wCarica.gsngOlioCaricato) & _
                    ";" & String.Format("{0:F0}", wVacuum.gsngTempoVuoto)
        End Select

        AppendLineInReport(strIntestazione & strValori)
        Return res
    End Function

    ''' <summary>
    ''' File.AppendText creates the report when it is missing. Returns 0 on success, or Err.Number
    ''' after showing a message.
    ''' </summary>
    Private Function AppendLineInReport(ByVal strS As String) As Integer
        Dim res As Integer
        Try
            Dim sw As StreamWriter = File.AppendText(App.strPath & NF_REPORTS)
            sw.WriteLine(strS)
            sw.Close()
            res = 0
        Catch ex As Exception
            res = Err.Number
            MessageBox.Show("app_AppendLineInReport() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return res
    End Function

    Private Declare Function WaitForSingleObject Lib "Coredll" ( _
                ByVal hHandle As IntPtr, _
                ByVal dwMilliseconds As IntPtr) As IntPtr

    Private Declare Function PostMessage Lib "Coredll" ( _
    ByVal hwnd As IntPtr, _
    ByVal wMsg As IntPtr, _
    ByVal wParam As IntPtr, _
    ByVal lParam As IntPtr) As IntPtr

    Private Declare Function IsWindow Lib "Coredll" ( _
    ByVal hwnd As IntPtr) As IntPtr

    Public Declare Function FindWindow Lib "Coredll" ( _
   ByVal className As IntPtr, _
   ByVal windowName As String) As IntPtr

    Private Declare Function OpenProcess Lib "Coredll" ( _
        ByVal dwDesiredAccess As IntPtr, _
        ByVal bInheritHandle As IntPtr, _
        ByVal dwProcessId As IntPtr) As IntPtr


    Private Declare Function GetWindowThreadProcessId Lib "Coredll" ( _
    ByVal hwnd As IntPtr, _
    ByVal lpdwProcessId As IntPtr) As IntPtr

    Private Declare Function TerminateProcess Lib "Coredll" ( _
    ByVal Process As IntPtr, _
    ByVal ExitCode As IntPtr) As IntPtr

    ''' <summary>
    ''' Finds the window by title, posts it WM_CLOSE and waits with no timeout for its process to
    ''' end. If a window with that title still exists afterwards, the process is terminated. Because
    ''' the wait is INFINITE, the call blocks for as long as the process keeps running.
    ''' </summary>
    Public Sub KillProcessbyWindowName(ByVal WindowName As String)
        Dim wndEnumHandle As IntPtr
        Dim wndThread As IntPtr

        Dim procID As IntPtr
        Dim procHandle As IntPtr

        Dim waitResult As IntPtr
        ' Ottiene Thread e Process ID

        wndEnumHandle = FindWindow(IntPtr.Zero, WindowName)

        ' GetWindowThreadProcessId writes the process id through a pointer, so a 4-byte unmanaged
        ' buffer is allocated, zeroed, read back and freed.
        Dim pidBuf As IntPtr = Marshal.AllocHGlobal(4)
        Marshal.WriteInt32(pidBuf, 0)
        wndThread = GetWindowThreadProcessId(wndEnumHandle, pidBuf)
        procID = New IntPtr(Marshal.ReadInt32(pidBuf))
        Marshal.FreeHGlobal(pidBuf)


        ' Ottiene l' Handle del processo

        procHandle = OpenProcess(CType(SYNCHRONIZE, IntPtr), CType(0L, IntPtr), procID)

        ' Ora invia un messaggio di chiusura al thread della finestra

        PostMessage(wndEnumHandle, CType(WM_CLOSE, IntPtr), CType(0L, IntPtr), CType(0L, IntPtr))

        ' E aspetta la terminazione del processo. 

        waitResult = WaitForSingleObject(procHandle, CType(INFINITE, IntPtr))

        System.Windows.Forms.Application.DoEvents()
        'Verifica che la finestra sia stata veramente chiusa.

        wndEnumHandle = FindWindow(IntPtr.Zero, WindowName)

        ' Only a return of 1 from IsWindow counts as the window still existing.
        If IsWindow(wndEnumHandle) = CType(1, IntPtr) Then

            TerminateProcess(procHandle, CType(0, IntPtr))


        End If

    End Sub

    ''' <summary>
    ''' Every slash in ordine becomes an underscore, so "A/B" gives \NANDFlash\ac\A_B.STOP.
    ''' </summary>
    Public Sub app_removeSTOPFile()
        Dim comm As String

        comm = uAsanet.AsanetRunningService.ordine.Replace("/", "_")

        'costruzione path
        Dim strPathFile As String
        strPathFile = NP_NANDFLASH_AC & comm & ".STOP"
        If File.Exists(strPathFile) Then
            File.Delete(strPathFile)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every .STOP file in NP_NANDFLASH_AC. Directory.GetFiles throws if the folder is
    ''' missing.
    ''' </summary>
    Public Sub app_removeAllSTOPFiles()
        Dim Files() As String
        Dim i As Integer
        Files = Directory.GetFiles(NP_NANDFLASH_AC, "*.STOP")
        If Files.Length > 0 Then

            For i = 0 To UBound(Files)
                If File.Exists(Files(i)) Then
                    File.Delete(Files(i))

                End If
            Next
        End If
    End Sub


    Public Sub app_RemoteAssistance()
        'handle every sending here since we'll have to distinguish between asanet/pelvebex and IXTEVIO.
        Dim rc As Integer = 0
        ' The io status call is still made, but the status sent is gblnEVStatus.
        rc = io_IoUtility(IOUTILITY.GW_EV_STATUS, "", -1, -1, -1)

        'pelvebex
        rc = gblnEVStatus
        Dim EVadc As String = ""
        '1)EV status
        '2)EV01-11		(temperature,pressions,mass...)
        Dim i As IODIG = IODIG.EV01
        ' Walks every IODIG value from EV01 to EV11 inclusive. Each adds "name=value=unit;", so
        ' the block holds its own semicolons.
        For i = IODIG.EV01 To IODIG.EV11 'from EV1 to EV11
            EVadc &= io_AdcNameGets(i) & "=" & io_AdcValGets(i) & "=" & io_AdcUdmGets(i) & ";"
        Next

        ' The message is "REMOTE_ASSISTANCE_START;" then status, the EV block, title, phase and
        ' message. The EV block's last semicolon is followed by one more, giving ";;" after it.
        ce_SendEventData("REMOTE_ASSISTANCE_START;" & rc.ToString & ";" & EVadc & ";" & gstrTitleProcedure & ";" & gstrPhaseProcedure & ";" & gstrMsgProcedure)


    End Sub

    ''' <summary>
    ''' Sends only the procedure title, phase and message after REMOTE_DESKTOP_START.
    ''' </summary>
    Public Sub app_RemoteDesktop()
        ce_SendEventData("REMOTE_DESKTOP_START;" & gstrTitleProcedure & ";" & gstrPhaseProcedure & ";" & gstrMsgProcedure)


    End Sub


    ''' <summary>
    ''' Lets other modules pump the message queue through a module-level name.
    ''' </summary>
    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Asks the io layer to read ADC channel idADC, passing "1" as the text argument.
    ''' </summary>
    Public Sub app_ReadADC(ByVal idADC As Integer)
        Dim resAst As Integer = 0

        resAst = io_IoUtility(IOUTILITY.READ_ADC, "1", idADC, -1, -1)

        resAst = If(resAst = 0, 256, resAst)
    End Sub
#End Region

End Module
