' Binds the application to the native machine I/O library and holds the shared I/O state: sensor
' readings in gauAdc and gauDat, load-cell tares in gauTare, feature flags, and the Wi-Fi and
' TCP/IP lists. The enumerations fix the integer codes passed to and from the library, so a
' member's position is its meaning on the native side, and several add aliases that reuse an
' existing value under another caller's name. Most io_ wrappers call one native entry point inside
' Try; on an exception they append the text to logApp.txt through io_DebugString, show it in a
' modal message box and return Err.Number in place of the library result. Helper functions turn
' ADC ids into display text, units and names, the beep routines drive the buzzer through
' io_IoUtility, and WF_Callback rebuilds the Wi-Fi lists from the messages the Wi-Fi library
' sends.
Option Strict Off
Option Explicit On 

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Module modIo
    ''' <summary>
    ''' io_Init writes this value into the a field of every gauAdc slot, so finding it there shows
    ''' the slot has not been written since io_Init ran.
    ''' </summary>
    Public Const GIOVAL_INIT As Integer = -9999
    Public gblnIoOk As Boolean

    ''' <summary>
    ''' Shared by io_AlarmBeep, which starts it at a 200 ms interval, and TimerEventBeep, which
    ''' stops it once the beep pattern ends.
    ''' </summary>
    Private tmrBeep As New Timer
    Public gintVerMajor As Integer 'messo ad uso globale x la lib
    Public gintVerMinor As Integer
    Public gstrDbgLog As String   'x debug

    ''' <summary>
    ''' User answers typed as Single, the type io_SetValue takes for its value; AD_USER is the first
    ''' IOTODLL id.
    ''' </summary>
    Public Const AD_USER_none As Single = 0
    Public Const AD_USER_OK As Single = 1
    Public Const AD_USER_ESC As Single = 2
    Public Const AD_USER_VUOTO As Single = 3
    Public Const AD_USER_KEYUP As Single = 4
    Public Const AD_USER_KEYDOWN As Single = 5
    Public Const AD_USER_KEY_1 As Single = 6
    Public Const AD_USER_KEY_2 As Single = 7
    Public Const AD_USER_KEY_3 As Single = 8

    ''' <summary>
    ''' None of these feature flags is read or written in this module.
    ''' </summary>
    Public gblnDyeEnabled As Boolean
    Public gblnOilInEnable As Boolean
    Public gblnPoe As Boolean
    Public gblnStKit As Boolean
    Public gblnPoeSelected As Boolean
    Public gblnOilSelected As Boolean
    Public gblnAsanetFile As Boolean
    Public gblnAsanetwork As Boolean
    Public gblnBTFunctionEnable As Boolean
    Public gblnBTmenu As Boolean
    Public gblnRefrigerantType As Boolean
    Public gblnWIFIDllPresent As Boolean
    Public gblnWIFIMenu As Boolean
    Public gblnCOREMenu As Boolean
    Public gblnTecDoc As Boolean

    ''' <summary>
    ''' Sized to match their enumerations: gauTare has slots 0 to 3 for the load cells B1 to B4
    ''' whose tares Io_strConvert subtracts, gauAdc has 12 slots for ADCVAL 0 to 11 (ADCVAL.last is
    ''' 12), and gauDat has 10 slots for DATVAL 0 to 9.
    ''' </summary>
    Public gauTare(3) As UDT_TARE
    Public gauAdc(11) As UDT_IOVAL
    Public gauDat(9) As UDT_IOVAL

    ''' <summary>
    ''' Filled only by WF_Callback: each found network grows its array by one, and a discovery start
    ''' sets both arrays back to Nothing, so a reader must test for Nothing before taking a bound.
    ''' </summary>
    Public gaudtWIFIAvailable() As UDT_WIFISSID
    Public gaudtWIFIPreferred() As UDT_WIFISSID
    Public gstrWFCardName As String
    Public gstrWFSSIDConnected As String
    Public gblnWFIsConnected As Boolean = False
    ''' <summary>
    ''' Holds 9999 until WiFi_GetConnectedSSID stores the library status: below 0 leaves card and
    ''' network as "(none)", 0 fills only the card name, and above 0 fills both.
    ''' </summary>
    Public gintWFStatus As Integer = 9999
    ''' <summary>
    ''' False from a discovery start until WF_Callback sees WF_DISCOVERY_END or WF_ERROR, so a
    ''' reader polling it also sees True after a failed scan.
    ''' </summary>
    Public gblnWFListReady As Boolean = False
    Public gintCounterAppoggio As Integer = 0
    ''' <summary>
    ''' Default texts; WF_Callback fills gaudtTCPInfo but never updates these two.
    ''' </summary>
    Public gstrWifiTcpIp As String = "0.0.0.0"
    Public gstrWiFiMacAddress As String = "00:00:00:00:00:00"
    ''' <summary>
    ''' The number and text of the last message WF_Callback received, whatever its code.
    ''' </summary>
    Public gintWFParam As Integer
    Public gstrWF As String
    Public gaudtTCPInfo() As UDT_TCPINFO
    Public gastrWFAuthenticationMode() As String = {"Ndis802.11 AuthModeOpen", "Ndis802.11 AuthModeShared", "Ndis802.11 AuthModeAutoSwitch", "Ndis802.11 AuthModeWPA", "Ndis802.11 AuthModeWPAPSK", "Ndis802.11 AuthModeWPANone", "Ndis802.11 AuthModeWPA2", "Ndis802.11 AuthModeWPA2PSK"}
    Public gastrWFPrivacyMode() As String = {"Ndis802.11 WEPEnabled", "Ndis802.11 WEPDisabled", "Ndis802.11 WEPKeyAbsent", "Ndis802.11 WEPNotSupported", "Ndis802.11 Encryption2Enabled", "Ndis802.11 Encryption2KeyAbsent", "Ndis802.11 Encryption3Enabled", "Ndis802.11 Encryption3KeyAbsent"}


#Region "IO TO APP"
    ''' <summary>
    ''' Values run by position from none = 0 to _ERROR_HISTORY = 13, and last is 11, not the
    ''' largest, because EASYSTACK and _ERROR_HISTORY follow it. The aliases reuse values:
    ''' btn_4_RESET, btn_6_ESC and btn_7_OK equal ORARIO1SEC, PROCEDURESTART and FASE_START, and the
    ''' arrow entries take the Keys codes 37 to 40, so a value alone does not show which list it
    ''' came from.
    ''' </summary>
    Public Enum IOMSG
        none
        ADCVALUECHANGED
        DATVALUECHANGED
        IDLE
        ORARIO1SEC
        INTERVALTIME
        PROCEDURESTART
        FASE_START           'cambio fase procedura
        PROCEDURECOMPLETE
        _ERROR
        _WARNING
        last        'ultimo valore possibile
        EASYSTACK
        _ERROR_HISTORY
        ' The server's MSG_AC_EU_LOGIC codes: Asanet order list ready, Asanet service started,
        ' IXTEVIO job requests.
        OK = MSG_ASANET_SERVICES
        SERVER_AUTOMA_END = MSG_ASANET_SELECT_ITEM_OK
        DXPAUTOMATICA = MSG_IXTEVIO_AUTOMATIC
        DXPRECUPERO = MSG_IXTEVIO_RECOVERY
        DXPCARICA = MSG_IXTEVIO_CHARGE
        DXPFLUSHING = MSG_IXTEVIO_FLUSH
        DXPVUOTO = MSG_IXTEVIO_VACUUM
        ' uDataOra's commands as app_OnKey delivers them: the Esc and OK button ids (6, 7) and the
        ' arrow keys (passed raw).
        btn_4_RESET = 4
        btn_6_ESC = 6
        btn_7_OK = 7
        btn_10_ARROW_UP = Keys.Up
        btn_11_ARROW_RIGHT = Keys.Right
        btn_13_ARROW_LEFT = Keys.Left
        btn_14_ARROW_DOWN = Keys.Down
    End Enum


    '!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!
    'MODIFICARE ANCHE MODULO STRINGHE MULTI LINGUA MENU DATI (modAppLang.MESSAGGI)!!
    '!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!
    Public Enum EWID
        ''' <summary>
        ''' Values follow position from none = 0 to last = 61, so inserting a member shifts every
        ''' later code and leaves the numeric suffixes of the aliases at the end no longer matching;
        ''' today VACUUM_CHANGEOIL is 5, VACUUM_LEAKFAIL 11 and PAUSE 54.
        ''' </summary>
        none

        'RECUPERO
        RECUPERO_REPLACE_FILTER
        RECUPERO_LOW_PRESSURE

        'SCARICO OLIO
        DRAINOIL_OUTOIL
        DRAINOIL

        'VUOTO
        VACUUM_CHANGEOIL
        VACUUM_DRAINOIL
        VACUUM_HIGHPRESSURE
        VACUUM_LEAKREQUEST
        VACUUM_LEAKTIMEREQUEST
        VACUUM_VACUUMFAIL
        VACUUM_LEAKFAIL

        'CARICA
        CHARGE_REFRIG_LOW
        CHARGE_OIL_HI_PRESSURE
        CHARGE_OIL_LOW
        CHARGE_OIL_PAG_INSERT_BOTTLE
        CHARGE_OIL_POE_INSERT_BOTTLE
        CHARGE_DYE_HI_PRESSURE
        CHARGE_DYE_LOW
        CHARGE_DYE_PAG_INSERT_BOTTLE
        CHARGE_DYE_POE_INSERT_BOTTLE
        CHARGE_AIR_PURGE_NOT_WORKING
        CHARGE_ERROR_SLOW_CHARGE                  'errore di carica: caricato refrigerante non funziona sistema (@procedura di carica)
        CHARGE_HOSE_SELECT
        CHARGE_HOSE_HS
        CHARGE_HOSE_LS
        CHARGE_HOSE_LS_HS
        CHARGE_HOSE_END

        'pulizia
        FLUSH_NO_FLUSH                             'Value1= numero tentativo
        FLUSH_NO_REFRIG

        'REPLACE FILTER
        REPLACEF_USER
        REPLACEF_USER_CONFIRM
        REPLACEF_ERROR_FILTER

        'INSTALLATION
        INSTALL_PRESSURE_TOO_HIGH

        'START-UP
        STARTUP_P3_BOMBOLA_LO
        STARTUP_P3_BOMBOLA_HI
        STARTUP_P1_LP_LO
        STARTUP_P1_LP_HI
        STARTUP_P2_SEP_LO
        STARTUP_P2_SEP_HI

        'SETTANKTARE
        SETTANKTARE_MANUAL_AUTO
        SETTANKTARE_WARN_AUTO

        'SETULCAL
        SETULCAL_NO_FUNCTION
        SETULCAL_PLACE_WEIGHT
        SETULCAL_ERROR_SETPOT
        SETULCAL_CONFIRM

        'INFO SERBATOIO PIENO
        TANKFULL   'ewSTD   'x tutti quei casi in cui si usavano messaggi generici
        TANKEMPTY

        TANKNOPRESSURE

        'x la taratura di velocità
        CALIBRATION_CHECK_BEGIN
        CALIBRATION_CHECK_ERROR
        CALIBRATION_CHECK_APPROVED
        CALIBRATION_CHECK_REJECTED

        'Comp High Pressure test dll Phase Pressure Error
        HP  'High Pressure

        'Generic dll pause 
        PAUSE

        'Hose flush phase
        HOSEFLUSH_CONNECT_HOSES
        HOSEFLUSH_SEP_PRESSURE_ERROR
        HOSEFLUSH_OK
        HOSEFLUSH_CONNECT_HS_LS_TO_VEHICLE

        'Comp High Pressure test dll Phase Pressure
        CHP_INITIAL_PRESSURE_ERROR
        CHP_TIMEOUT_ERROR

        'ultimo valore possibile
        last
        ' The names wVacuum gives these codes (the suffix is the value).
        OILUNDERLEVEL5 = VACUUM_CHANGEOIL
        OILUNDERLEVEL6 = VACUUM_DRAINOIL
        HIGHPRESSURE7 = VACUUM_HIGHPRESSURE
        ASKFORLEAK_TEST8 = VACUUM_LEAKREQUEST
        LEAK_TEST_ENABLED9 = VACUUM_LEAKTIMEREQUEST
        VACUUMPRESSNOTREACHED10 = VACUUM_VACUUMFAIL
        LEAK_TEST_FAILED11 = VACUUM_LEAKFAIL
        ''' <summary>
        ''' Shares 11 with LEAK_TEST_FAILED11, so a Select Case on the value cannot tell the two
        ''' names apart.
        ''' </summary>
        VUOTOTIMEOVER11 = VACUUM_LEAKFAIL
        BUTTONPRESSAGAIN54 = PAUSE
    End Enum

    '#######################################
    '# SE VENGONO RIMOSSE DALLA SCHERMATA DI MESSAGGIO CON MOTIVO DELL'ERRORE2 DEVONO ESSERE
    '# CANCELLATE DALLA VARIABILE gblnMessageWithMotivation in modApp 
    '#######################################
    Public Enum EWIDButton
        ''' <summary>
        ''' Each is a single bit from bit 16 upward, above every EWID value (last is 61), so one can
        ''' be combined with an EWID code by Or without overlapping it.
        ''' </summary>
        EWID_BUTTON_OK = &H10000
        EWID_BUTTON_ESC = &H20000
        EWID_BUTTON_TIME = &H40000
        EWID_BUTTON_PRINT = &H80000
    End Enum


    '#################################################################
    '# id schermata passata dalle lower layers
    '#################################################################
    Public Enum FSID
        ''' <summary>
        ''' Members count up by position from none = 0, matching the numbers in the trailing notes
        ''' (RECUPERO_FINAL_CLEARING 10, VUOTO_CHANGE_OIL_INIT 17, VUOTO_CHECKOIL 21), up to last =
        ''' 82; an insertion renumbers every later screen.
        ''' </summary>
        none
        RECUPERO_CHKFILTER '1 'controllo filtro
        RECUPERO_CHKPRESSURE  '2 'controllo pressione impianto
        RECUPERO_CALL_VACUUM  '3 'chiama vuoto a fine recupero
        RECUPERO_CLEARING    '4    'clear
        RECUPERO             '5
        RECUPERO_VUOTO       '6     'Vuoto in recover ciclo allagamento
        RECUPERO_CLEARING_PAUSE    '7 'clear pausa in recuperoo allagamento
        RECUPERO_PAUSE             '8
        RECUPERO_ABORT_CLEARING
        RECUPERO_FINAL_CLEARING        '10


        DRAIN_OIL
        DRAIN_OIL_CHKBOTT

        'pulizia
        AIRPURGE_DELAY
        AIRPURGE
        AIRPURGE_LOOP
        AIRPURGE_DELAYFINAL

        VUOTO_CHANGE_OIL_INIT      '17           'controllo pressione
        VUOTO_OILCLEARUNIT
        VUOTO_DRAINOLDOIL
        VUOTO_DRAINOLDOIL_ORSTOP
        VUOTO_CHECKOIL  '21
        VUOTO_CHECK_PRESSURE
        VUOTO_TIME_REQUESTE
        VUOTO_LEAK_START
        VUOTO_START
        VUOTO_END
        VUOTO_ABORT
        VUOTO_PAUSE

        CARICA_START_IN_KG
        CARICA_START_OLIO
        CARICA_START_OLIO_CHARGE
        CARICA_START_OLIO_CHARGE_MANUAL
        CARICA_START_TRACCIANTE
        CARICA_START_TRACCIANTE_CHARGE
        CARICA_START_TRACCIANTE_CHARGE_MANUAL
        CARICA_START_REFRIGERANTE
        CARICA_AIRPURGE_START
        CARICA_ISV_CONDITION
        CARICA_HOSE_COMP
        CARICA_HOSE_EQUAL
        CARICA_HOSE_CLEAR
        CARICA_PRESSURE_CHECK
        CARICA_INSERT_VALUE_MANUAL

        REPLACEF_CLEAR
        REPLACEF_ENTER_SERIAL

        TREFILL_INPUT
        TREFILL_RUN
        TREFILL_CLEARING
        TREFILL_TEST_PRESSURE

        FLUSH_START_HELP
        FLUSH_START_CHECK_PRESSURE

        CHANGEVACUUMOIL_TIME
        CHANGEVACUUMOIL_START
        CHANGEVACUUMOIL_CLEARING
        CHANGEVACUUMOIL_DRAIN
        CHANGEVACUUMOIL_FILLPUMP

        TESTPRESSIONI_MSG1
        TESTPRESSIONI_MSG2
        TESTPRESSIONI_MSG3
        TESTPRESSIONI

        TESTELIO_MSG1
        TESTELIO
        TESTELIO_HP    'High pressure raggiunta

        SCARICO_OLIO_MANUALE   'x procedura scarico manuale olio

        'x la taratura delle temperature
        AUTOMATIC_ENTER_VALUE
        AUTOMATIC_PROCEDURE_START
        AUTOMATIC_PROCEDURE_SKIP_RECOVERY

        TEST_VUOTO_ENTER
        TEST_VUOTO
        TEST_VUOTO_LEAK

        TEST_CIRCUITO
        TEST_CARICA

        'x la taratura delle celle di carico
        SET_TANK_TARE_START
        SET_TANK_TARE_INPUT

        'x la taratura delle celle di carico del setulcal
        CAL_UL_START
        CAL_UL_PROCEDURE

        'x il controllo della calibrazione
        CALIBRATION_CHECK_START
        CALIBRATION_CHECK_PROCEDURE

        'Hose flush phase
        HOSEFLUSH_FLUSHING_HOSES
        HOSEFLUSH_FLUSHING_HOSES_TIME

        'Comp high pressure test start
        CHPTEST_START


        last     'ultimo valore possibile
        ' The warning/error codes and the result wCalibrationCheck reads under these names.
        CALIBRATION_CHECK_APPOGGIARE_RIFERIMANTO = EWID.CALIBRATION_CHECK_BEGIN
        CALIBRATION_CHECK_RIFERIMENTO_ERRATO = EWID.CALIBRATION_CHECK_ERROR
        CALIBRATION_CHECK_COMPLETATA = EWID.CALIBRATION_CHECK_APPROVED
        CALIBRATION_CHECK_RIFERIMENTO_RIFIUTATO = EWID.CALIBRATION_CHECK_REJECTED
        COMPLETED_ABORT = PCID.ABORT
    End Enum




#End Region
#Region "general definitions"

    ''' <summary>
    ''' ONE is 0 and MASK is 1; io_Notify turns an output number into a one-bit mask only when p1 is
    ''' ONE, while with MASK p2 passes through unchanged.
    ''' </summary>
    Public Enum NMIODIG
        ONE    'se attivato accende un singolo IO digitale indipendentemente dagli altri
        MASK    'setta la mask completa degli IO digitali
        last
    End Enum

    ''' <summary>
    ''' Starts at 1, so IODIG is 2, USER 3 and WRITEFILE 4.
    ''' </summary>
    Public Enum IONOTIFY
        KEYB = 1
        IODIG
        USER        'utente generico     
        WRITEFILE        'richiede la scrittura di un file su disco
        last       'ultimo 
    End Enum
    ''' <summary>
    ''' Positions run from BUZZEROFF = 0 to U15_dig = 28, and the aliases reuse them, so SERNUM,
    ''' IOSERIAL_READ and READ_EEPROM all reach the READEEPROMB branch of io_IoUtility, SET_SN_DBL
    ''' the GETVERSION branch and GW_EV_STATUS the GETALLIODIG branch.
    ''' </summary>
    Public Enum IOUTILITY
        BUZZEROFF   'spegne il buzzer
        BUZZERON
        LCDOFF   'spegne il monitor
        LCDON
        READEEPROMB
        WRITEEEPROMB   'Scrive un carattere sulla EEPROM
        GETDATE     'restituisce la data corrente
        GETTIME     'restituisce l'ora corrente
        SETDATE     'setta la data corrente
        SETTIME     'setta l'ora corrente
        ADCCALIBRATION   'deve calibrare gli ADC
        OUTIODIG    'serve a inviare il risultato dei relè digitali Nota utilizza prima param mask IO digitali seconda operazione di settaggio
        GETVERSION
        RESET  'RESETTA LA CPU
        GETALLIODIG   'legge tutti gli IO digitali
        READADC 'legge gli ADC    
        GW_GETINFOCPU       'like GETVERSION: the answer byte as text in s
        BEEP                'these and the next ones carry no data
        BEEP_ERR
        CLOSE
        STRINGTODISPLAY
        MSGDISPLAY_ON
        START_PROGRESSBAR
        unioneOn
        unioneOff
        ABORTIOPROC         'i1, i2 (result flag, radio status); not given = 0
        HOLES               'digital output i1 set to i2
        TIGRE_RELE
        U15_dig
        ' Other names the callers (the app and the updater) give the codes above.
        SERNUM = READEEPROMB            'the serial number: 11 EEPROM bytes from address 0
        IOSERIAL_READ = READEEPROMB
        READ_EEPROM = READEEPROMB
        WRITE_EEPROM = WRITEEEPROMB
        WRSN = WRITEEEPROMB
        Rtc_Date_Time_Get = GETDATE
        RDDATE = GETDATE
        GET_DATE = GETDATE
        Rtc_Time_Get = GETTIME
        RDTIME = GETTIME
        GET_TIME = GETTIME
        WRDATE = SETDATE
        WRTIME = SETTIME
        UTY_HWVERSION = GETVERSION
        SET_SN_DBL = GETVERSION
        GW_EV_STATUS = GETALLIODIG
        READ_ADC = READADC
    End Enum

    Public Enum NMWRITEFILE
        SETUP   'vuole scrivere il file settaggio
        IOPARAM   'vuole scrivere i parametri io.ini
        last      'ultimo 
    End Enum

    ''' <summary>
    ''' Indexes from fCompressorRunTime = 0 to bTecDoc = 37, with last = 38; inserting a member
    ''' shifts the index of every value after it.
    ''' </summary>
    Public Enum IOSETUPVAL
        fCompressorRunTime
        fVacuumRunTime
        fVacuumOilTime
        fFilterWeight
        fTankTare
        fOilInTare
        fOilOutTare
        fDyeTare
        fChargedOilPag
        fChargedOilPoe
        fChargedRefr
        fChargedDye
        fTimeVacuum
        fTimeMaxOil
        fTimeLeakTest
        fDrainOil_OilOut_min
        fDrainOil_OilOut_max
        fCharge_OilIn_min
        fCharge_Dye_min
        fFlush_Charge_Refr
        fAdjustFill
        fPumpCapacity
        fRefrigerantWeightLimit
        cHoseCompValue
        cHoseCompValue2
        bNoLoadCellOilOut
        bNoLoadCellDye
        bNoLoadCellOilIn
        bEnablePagPoe
        fRefrigerant_Recovered
        fRefrigerant_Filtered
        fRefrigerant_Charged
        fRefrigerant_Replenished
        bAsanetFile
        fCompressorHpCycleTestCounter
        bWIFIMenu
        bCOREMenu
        bTecDoc
        last
    End Enum

    ''' <summary>
    ''' Ids for io_SetValue: AD_USER is 0 and AD_FLOATVALUE1 to AD_FLOATVALUE4 are 1 to 4.
    ''' </summary>
    Public Enum IOTODLL
        AD_USER
        AD_FLOATVALUE1
        AD_FLOATVALUE2
        AD_FLOATVALUE3
        AD_FLOATVALUE4
        last
    End Enum

    ''' <summary>
    ''' Passed by reference to the native library by io_SetMemoryAdcVal and io_SetMemoryDatVal; a VB
    ''' Structure has sequential layout by default, so the library sees an Integer followed by a
    ''' Single and the field order must not change. io_Init sets a to GIOVAL_INIT and s to 0, and
    ''' the display routines format s.
    ''' </summary>
    Public Structure UDT_IOVAL
        Public a As Integer
        Public s As Single
    End Structure

    Public Structure UDT_TARE
        Public sngTara As Single
    End Structure

    Public Structure UDT_TCPINFO
        Public strName As String
        Public strDescription As String
        Public strType As String
        Public strIP As String
        Public strSubnetMask As String
        Public strGateway As String
        Public blnDhcpEnabled As Boolean
        Public strMacAddress As String
    End Structure

    ''' <summary>
    ''' Built by WF_Callback: available networks are marked in range and not preferred, preferred
    ''' ones out of range and preferred, and only entries of the available list receive an
    ''' authentication mode and privacy.
    ''' </summary>
    Public Structure UDT_WIFISSID
        Public strName As String
        Public intSignal As Integer
        Public blnPreferred As Boolean
        Public blnOutOfRange As Boolean
        Public intAutenticationMode As Integer
        Public intPrivacy As Integer
    End Structure
#End Region


#Region "GESTIONE ABORT TRAVERSO LA LOWER LAYER"
    'NOTES chi chiama, prima deve configurare i parametri e le procedure che dovranno essere eseguite
    '          questo permette di avere solo uno switch case che permetterà tutto il lavoro
    'x chiamare la procedura di sevising
    Public Enum IOPROC
        ''' <summary>
        ''' Positions from IDLE = 0 to CHPTEST = 26 are the codes io_GoProcedure sends, and the
        ''' numbers in the notes give the current positions, so inserting anywhere except just
        ''' before last renumbers the later procedures.
        ''' </summary>
        IDLE        'in idle
        SERVICE     'params service e viene passatoindexprocedure service
        STANDBY     'stand-by
        RECUPERO
        TARATURE
        SCARICOOLIO   'indexprocedure scarico olio
        AIRPURGE
        VACUUM
        CHARGE
        REPLACEFILTER
        TANKREFILL       '10
        FLUSH
        TARATUREVELOCI      'taratura velocità compressore
        CHANGEVACUUMOIL    '13
        TESTPRESSIONI
        SCARICOOLIOMANUALE
        TESTELIO            '16
        AUTOMATIC
        TARATURETEMPERATURA
        TESTIN              '19 'stato di test
        COLLAUDO            '20 'stato di collaudo
        TANKFILL            '21   'riempimento serbatoio
        SETTANK_TARE        '22 'taratura peso serbatoio
        CAL_UL              '23 'taratura celle di carico setulcal
        CALIBRATION_CHECK   '24 'controllo del serbtaoio ed impostazione dati di collaudo e test
        HOSEFLUSH           '25   'flush delle capienze con recupero del circuito refri
        CHPTEST             '26 'test di alta pressione (new 2017)
        last    'ultimo x farlo bolse
    End Enum
    'x chiamare la specifica fase dalla schermata
    Public Enum IOPRM
        SERVICE_SERVICE
        SERVICE_INSTALL
        SERVICE_STARTUP
        SERVICE_AIRPURGE
    End Enum

#End Region


#Region "INGRESSI / USCITE"


    '#################################################################
    '# ID degli IO digitali
    '#################################################################
    Public Enum IODIG

        ''' <summary>
        ''' EV01 to EV18 are 0 to 17, COMP 18 and PUMP 19; io_Notify sends one of these as 2 to the
        ''' power of its value, e.g. EV04 (3) as 8 and PUMP as 524288, which fits in an Integer.
        ''' </summary>
        EV01
        EV02
        EV03
        EV04
        EV05
        EV06
        EV07
        EV08
        EV09
        EV10
        EV11
        EV12
        EV13
        EV14
        EV15
        EV16
        EV17
        EV18

        COMP
        PUMP

        last
    End Enum

    Public Enum ADCVAL
        ''' <summary>
        ''' B1 to B4 (0 to 3) also index gauTare; T1_EXT is 9 and T3_BOMBOLA 11, so last = 12
        ''' matches the 12 slots of gauAdc.
        ''' </summary>
        B1_REFRIGERANTE
        B2_OLIOIN
        B3_OLIOOUT
        B4_TRACCIANTE
        P1_LP          '4
        P2_SEPARATORE
        P3_BOMBOLA   '6
        P4_none
        P5_none
        T1_EXT       '9
        T2_none
        T3_BOMBOLA

        last
    End Enum

    ''' <summary>
    ''' VALORE1 to VALORE10 are 0 to 9, the ten gauDat slots, and PRESSIONE_CALCOLATA_LEGGE is
    ''' another name for slot 0.
    ''' </summary>
    Public Enum DATVAL
        VALORE1
        VALORE2
        VALORE3
        VALORE4
        VALORE5
        VALORE6
        VALORE7
        VALORE8
        VALORE9
        VALORE10

        last   '10
        PRESSIONE_CALCOLATA_LEGGE = VALORE1    'manual air purge: the pressure the law gives
    End Enum

#End Region


    'ingressi e uscite delle procedure TO THE APPLICATION LAYER
    Public Enum PCID
        ''' <summary>
        ''' NONE 0, OK 1, ABORT 2, ABORT_HP 3; ERRORS and FSID take ABORT and last from here, so
        ''' these values must stay fixed.
        ''' </summary>
        NONE
        OK
        ABORT
        ABORT_HP

        last
    End Enum

    ''' <summary>
    ''' Codes of recovery and tank refill: the tank-full and tank-empty errors, and the results a
    ''' PROCEDURECOMPLETE carries beyond PCID (refrigerant loss, Asanet abort).
    ''' </summary>
    Public Enum ERRORS
        ''' <summary>
        ''' Values: ERROR_RFFULL 46, CAMERA_VACUM 47, ERROR_ABORT_USER 2, ERROR_RFLOSS 4 and
        ''' ERROR_ABORT_ASANET 5; the last two sit just past PCID so they do not clash with OK,
        ''' ABORT or ABORT_HP.
        ''' </summary>
        ERROR_RFFULL = EWID.TANKFULL
        CAMERA_VACUM = EWID.TANKEMPTY
        ERROR_ABORT_USER = PCID.ABORT
        ERROR_RFLOSS = PCID.last
        ERROR_ABORT_ASANET = PCID.last + 1
    End Enum
    
    ''' <summary>
    ''' Resets only gauAdc: indexes 0 to 11 get a = GIOVAL_INIT and s = 0, while gauDat and gauTare
    ''' keep whatever they held.
    ''' </summary>
    Public Sub io_Init()
        Dim i As Integer

        For i = 0 To ADCVAL.last - 1
            gauAdc(i).a = GIOVAL_INIT
            gauAdc(i).s = 0
        Next
    End Sub

    'ID deve cambiare significato pu in sono dette leggi tecnologiche
    Public Function io_AdcValGets(ByVal id As ADCVAL) As String
        ' Formats the stored value gauAdc(id).s through app_ValVideo with the dimension of its
        ' sensor kind; the refrigerant cell uses DIMENSION.PESOK05 here, while io_AdcUdmGets
        ' reports DIMENSION.PESOK for it. Only the pressure sensors differ in the last argument
        ' (2, 1, 0, 3, 4), and an id without a case, such as ADCVAL.last, gives "-.--".
        Dim s As String

        s = "-.--"
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                s = app_ValVideo(DIMENSION.PESOK05, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.B2_OLIOIN   'unità di misura in kg
                s = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.B3_OLIOOUT   'unità di misura in kg
                s = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.B4_TRACCIANTE   'unità di misura in kg
                s = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.P1_LP    'pressione x selezione fisica bar e psi
                s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, False, -1, 2)
            Case ADCVAL.P2_SEPARATORE    'pressione x selezione fisica bar e psi
                s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, False, -1, 1)
            Case ADCVAL.P3_BOMBOLA    'pressione x selezione fisica bar e psi
                s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.P4_none   'appare nello stato se attivato il sensore
                s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, False, -1, 3)
            Case ADCVAL.P5_none   'appare nello stato se attivato il sensore
                s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, False, -1, 4)
            Case ADCVAL.T1_EXT    'temperatura x selezione fisica frenh e cent
                s = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.T2_none    'temperatura x selezione fisica fr e cent
                s = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(id).s, False, -1, 0)
            Case ADCVAL.T3_BOMBOLA    'temperatura x selezione fisica fr e cent
                s = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(id).s, False, -1, 0)
        End Select
        Return s
    End Function

    'ID deve cambiare significato pu in sono dette leggi tecnologiche
    Public Function io_AdcUdmGets(ByVal id As ADCVAL) As String
        ' Unit text for the ids io_AdcValGets formats, one DIMENSION per sensor kind; an id
        ' without a case gives "-".
        Dim s As String
        s = "-"

        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                s = app_GetsUdm(DIMENSION.PESOK)
            Case ADCVAL.B2_OLIOIN   'unità di misura in kg
                s = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.B3_OLIOOUT   'unità di misura in kg
                s = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.B4_TRACCIANTE   'unità di misura in kg
                s = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.P1_LP    'pressione x selezione fisica bar e psi
                s = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P2_SEPARATORE    'pressione x selezione fisica bar e psi
                s = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P3_BOMBOLA    'pressione x selezione fisica bar e psi
                s = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P4_none   'appare nello stato se attivato il sensore
                s = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P5_none   'appare nello stato se attivato il sensore
                s = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.T1_EXT    'temperatura x selezione fisica fr e cent
                s = app_GetsUdm(DIMENSION.TEMPERATURA)
            Case ADCVAL.T2_none    'temperatura x selezione fisica fr e cent
                s = app_GetsUdm(DIMENSION.TEMPERATURA)
            Case ADCVAL.T3_BOMBOLA    'temperatura x selezione fisica fr e cent
                s = app_GetsUdm(DIMENSION.TEMPERATURA)
        End Select
        Return s
    End Function


    'Id deve cambiare significato poi in sono dette leggi tecnologiche
    Public Function io_AdcNameGets(ByVal id As ADCVAL) As String
        ' Fixed English labels written as literals, with no translation step; an id without a case
        ' gives "-".
        Dim s As String

        s = "-"
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                s = "(C)Refrigerant"
            Case ADCVAL.B2_OLIOIN
                s = "(C)InOil"
            Case ADCVAL.B3_OLIOOUT
                s = "(C)OutOil"
            Case ADCVAL.B4_TRACCIANTE
                s = "(C)Dye"
            Case ADCVAL.P1_LP
                s = "(P)Lp"
            Case ADCVAL.P2_SEPARATORE
                s = "(P)Accumulator"
            Case ADCVAL.P3_BOMBOLA
                s = "(P)Tank"
            Case ADCVAL.P4_none
                s = "(P)none1"
            Case ADCVAL.P5_none
                s = "(P)none2"
            Case ADCVAL.T1_EXT
                s = "(T)Ext"
            Case ADCVAL.T2_none
                s = "(T)none"
            Case ADCVAL.T3_BOMBOLA
                s = "(T)Tank"
        End Select

        Return s
    End Function

    'descrizione a gruppi per costruzione dello stato gruppi di IO con la stessa attenzione 
    Public Function io_DigNameGets(ByVal id As IODIG) As String
        ' Fixed English labels for the outputs; EV17 and EV18 both read "not used", and ids
        ' without a case, such as IODIG.last, give "-".
        Dim s As String

        s = "-"
        Select Case id
            Case IODIG.EV01
                s = "Normal discharge solenoid"
            Case IODIG.EV02
                s = "Hs Discharge solenoid"
            Case IODIG.EV03
                s = "Oil inject solenoid"
            Case IODIG.EV04
                s = "Deep recover solenoid"
            Case IODIG.EV05
                s = "High-side charge solenoid"
            Case IODIG.EV06
                s = "Low-side charge solenoid"
            Case IODIG.EV07
                s = "High-side inlet solenoid"
            Case IODIG.EV08
                s = "Vacuum solenoid"
            Case IODIG.EV09
                s = "Low-side inlet solenoid"
            Case IODIG.EV10
                s = "Recover solenoid"
            Case IODIG.EV11
                s = "Tank fill solenoid"
            Case IODIG.EV12
                s = "Power charge solenoid"
            Case IODIG.EV13
                s = "Oil return solenoid"
            Case IODIG.EV14
                s = "Oil drain solenoid"
            Case IODIG.EV15
                s = "Air purge solenoid"
            Case IODIG.EV16
                s = "Dye solenoid"
            Case IODIG.EV17
                s = "not used"
            Case IODIG.EV18
                s = "not used"
            Case IODIG.COMP
                s = "Compressor solenoid"
            Case IODIG.PUMP
                s = "Vacuum pump solenoid"

        End Select

        Return s
    End Function

    ''' <summary>
    ''' Formats a reading as plain text without units: load cells B2 to B4 as whole numbers, B1 with
    ''' three decimals whose last digit is 0 or 5, and every other sensor with two decimals;
    ''' String.Format uses the current culture for the decimal separator.
    ''' </summary>
    Public Function Io_strConvert(ByVal id As ADCVAL, Optional ByVal s As Single = -999999, Optional ByVal blnUsaTara As Boolean = False) As String
        Dim sngVal As Single
        Dim resto As Integer
        Dim word As String
        Dim l As Long

        sngVal = gauAdc(id).s
        ' -999999 marks the omitted argument: any other s replaces the stored reading, so the
        ' exact value -999999 cannot be formatted through s.
        If s <> -999999 Then sngVal = s

        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                ' With blnUsaTara the tare of the same cell in gauTare is subtracted and a
                ' negative net is raised to 0, e.g. 0.4 with a tare of 0.5 gives 0; without it the
                ' gross value is shown.
                If blnUsaTara Then
                    'mod.14/10/2015 abbiamo deciso di toglierela tara alla lettura per non dare fastidio all'utente finale
                    sngVal = sngVal - gauTare(id).sngTara
                    If sngVal < 0 Then
                        sngVal = 0
                    End If
                End If
                ' Worked example: 1.237 gives l = 1237 and resto = 7, then 1237 \ 10 = 123 and 123
                ' / 100 = 1.23, formatted as "1.23" and followed by "5", so the text is "1.235";
                ' for 1.232 resto is 2 and the text is "1.230". The Single is rounded to a whole
                ' number as it is stored in the Long.
                l = sngVal * 1000
                resto = l Mod 10
                word = CStr(String.Format("{0:F2}", (l \ 10) / 100) & IIf(resto < 5, "0", "5"))
            Case ADCVAL.B2_OLIOIN
                If blnUsaTara Then
                    'mod.14/10/2015 abbiamo deciso di toglierela tara alla lettura per non dare fastidio all'utente finale
                    sngVal = sngVal - gauTare(id).sngTara
                    If sngVal < 0 Then
                        sngVal = 0
                    End If
                End If
                ' F0 rounds to a whole number, e.g. 12.6 gives "13".
                word = CStr(String.Format("{0:F0}", sngVal))
            Case ADCVAL.B3_OLIOOUT
                If blnUsaTara Then
                    'mod.14/10/2015 abbiamo deciso di toglierela tara alla lettura per non dare fastidio all'utente finale
                    sngVal = sngVal - gauTare(id).sngTara
                    If sngVal < 0 Then
                        sngVal = 0
                    End If
                End If
                word = CStr(String.Format("{0:F0}", sngVal))
            Case ADCVAL.B4_TRACCIANTE
                If blnUsaTara Then
                    'mod.14/10/2015 abbiamo deciso di toglierela tara alla lettura per non dare fastidio all'utente finale
                    sngVal = sngVal - gauTare(id).sngTara
                    If sngVal < 0 Then
                        sngVal = 0
                    End If
                End If
                word = CStr(String.Format("{0:F0}", sngVal))
            ' The tank pressure and every other id take two decimals from the stored or given
            ' value, with no tare applied.
            Case ADCVAL.P3_BOMBOLA
                word = CStr(String.Format("{0:F2}", sngVal))
            Case Else
                word = CStr(String.Format("{0:F2}", sngVal))
        End Select

        Return word
    End Function

    'AC H
    <DllImport("AC788lib.dll", EntryPoint:="eac_InitLibrary")>
    Private Function eac_InitLibrary(ByVal mode As Integer, ByRef verMajor As Integer, ByRef verMinor As Integer) As IntPtr
    End Function


    ''' <summary>
    ''' Returns the library's pointer result and fills intVerMaj and intVerMin through the ByRef
    ''' arguments; if the call throws, the result is 1 rather than Err.Number as in the other
    ''' wrappers.
    ''' </summary>
    Public Function io_InitLibrary(ByVal mode As Integer, ByRef intVerMaj As Integer, ByRef intVerMin As Integer) As IntPtr
        Dim np As IntPtr
        Try
            np = eac_InitLibrary(mode, intVerMaj, intVerMin)
        Catch ex As Exception
            np = 1
            ' In a VB Catch block Err is filled from the caught exception, so Err.Number and
            ' Err.Description describe it; the text goes to logApp.txt and then to a modal message
            ' box that holds the calling thread until it is closed.
            gstrDbgLog = "EX! eac_InitLibrary() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return np
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_ReadConfiguration")>
    Private Function eac_ReadConfiguration(ByVal mode As Integer) As Integer
    End Function

    Public Function io_Readconfiguration(ByVal mode As Integer) As Integer
        Dim l As Integer
        Try
            l = eac_ReadConfiguration(0)
        Catch ex As Exception
            ' Err.Number is a nonzero VB error code, which a caller cannot tell apart from a
            ' nonzero library result by value alone; the same holds for every wrapper below that
            ' returns an Integer.
            l = Err.Number
            gstrDbgLog = "EX! eac_ReadConfiguration() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_SetupMainThread")>
    Private Function eac_SetupMainThread(ByVal mode As Integer) As Integer
    End Function

    Public Function io_SetupMainThread(ByVal mode As Integer) As Integer
        Dim l As Integer
        Try
            l = eac_SetupMainThread(0)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_SetupMainThread() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_SetMemoryAdcVal")>
    Private Function eac_SetMemoryAdcVal(ByRef p As UDT_IOVAL, ByVal id As Integer) As Integer
    End Function

    ''' <summary>
    ''' umsg crosses by reference, so anything the library writes into it during the call lands in
    ''' the caller's variable, including a gauAdc or gauDat element passed directly.
    ''' </summary>
    Public Function io_SetMemoryAdcVal(ByRef umsg As UDT_IOVAL, ByVal id As Integer) As Integer
        Dim l As Integer
        Try
            l = eac_SetMemoryAdcVal(umsg, id)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_SetMemoryAdcVal() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_SetMemoryDatVal")>
    Private Function eac_SetMemoryDatVal(ByRef p As UDT_IOVAL, ByVal id As Integer) As Integer
    End Function

    Public Function io_SetMemoryDatVal(ByRef umsg As UDT_IOVAL, ByVal id As Integer) As Integer
        Dim l As Integer
        Try
            l = eac_SetMemoryDatVal(umsg, id)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_SetMemoryDatVal() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function


    <DllImport("AC788lib.dll", EntryPoint:="eac_EndThread")>
    Private Function eac_EndThread() As Integer
    End Function

    Public Function io_EndThreadDll() As Integer
        Dim l As Integer
        Try
            l = eac_EndThread()
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_EndThread() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_PilotaThread")>
    Private Function eac_PilotaThread(ByVal come As Integer) As Integer
    End Function

    ''' <summary>
    ''' The Boolean is sent as 1 for True and 0 for False.
    ''' </summary>
    Public Function io_VaiThread(ByVal come As Boolean) As Integer
        Dim l As Integer
        Try
            If come = True Then
                l = eac_PilotaThread(1)
            Else
                l = eac_PilotaThread(0)
            End If
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_PilotaThread() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_GoProcedure")>
    Private Function eac_GoProcedure(ByVal come As Integer, ByVal param As Integer) As Integer
    End Function

    ''' <summary>
    ''' The IOPROC member goes out as its integer position, e.g. IOPROC.VACUUM as 7, with param 0
    ''' when it is not given.
    ''' </summary>
    Public Function io_GoProcedure(ByVal quale As IOPROC, Optional ByVal param As Integer = 0) As Integer
        Dim l As Integer
        Try
            l = eac_GoProcedure(quale, param)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_GoProcedure() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_Notify")>
    Private Function eac_Notify(ByVal cosa As Integer, ByVal param1 As Integer, ByVal param2 As Integer, ByVal param3 As Integer) As Integer
    End Function

    Public Function io_Notify(ByVal cosa As IONOTIFY, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
        Dim l As Integer

        ' For IODIG with NMIODIG.ONE, p2 arrives as an output number and leaves as a one-bit mask,
        ' e.g. 5 becomes 32; with MASK, or any other kind of notify, p2 is sent unchanged. The
        ' power is a Double narrowed to Integer before the Try, so p2 must stay below 31 or the
        ' overflow reaches the caller.
        If cosa = IONOTIFY.IODIG Then
            If p1 = NMIODIG.ONE Then
                p2 = 2 ^ p2
            End If

        End If
        Try

            l = eac_Notify(cosa, p1, p2, p3)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_Notify() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function


    ''' <summary>
    ''' VALUE is 0, ADCVAL 1 and VALUEDEF 2, sent as those integers by io_GetData and io_SetData.
    ''' </summary>
    Public Enum TYPEDATA
        VALUE   'value di questo tipo viene una struttura di due variabili singole
        ADCVAL    '
        VALUEDEF   'pu essere di più tipi
        last
        ' Other names the callers give VALUE: the IOSETUPVAL values by index (tares, counters,
        ' run times, filter weight).
        APP = VALUE
        SETUP = VALUE
        cnt = VALUE
        i = VALUE
        INT = VALUE
        VF = VALUE
        AD_INT = VALUE
        DEFAULT3 = VALUE
        TOTEM = VALUE
    End Enum

    <DllImport("AC788lib.dll", EntryPoint:="eac_GetData")>
    Private Function eac_GetData(ByVal type As Integer, ByVal quale As Integer, ByRef f0 As Single, ByRef f1 As Single) As Integer
    End Function

    ''' <summary>
    ''' s0 and s1 are passed by reference, so the library writes its two values straight into the
    ''' caller's variables.
    ''' </summary>
    Public Function io_GetData(ByVal type As TYPEDATA, ByVal quale As Integer, ByRef s0 As Single, ByRef s1 As Single) As Integer
        Dim l As Integer
        Try
            l = eac_GetData(type, quale, s0, s1)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_GetData() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_SetData")>
    Private Function eac_SetData(ByVal type As Integer, ByVal quale As Integer, ByVal f0 As Single, ByVal f1 As Single) As Integer
    End Function

    ''' <summary>
    ''' s1 defaults to -1 and is sent as given, so a call with one value still passes -1 as the
    ''' second.
    ''' </summary>
    Public Function io_SetData(ByVal type As TYPEDATA, ByVal quale As Integer, ByVal s0 As Single, Optional ByVal s1 As Single = -1) As Integer
        Dim l As Integer
        Try
            l = eac_SetData(type, quale, s0, s1)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_SetData() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function


    <DllImport("AC788lib.dll", EntryPoint:="eac_SetValue")>
    Private Function eac_SetValue(ByVal quale As Integer, ByVal val As Single) As Integer
    End Function

    'x valore
    Public Function io_SetValue(ByVal quale As IOTODLL, ByVal val As Single) As Integer
        ' quale goes as its IOTODLL position (AD_USER 0 to AD_FLOATVALUE4 4) and val as a Single,
        ' e.g. AD_USER_ESC as 2.
        Dim l As Integer
        Try
            l = eac_SetValue(quale, val)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_SetValue() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return l
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="eac_GetString")>
    Private Function eac_GetString(ByVal quale As Integer, ByRef s As String) As Integer
    End Function
    'x valore
    Public Function io_GetString(ByVal quale As Integer, ByRef s As String) As String
        ' The library writes into a buffer of 251 spaces; after the call trailing null characters
        ' are trimmed and the same text is stored in s and returned. The library's integer result
        ' is not passed on, and after an exception the buffer text is still returned.
        Dim i, l As Integer
        Dim word As String

        word = New String(" "c, 251)

        Try
            l = eac_GetString(quale, word)
        Catch ex As Exception
            l = Err.Number
            gstrDbgLog = "EX! eac_GetString() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try

        s = word.TrimEnd(Chr(0))
        Return s

    End Function


    <DllImport("AC788lib.dll", EntryPoint:="eac_IoUtility")>
    Private Function eac_IoUtility(ByVal quale As Integer, ByRef p0 As Byte, ByRef p1 As UShort, ByRef p2 As UShort, ByRef p3 As UShort) As Integer
    End Function
    'x valore
    Public Function io_IoUtility(ByVal quale As IOUTILITY, Optional ByRef s As String = "", Optional ByRef i1 As Integer = -1, Optional ByRef i2 As Integer = -1, Optional ByRef i3 As Integer = -1) As Integer
        ' Each code packs the byte and the three UShort references the library takes in its own
        ' way, and the optional ByRef arguments carry results back to a caller that passes
        ' variables.
        Dim l As Integer
        Dim i0, intLen As Integer
        Dim u1, u2, u3 As UShort
        Dim _p0, _p1 As Byte

        l = 0
        ' The result starts at 0, which is what a code with no branch, such as RESET, returns
        ' without any library call.
        io_IoUtility = l
        Select Case quale
            Case IOUTILITY.LCDON, IOUTILITY.LCDOFF, IOUTILITY.BUZZERON, IOUTILITY.BUZZEROFF, IOUTILITY.BEEP, IOUTILITY.BEEP_ERR, IOUTILITY.CLOSE, _
                 IOUTILITY.STRINGTODISPLAY, IOUTILITY.MSGDISPLAY_ON, IOUTILITY.START_PROGRESSBAR, IOUTILITY.unioneOn, IOUTILITY.unioneOff
                Try
                    ' Commands that carry no data send 1 in every slot.
                    l = eac_IoUtility(quale, 1, 1, 1, 1)
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.GETDATE, IOUTILITY.GETTIME

                Try
                    ' The three UShorts come back by reference and are widened into i1, i2 and i3;
                    ' what each holds is decided by the library.
                    l = eac_IoUtility(quale, 1, u1, u2, u3)
                    i1 = u1
                    i2 = u2
                    i3 = u3
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.SETDATE, IOUTILITY.SETTIME

                Try
                    ' i1 to i3 are narrowed to UShort inside the Try, so a value outside 0 to
                    ' 65535, such as the default -1, raises an overflow that is caught and
                    ' reported, and no call is made.
                    u1 = i1
                    u2 = i2
                    u3 = i3
                    l = eac_IoUtility(quale, 1, u1, u2, u3)
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.WRITEEEPROMB
                Dim cr As Char
                Try
                    ' One call per character: character i0 goes to address i1 + i0 as its Asc
                    ' code, e.g. s = "AB" with i1 = 0 writes 65 at 0 and 66 at 1. An empty s makes
                    ' no call and returns 0, the result is that of the last call, and an exception
                    ' stops the loop at that character.
                    intLen = s.Length - 1
                    For i0 = 0 To intLen
                        cr = s.Substring(i0, 1)
                        _p0 = Asc(cr)
                        u1 = i1 + i0
                        l = eac_IoUtility(quale, _p0, u1, 1, 1)
                    Next
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.READEEPROMB
                Dim scr As Char

                Try
                    ' The length of the incoming s sets how many bytes are read, starting at
                    ' address i1, e.g. an 11-character s with i1 = 0 reads addresses 0 to 10. s is
                    ' then rebuilt from only those bytes below 128 that are letters or digits, so
                    ' spaces, punctuation and control bytes are dropped and the result can be
                    ' shorter.
                    intLen = s.Length - 1
                    s = ""
                    For i0 = 0 To intLen
                        u1 = i1 + i0
                        l = eac_IoUtility(quale, _p0, u1, 1, 1)
                        If Char.IsLetterOrDigit(Chr(_p0)) And _p0 < 128 Then
                            scr = Chr(_p0)
                            s = s & scr
                        End If
                    Next
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.ADCCALIBRATION
                ' s must hold a number from 0 to 255, since the conversion happens before the Try
                ' and a non-numeric or out-of-range s throws to the caller. i1 goes in and comes
                ' back through a UShort temporary, and i2 and i3 receive the other two returned
                ' values.
                _p0 = CInt(s)
                Try
                    l = eac_IoUtility(quale, _p0, i1, u2, u3)
                    i2 = u2
                    i3 = u3
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.OUTIODIG
                ' i1 and i2 are narrowed to UShort before the Try, so a negative value or one
                ' above 65535 throws to the caller instead of being reported here.
                u1 = i1
                u2 = i2

                Try
                    l = eac_IoUtility(quale, 1, u1, u2, 1)
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.GETVERSION, IOUTILITY.GW_GETINFOCPU
                Try
                    ' s is cleared first and then set to the returned byte as decimal text, e.g.
                    ' 12 becomes "12"; after a failure it stays empty.
                    s = ""
                    l = eac_IoUtility(quale, _p1, 1, 1, 1)
                    s = CStr(_p1)
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.ABORTIOPROC, IOUTILITY.HOLES, IOUTILITY.TIGRE_RELE, IOUTILITY.U15_dig
                Try
                    ' Math.Max turns a missing -1 into 0; because the arguments are expressions,
                    ' nothing is copied back into i1 or i2, and a value above 65535 still
                    ' overflows inside the Try.
                    l = eac_IoUtility(quale, 1, Math.Max(i1, 0), Math.Max(i2, 0), 1)
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.GETALLIODIG
                Try

                    ' The library result is both stored in gblnEVStatus and returned.
                    l = eac_IoUtility(quale, 1, 1, 1, 1)

                    If l = 0 Then
                        gblnEVStatus = l
                    Else
                        gblnEVStatus = l
                    End If

                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.READADC
                Try
                    ' i1 crosses through a UShort temporary in both directions; a result of 0 is
                    ' changed to 256, and any other result is returned unchanged.
                    l = eac_IoUtility(quale, 1, i1, 1, 1)
                    If l = 0 Then
                        l = 256
                    Else
                        l = l
                    End If
                Catch ex As Exception
                    l = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & CStr(Err.Number) & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

        End Select
        Return l
    End Function

    'scrive un messaggio x il debug
    Public Sub io_DebugString(ByVal str As String, Optional ByVal blnWriteDisk As Boolean = False)
        Dim l As Integer

        ' Without blnWriteDisk the text is dropped; with it, the result of DbgWriteLog is not
        ' passed on.
        If blnWriteDisk = True Then
            l = DbgWriteLog(str)
        End If

    End Sub

    Private Function DbgWriteLog(ByVal strS As String) As Integer
        Dim DbgLog As System.IO.StreamWriter
        Dim l As Integer

        Try
            ' Opens, writes and closes the file on every call; the name is joined straight to
            ' App.strPath, so that path must end with a separator. A failure shows a message box
            ' and returns Err.Number.
            DbgLog = System.IO.File.AppendText(App.strPath & "logApp.txt")
            DbgLog.WriteLine(strS)
            DbgLog.Close()
            l = 0
        Catch ex As Exception
            l = Err.Number
            MessageBox.Show("DbgWriteLog() Error " & CStr(Err.Number) & vbCrLf & Err.Description)
        End Try
        Return l
    End Function


#Region "Procedura di Beep"

    Private Sub TimerEventBeep(ByVal myObject As Object, ByVal myEventArgs As EventArgs)
        ' Steps a counter kept across ticks: ticks 0, 3 and 5 switch the buzzer on, ticks 1, 2 and
        ' 4 switch it off, and tick 6 switches it off, sets the counter to 255 and stops the
        ' timer. At 200 ms per tick this gives three 200 ms beeps, with a double gap after the
        ' first, over about 1.2 s.
        Static contatore_x_tempo_off As Byte = 0
        Dim s As String
        Dim r, l0, h0 As Integer
        Dim ris As Boolean

        'su off
        Select Case contatore_x_tempo_off
            Case 0
                io_IoUtility(IOUTILITY.BUZZERON)
            Case 1, 2
                io_IoUtility(IOUTILITY.BUZZEROFF)
            Case 3
                io_IoUtility(IOUTILITY.BUZZERON)
            Case 4
                io_IoUtility(IOUTILITY.BUZZEROFF)
            Case 5
                io_IoUtility(IOUTILITY.BUZZERON)
            Case Else
                io_IoUtility(IOUTILITY.BUZZEROFF)
                contatore_x_tempo_off = 255
                tmrBeep.Enabled = False
        End Select

        ' 255 is above 5, so after the last tick the counter wraps to 0, ready for the next alarm;
        ' values 0 to 5 step up by one.
        If contatore_x_tempo_off > 5 Then
            contatore_x_tempo_off = 0
        Else
            contatore_x_tempo_off = contatore_x_tempo_off + 1
        End If
    End Sub

    Public Sub io_AlarmBeep()
        Static blnStart As Boolean = True

        ' Returns at once when the setting in gauIni(10) is "0". The handler is attached on the
        ' first call only, since a second attachment would run TimerEventBeep twice per tick and
        ' play the pattern at double speed; a call while the timer runs does nothing, so an alarm
        ' in progress is not restarted.
        If gauIni(10).Val = "0" Then Exit Sub
        If blnStart = True Then
            blnStart = False
            AddHandler tmrBeep.Tick, AddressOf TimerEventBeep
        End If

        If Not tmrBeep.Enabled Then
            tmrBeep.Interval = 200
            tmrBeep.Enabled = True
        End If

    End Sub

    Public Sub io_ProcHalfEndBeep()

        ' Blocks the calling thread for 2.3 s (300 ms on, 600 off, 1400 on); DoEvents before and
        ' after lets pending window messages run, but none are handled during the sleeps.
        Application.DoEvents()
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        System.Threading.Thread.Sleep(600)
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(1400)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        Application.DoEvents()
    End Sub

    Public Sub io_ProcEndBeep()
        ' Same blocking pattern with one more short beep: 300 ms on, 600 off, 300 on, 600 off,
        ' 1400 on, 3.2 s in all.
        Application.DoEvents()
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        System.Threading.Thread.Sleep(600)
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        System.Threading.Thread.Sleep(600)
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(1400)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        Application.DoEvents()
    End Sub

#End Region
    Public Function io_IniWriteValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
        Dim i As Integer
        Dim ris As Boolean
        ' Returns the library's Boolean, or False when the call throws.
        ris = True

        Try
            ris = eac_IniWriteValueString(strFile, strSection, strKey, strValue)
        Catch ex As Exception
            i = Err.Number
            gstrDbgLog = "EX! eac_IniWriteValueString() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
            ris = False
        End Try

        Return ris
    End Function
    <DllImport("AC788lib.dll", EntryPoint:="eac_IniWriteValueString")>
    Private Function eac_IniWriteValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
    End Function

    '##################################
    '# leggo commento x traduzione
    '##################################
    Public Function io_IniGetValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String) As String
        Dim i, l As Integer
        Dim word As String
        Dim ris As Boolean

        ' The library's Boolean result is not used: callers get only the buffer with trailing null
        ' characters removed. Trailing spaces are not trimmed, so a buffer the library leaves
        ' untouched comes back as 251 spaces, and after an exception the result is that same
        ' buffer.
        word = New String(" "c, 251)
        io_IniGetValueString = ""
        Try
            ris = eac_IniGetValueString(strFile, strSection, strKey, word)
        Catch ex As Exception
            i = Err.Number
            gstrDbgLog = "EX! eac_IniGetValueString() Error " & CStr(Err.Number) & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        word = word.TrimEnd(Chr(0))
        io_IniGetValueString = word

    End Function


    <DllImport("AC788lib.dll", EntryPoint:="eac_IniGetValueString")>
    Private Function eac_IniGetValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByRef strValue As String) As Boolean
    End Function

#Region "//################# GESTIONE DEL CELLULARE SAMSUNG---CODICE BLUETOOTH <BLUETOOTH_PIN>##########################"
    'x la connessione al cellulare
    <DllImport("AC788lib.dll", EntryPoint:="BT_CONNECT")>
    Public Function BT_CONNECT(ByVal lngAddressDevice As ULong, ByVal strNameDevice As String) As Short
    End Function

    ''' <summary>
    ''' The Bluetooth entry points are declared with no Try wrapper, so a missing library or entry
    ''' point reaches the caller as an exception.
    ''' </summary>
    <DllImport("AC788lib.dll", EntryPoint:="BT_DISCONNECT")>
    Public Sub BT_DISCONNECT(ByVal lngAddressDevice As ULong)
    End Sub

    'SETTA IL PUNTAMENTO
    <DllImport("AC788lib.dll", EntryPoint:="BT_SETINQUIRY")>
    Public Sub BT_SETINQUIRY(ByVal lngAddressDevice As ULong)
    End Sub

    'SCRIVE NEL REGISTRO
    <DllImport("AC788lib.dll", EntryPoint:="BT_WRITEREG")>
    Public Function BT_WRITEREG(ByVal lngAddressDevice As ULong) As Short
    End Function

    <DllImport("AC788lib.dll", EntryPoint:="BT_CLEARINQUIRY")>
    Public Sub BT_CLEARINQUIRY()
    End Sub

    <DllImport("AC788lib.dll", EntryPoint:="BT_STOPINQUIRY")>
    Public Function BT_STOPINQUIRY() As Short
    End Function
#End Region


    'funzione per cercare la scheda DSP
    ' **************** DECLARAZIONE FUNZIONI DI AGGIORNAMENTO
    <DllImport("AC788pro_io.dll", EntryPoint:="_1234yfUpdateBootLoaderLogo")>
    Public Function _1234yfUpdateBootLoaderLogo(ByVal FileName As String) As Boolean
    End Function
    ''' <summary>
    ''' Declared directly with no wrapper, like the Bluetooth calls: load failures reach the caller
    ''' as exceptions.
    ''' </summary>
    <DllImport("AC788pro_io.dll", EntryPoint:="_1234yfUpdateOS")>
    Public Function _1234yfUpdateOS(ByVal FileName As String, ByVal bSafe As Boolean) As Boolean
    End Function

    '***********+WF LIBRARY API**************************************************
#Region "WF FUNCTION FROM 1234WF.H FILE"
    ''' <summary>
    ''' Signature of the function the Wi-Fi library calls with a message code, a number and a text,
    ''' which WF_Callback matches; the delegate given to WF_SetCallBack must stay referenced for as
    ''' long as the library may call it, since a collected delegate leaves the library holding a
    ''' dead function pointer.
    ''' </summary>
    Public Delegate Sub WF_READVALUES(ByVal intVal As Integer, ByVal intParam As Integer, ByVal str As String)
    <DllImport("1234WFlib.dll", EntryPoint:="WF_SetCallBack")>
    Public Function WF_SetCallBack(ByVal pf As WF_READVALUES) As Integer
    End Function

    <DllImport("1234WFlib.dll", EntryPoint:="WF_Init")>
    Public Function WF_Init(ByRef blnConnected As Boolean, ByVal s As String) As Integer
    End Function
    <DllImport("1234WFlib.dll", EntryPoint:="WF_DiscoverySSID")>
    Public Sub WF_DiscoverySSID()
    End Sub
    <DllImport("1234WFlib.dll", EntryPoint:="WF_ConnectToSSID")>
    Public Function WF_ConnectToSSID(ByVal szSSID As String, ByVal szKey As String, ByVal intAuthentication As Integer, ByVal intPrivacy As Integer) As Integer
    End Function
    <DllImport("1234WFlib.dll", EntryPoint:="WF_Done")>
    Public Function WF_Done() As Boolean
    End Function
    ''' <summary>
    ''' Both strings go as wide-character pointers to buffers the caller prepares;
    ''' WiFi_GetConnectedSSID sends 256 null characters each and cuts the result at the first null.
    ''' </summary>
    <DllImport("1234WFlib.dll", EntryPoint:="WF_GetCardConnectedSSID")>
    Public Function WF_GetCardConnectedSSID(<MarshalAs(UnmanagedType.LPWStr)> ByVal szWiFiCard As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal szSSID As String) As Integer
    End Function
    <DllImport("1234WFlib.dll", EntryPoint:="WF_ScanSSID")>
    Public Function WF_ScanSSID() As Integer
    End Function

    <DllImport("1234WFlib.dll", EntryPoint:="WF_ConnectSSID")>
    Public Function WF_ConnectSSID(ByVal szSSID As String, ByVal szKey As String, ByVal intAuthentication As Integer, ByVal intPrivacy As Integer) As Integer
    End Function

    <DllImport("1234WFlib.dll", EntryPoint:="WF_RefreshWzc")>
    Public Function WF_RefreshWzc() As Integer
    End Function

    <DllImport("1234WFlib.dll", EntryPoint:="WF_Disconnect")>
    Public Sub WF_Disconnect()
    End Sub

    <DllImport("1234WFlib.dll", EntryPoint:="WF_GetSSIDInfo")>
    Public Function WF_GetSSIDInfo(ByVal szSSID As String, ByRef Rssi As Integer, ByRef Authentication As Integer, ByRef Privacy As Integer) As Integer
    End Function

    <DllImport("1234WFlib.dll", EntryPoint:="WF_GetInfoTcpIp")>
    Public Function WF_GetInfoTcpIp() As Integer
    End Function

    ''' <summary>
    ''' The codes WF_Callback receives: 0 is an error, 1 to 6 build the network lists and 7 to 16
    ''' the TCP/IP list.
    ''' </summary>
    Public Enum WF_MSGCODE
        WF_ERROR = 0
        WF_DISCOVERY_START = 1
        WF_DISCOVERY_FOUNDITEM_AVAILABLE = 2
        WF_DISCOVERY_FOUNDITEM_PREFERRED = 3
        WF_DISCOVERY_AUTHENTICATIONMODE = 4
        WF_DISCOVERY_PRIVACY = 5
        WF_DISCOVERY_END = 6
        WF_TCPIPINFO_START = 7
        WF_TCPIPINFO_FOUNDITEM_AVAILABLE = 8
        WF_TCPIPINFO_DESCRIPTION = 9
        WF_TCPIPINFO_TYPE = 10
        WF_TCPIPINFO_IP = 11
        WF_TCPIPINFO_SUBNETMASK = 12
        WF_TCPIPINFO_GATEWAY = 13
        WF_TCPIPINFO_DHCPENABLE = 14
        WF_TCPIPINFO_MAC_ADDRESS = 15
        WF_TCPIPINFO_END = 16
    End Enum

    'callback della libreria WF
    Public Sub WF_Callback(ByVal intVal As Integer, ByVal intParam As Integer, ByVal str As String)
        ' The indexes persist across calls and point at the last entry added, so each attribute
        ' message (authentication, privacy, description, IP and so on) applies to the newest item
        ' of its list. Example: DISCOVERY_START, FOUNDITEM_AVAILABLE "net1" with 70,
        ' AUTHENTICATIONMODE 4, PRIVACY 4 and DISCOVERY_END leave one entry with signal 70, mode 4
        ' and privacy 4, and gblnWFListReady True.
        Static intIdxAvailable As Integer = -1
        Static intIdxPreferred As Integer = -1
        Static intIdxTcp As Integer = -1

        ' Every message, whatever its code, leaves its raw text and number here.
        gstrWF = str
        gintWFParam = intParam
        Select Case intVal
            Case WF_MSGCODE.WF_DISCOVERY_START
                ' A new scan empties both lists and resets both indexes, so entries from an
                ' earlier scan never mix with the new ones.
                gblnWFListReady = False
                intIdxAvailable = -1
                intIdxPreferred = -1
                gaudtWIFIAvailable = Nothing
                gaudtWIFIPreferred = Nothing
            Case WF_MSGCODE.WF_DISCOVERY_FOUNDITEM_AVAILABLE
                intIdxAvailable = intIdxAvailable + 1
                ' ReDim Preserve copies the array to one slot longer for each network found,
                ' keeping the earlier entries.
                ReDim Preserve gaudtWIFIAvailable(intIdxAvailable)
                gaudtWIFIAvailable(intIdxAvailable).strName = str
                gaudtWIFIAvailable(intIdxAvailable).intSignal = gintWFParam
                gaudtWIFIAvailable(intIdxAvailable).blnOutOfRange = False
                gaudtWIFIAvailable(intIdxAvailable).blnPreferred = False
            Case WF_MSGCODE.WF_DISCOVERY_FOUNDITEM_PREFERRED
                intIdxPreferred = intIdxPreferred + 1
                ReDim Preserve gaudtWIFIPreferred(intIdxPreferred)
                gaudtWIFIPreferred(intIdxPreferred).strName = str
                gaudtWIFIPreferred(intIdxPreferred).intSignal = gintWFParam
                gaudtWIFIPreferred(intIdxPreferred).blnOutOfRange = True
                gaudtWIFIPreferred(intIdxPreferred).blnPreferred = True
            ' Applies only to the available list; preferred entries never receive a mode or
            ' privacy.
            Case WF_MSGCODE.WF_DISCOVERY_AUTHENTICATIONMODE
                gaudtWIFIAvailable(intIdxAvailable).intAutenticationMode = gintWFParam
            Case WF_MSGCODE.WF_DISCOVERY_PRIVACY
                gaudtWIFIAvailable(intIdxAvailable).intPrivacy = gintWFParam
            Case WF_MSGCODE.WF_DISCOVERY_END
                gblnWFListReady = True
            ' An error also marks the list ready, so a waiting reader stops and finds whatever
            ' entries arrived before it.
            Case WF_MSGCODE.WF_ERROR
                gblnWFListReady = True
            Case WF_MSGCODE.WF_TCPIPINFO_START
                intIdxTcp = -1
                gaudtTCPInfo = Nothing
            Case WF_MSGCODE.WF_TCPIPINFO_FOUNDITEM_AVAILABLE
                intIdxTcp = intIdxTcp + 1
                ReDim Preserve gaudtTCPInfo(intIdxTcp)
                gaudtTCPInfo(intIdxTcp).strName = str
            Case WF_MSGCODE.WF_TCPIPINFO_DESCRIPTION
                gaudtTCPInfo(intIdxTcp).strDescription = str
            Case WF_MSGCODE.WF_TCPIPINFO_IP
                gaudtTCPInfo(intIdxTcp).strIP = str
            Case WF_MSGCODE.WF_TCPIPINFO_GATEWAY
                gaudtTCPInfo(intIdxTcp).strGateway = str
            Case WF_MSGCODE.WF_TCPIPINFO_SUBNETMASK
                gaudtTCPInfo(intIdxTcp).strSubnetMask = str
            Case WF_MSGCODE.WF_TCPIPINFO_TYPE
                gaudtTCPInfo(intIdxTcp).strType = str
            Case WF_MSGCODE.WF_TCPIPINFO_DHCPENABLE
                ' Any nonzero number means DHCP is on.
                gaudtTCPInfo(intIdxTcp).blnDhcpEnabled = CBool(IIf(gintWFParam <> 0, True, False))
            Case WF_MSGCODE.WF_TCPIPINFO_MAC_ADDRESS
                gaudtTCPInfo(intIdxTcp).strMacAddress = str
            ' Ends the TCP/IP list with no further action; no flag marks that list complete.
            Case WF_MSGCODE.WF_TCPIPINFO_END
        End Select
    End Sub

    ''' <summary>
    ''' Starts the list the next scan fills (WF_DISCOVERY_START or WF_TCPIPINFO_START), as the
    ''' library's own start message does.
    ''' </summary>
    Public Function WF_Callback(ByVal intVal As Integer) As Integer
        ' Any other code acts like the library message of that code with number 0 and an empty
        ' text, e.g. WF_DISCOVERY_FOUNDITEM_AVAILABLE would add an unnamed entry with signal 0.
        WF_Callback(intVal, 0, "")
        Return 0
    End Function

    'legge la scheda e la rete wifi connessa
    Public Sub WiFi_GetConnectedSSID()
        Dim i As Integer
        Dim strCard As String
        Dim strSSID As String

        ' Buffers of 256 nulls receive the names, and the status decides what is kept: below 0
        ' both stay "(none)", 0 fills only the card name, above 0 also fills the network name and
        ' sets gblnWFIsConnected; each name is the text up to its first null.
        strCard = New String(Chr(0), 256)
        strSSID = New String(Chr(0), 256)
        gintWFStatus = WF_GetCardConnectedSSID(strCard, strSSID)
        gstrWFCardName = "(none)"
        gstrWFSSIDConnected = "(none)"
        gblnWFIsConnected = False
        If gintWFStatus >= 0 Then
            i = strCard.IndexOf(Chr(0))
            gstrWFCardName = strCard.Substring(0, i)
            If gintWFStatus > 0 Then
                i = strSSID.IndexOf(Chr(0))
                gstrWFSSIDConnected = strSSID.Substring(0, i)
                gblnWFIsConnected = True
            End If
        End If
    End Sub
#End Region '## blocco WF function


End Module
