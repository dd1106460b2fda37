' Loads one per-language resource DLL, keeps its module handle in hLng and serves interface
' strings from it by numeric id through the Win32 LoadString call. lng_Init builds the DLL path
' from the current gidLngg, loads it and then sets modApp.gCodePage for the printer.
' lng_ChangeLanguage frees the current handle before loading the DLL for the new gidLngg. lng_Gets
' reads whatever hLng holds at call time, so a language must be loaded first; otherwise it returns
' the enum member's name with a marker prefix. lng_SetFont resets gstrFontUsed and broadcasts a
' font change to the system.
Option Strict On
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' State shared by every routine here: hLng is written by LoadLanguage and lng_UnLoadLanguage and
''' read by lng_Gets, while gidLngg picks which DLL the load routines open.
''' </summary>
Module modLingue

    ''' <summary>
    ''' Module handle of the loaded language DLL. Zero makes lng_Gets return "!"-prefixed enum
    ''' names. LoadLanguage and lng_UnLoadLanguage also store the marker value 1, which callers of
    ''' LoadLanguage treat as a failed load.
    ''' </summary>
    Private hLng As IntPtr

    '------------- Win32 satndard function call --------------------
    <DllImport("coredll.dll", EntryPoint:="SendMessage")> _
    Private Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As IntPtr) _
    As Boolean
    End Function
    ''' <summary>
    ''' lpBuffer is filled with at most nBufferMax characters; the return value is the number
    ''' copied, and 0 when the id is not in the module's string table.
    ''' </summary>
    Private Declare Function LoadString Lib "coredll.dll" _
    (ByVal hInstance As IntPtr, ByVal uID As UInteger, ByVal lpBuffer As StringBuilder, _
    ByVal nBufferMax As Integer) As Integer
    ''' <summary>
    ''' LoadLibrary returns IntPtr.Zero when the file cannot be loaded, and FreeLibrary releases the
    ''' handle it returned.
    ''' </summary>
    Private Declare Function LoadLibrary Lib "coredll.dll" Alias _
        "LoadLibrary" (ByVal lpFileName As String) As IntPtr

    Private Declare Function FreeLibrary Lib "coredll.dll" Alias _
        "FreeLibrary" (ByVal hInstance As IntPtr) As Boolean


    ''' <summary>
    ''' The member name, not its number, becomes the DLL file name (EN gives "EN.dll"), so it has to
    ''' be set before lng_Init or lng_ChangeLanguage runs.
    ''' </summary>
    Public gidLngg As LNGG = LNGG.EN

    ''' <summary>
    ''' Reset to "Arial" by lng_SetFont.
    ''' </summary>
    Public gstrFontUsed As String = "Arial"


    ''' <summary>
    ''' Members are numbered from 0 in order (IT = 0, EN = 1, ... RO = 20, last = 21, IND = 22).
    ''' ToString of a member is used as the DLL file name, so renaming a member renames the file
    ''' that gets loaded.
    ''' </summary>
    Public Enum LNGG
        IT
        EN
        DE
        FR
        ES
        PR
        NL
        CZ
        SL
        CR
        GR
        HU
        PL
        SW
        FI
        NO
        DA
        TK
        BG
        RU
        RO
        ''' <summary>
        ''' Boundary member placed after RO and before IND.
        ''' </summary>
        last
        IND         'the updater's last language (IND.dll), after the app's ones
    End Enum

    ''' <summary>
    ''' Resource ids passed straight to LoadString. Numbering starts at IDS_first = 100, and each
    ''' following member is one higher: VERSIONE_MAJ_MIN = 101, Ok = 102, Esc = 103. Inserting or
    ''' removing a member shifts the id of every member after it, so the string tables in every
    ''' language DLL have to follow the same order.
    ''' </summary>
    Public Enum IDS
        IDS_first = 100
        VERSIONE_MAJ_MIN
        Ok
        Esc
        Italiano
        Croato
        Tedesco
        Inglese
        Spagnolo
        Francese
        Greco
        Ungherese
        Olandese
        Polacco
        linguaPR
        Russo
        Yugoslavo
        Selezione_lingue
        Lingua
        impostata
        Impostazione_data_ora
        Data
        Ora
        Dati_errati
        Selezione_metrica
        Sistema_europeo
        Sistema_anglosassone
        Anagrafica
        Garage
        Indirizzo
        Citta
        Tel_Fax
        Web
        Valori_memorizzati
        Numero_di_serie
        Test_filtri
        Verifica_Pressioni_in_corso
        Autopulizia
        Recupero_in_corso
        Pulizia
        Errore_Bombola_Piena
        Errore_Alta_Pressione
        Pressione_di_recupero_bassa
        Controllare_le_connessioni
        Recuperare_ugualmente
        Recupero_annullato
        Recupero_completato
        Refrigerante
        Impostazioni
        Olio
        Funzioni
        DB_Standard
        DB_personale
        Data_Ora
        Metrica
        Luminosita
        Dati_garage
        N_di_serie
        DB_Europa
        DB_Australia
        DB_Truck
        Seleziona_modello
        Inserisci_modello
        Elimina_modello
        Test_pressioni
        Diagnosi
        Carica_bombola
        Riciclo
        Zero_bilancia
        Report
        Aggiorna_DB
        Filtro
        Tarature
        Display
        Uscite
        Ingressi
        Elio
        Servizio
        Scarico_olio
        T_B_Bombola
        T_B_Ingresso_Olio
        T_B_uscita_Olio
        T_B_Tracciante
        T_Trasduttore
        T_T_Bombola
        Lingua_non_disponibile
        Item_non_disponibile
        Attesa_spurgo_aria
        Iniezione_olio
        Controllo_pressione
        Iniezione_tracciante
        Carica_in_corso
        spurgo_aria
        Condizione_ISV
        lato
        Compensazione_tubi
        Equalizzazione_tubi
        Pulizia_tubi
        Errore_pulizia_aria
        Errore_carica_lenta
        Riprovare
        Refrigerante_insuff
        Controllo_olio_boccetto
        Start_per_continuare
        Pressione_troppo_alta
        per_inserire_olio
        Controllo_tracciante_boccetto
        Tracciante
        per_inserire_tracciante
        Premere_Ok_Esc_per_continuare
        Scollegare_tubi_HP
        Scollegare_tubi_LP
        Scollegare_tubi_HP_LP
        LP_selezionato
        Tracciante_non_abilitato
        necessari
        o
        Carica_annullata
        programma
        utente
        Carica_completata
        refigerante
        Attesa_pulizia_filtro
        Peso
        Sostituire_filtro
        e_premere_Ok
        Procedura_annullata
        Procedura_completata
        Errore_scarico_olio_2
        Scarico_fallito
        Scarico_completato
        Inserire_quantita_di_carica
        Riempimento_bombola_in_corso
        Caricato
        Attendere_pulizia
        Sorgente_serbatoio_vuoto
        Carica_troppo_alta
        max
        Il_valore_non_e_corretto
        Taratura_annullata
        Taratura_completata
        Controllo_olio
        Cambio_olio
        Rimanente
        sec
        Pulizia_unita
        Scarico_olio_usato
        Scaricare_con_OK_e_ESC
        Controllo_pressioni
        Tempo_di_vuoto
        Inserire_il_tempo_di_vuoto
        min
        Vuoto
        Pausa_Vuoto
        OK_per_Continuare_ESC_per_uscire
        Test_tenuta
        Vuoto_cancellata
        Olio_fuori_limite
        ore
        Sostituire
        Scarico_vecchio_olio
        Aggiungere
        di_olio
        Controllare_collegamenti
        Test_tenuta_fallito
        Vuoto_annullato
        Vuoto_completato
        Tempo_Vuoto
        Modello_Selezionato
        ON_
        OFF
        Setup_valori
        Setup_applicazione
        No
        Si
        non_disponibile
        Applicazione_sara_terminata
        Errore
        Pressione_B
        Ingresso_Olio
        Uscita_Olio
        Password
        Logo
        Attesa_Recupero
        Esito_recupero
        Esito_carica
        Esito_vuoto
        Esito_Automatico
        Olio_scaricato
        Olio_caricato
        Tipo_di_vuoto
        Esporta_dati
        Cancella_dati
        Stampa_dati
        Visualizza_dati
        Reports
        Nessun_report_disponibile
        Nessun_supporto_disponibile
        Nessun_aggiornamento
        Eliminare_reports
        Esportare_reports
        Reports_eliminati
        Stampare_reports
        Attendere
        righe
        controllare_carta
        Operazione_fallita
        Nessun_DB_presente
        Aggiornare_Db
        Dati_stazione
        Stampa
        Tempo_compressore
        Tempo_pompa
        Data_calibrazione
        Bombola
        Cambio_filtro
        Reset_Olio_Filtro
        Tempo_di_vita_filtro
        Tempo_di_vita_olio
        Cliente
        Marca
        Modello
        Targa
        Km
        Collegare_i_tubi_di_servizio_alla_vettura_ed_aprire_i_rispettivi_rubunetti
        Accendere_il_sistema_ac_della_vettura_ed_eseguire_il_test_delle_pressioni
        Al_termine_del_test_chiudere_il_rubinetto_del_tubo_di_servizio_di_alta_pressione
        Svuotamento_tubi_in_corso
        Attendere_prego
        Chiurere_il_rubinetto_bombola
        Bombola_vuota
        Premere_ESC
        Tel
        Fax
        E_Mail
        Temp_ambiente
        Temp_ventola
        HP
        LP
        Bar
        Selezionare_veicolo
        Nessun_messaggio
        Cancellare_dati_veicolo
        Test_elio
        Premere_OK_per_aprire_le_elettrovalvole
        Premere_ok_per_accendere_il_compressore
        Esito_Leak_Test
        NO_Leak_Test
        Positivo
        Negativo
        Flushing
        Flushing_Annullato
        Flushing_Completato
        Flushing_non_necessario
        Abilitazioni
        Reports_disabilitati
        recuperato
        kg
        gr
        ml
        Gradi_C
        lb
        oz
        Gradi_F
        Quantita_max_recuperabile
        Collegare_i_tubi_alla_bombola_e_inserire_il_valore_da_recuperare
        Filtrato
        necessario
        Cambiare_il_filtro
        gg_mm_aa
        Eseguire_un_recupero
        Leak_Test_Fallito
        Dati_fuori_range
        Procedura_automatica
        Test_uscite
        Test_ingressi
        Scarico_Olio_Manuale
        Per_depressurizzare_il_separatore_olio_premere_il_tasto_ok
        Sostituire_l_olio
        Controlla_olio
        Sostituire_il_vecchio_olio_aggiungendone
        Premere_OK_per_continuare
        Immettere_l_olio_nella_pompa_fino_al_livello_corretto
        Premere_ESC_per_terminare
        Note
        Dato_eliminato
        Dati_non_disponibili
        Dati_totali
        Dati_veicolo
        Gas
        Olio_nuovo
        Olio_usato
        Unita_di_misura
        Dati_officina
        Selezionare_lingua
        Impostare_data_e_ora
        Selezionare_unita_di_misura
        Recuperati
        Caricati
        Dati_parziali
        Riempimento_bombola
        Autozero_bilance
        Gestione_report
        Taratura_bombola
        Taratura_in_oil
        Taratura_out_oil
        Taratura_tracciante
        Premere_Ok_per_stampare
        Quantita_da_recuperare
        Chiudere_il_rubinetto_bombola
        Test_pressioni_in_corso
        Collegare_tubo_LP
        Accendere_l_impianto_AC_al_massimo
        Spegnere_l_impianto_AC
        non_eseguito
        Olio_extra
        Carica
        tempo
        Db
        Taratura_bilancia_bombola
        Appoggiare_il_primo_peso_di_riferimento
        Appoggiare_il_secondo_peso_di_riferimento
        inserire_il_valore
        Taratura_bilancia_Oil_in
        Taratura_bilancia_Oil_out
        Taratura_bilancia_DYE
        Rimuovere_tutti_i_boccetti_Olio_e_Dye
        Procedura_vuoto
        Taratura_temperatura
        Esterna
        Inserire_temperatura_di_riferimento
        Dati_di_servizio
        Taratura_bilancia_in_oil
        Taratura_bilancia_out_oil
        Taratura_bilancia_tracciante
        Premere_OK_per_confermare
        ed
        Taratura
        T1_ext
        T3_Bombola
        Inserire_sonda_temperatura_di_riferimento
        Rif
        Reale
        Tempo_vita_compressore
        Tempo_vita_pompa
        Officina
        DB_Europeo
        Togliere_dalla_pompa_l_olio_usato
        al_termine_aggiungere_circa
        di_olio_nuovo
        Aggiungere_olio_nella_pompa_fino_al_livello_corretto
        Tempo_vita_filtro
        Rimuovere_le_bottiglie_in_oil_tracciante_ed_out_oil
        Inserire_quantita_di_gas_da_recuperare
        Riempimento_bombola_completato
        Impianto_scarico
        Test_tenuta_in_corso
        Scollegare_tubo_HP
        Scollegare_tubo_LP
        Valore_minimo
        minuti
        Esito_flushing
        Down
        Up
        Left
        Right
        Prima_di_procedere_leggere_il_manuale_d_uso_del_flushing_attentamente
        Svuotare_la_bottiglia_di_scarico_olio
        Collegare_il_tubo_HP_ed_il_flushing_al_sistema_AC_e_il_tubo_LP_al_filtro_del_flushing
        Impianto_pieno
        effettuare_recupero
        Procedere_con_il_recupero_ora
        Vuoto_in_corso
        Collaudo_finale
        Test_vuoto
        Test_circuito
        Test_carica
        Test_recupero
        Premere_OK_per_aprire_valvole
        Premere_ESC_per_chiudere_valvole
        Ceco
        Sloveno
        Svedese
        Finlandese
        Norvegese
        Danese
        Turco
        Bulgaro
        Romeno
        Numero_seriale_filtro
        Numero_seriale_non_completo
        Visualizza_versioni
        Change_vacuum_oil
        Refrigerant_managment
        Adjust_tank_fill
        Calibration_check
        Set_beeper
        Service_vacuum
        Service_leak_test
        Keypad_test
        Install_routine
        Board_test
        Board_reset
        Maintenance_count
        Display_pressures
        Air_purge_info
        Set_tank_tare
        Set_UL
        Prepare_to_ship
        Display_acc_pressure
        Display_drain_scale_oil
        Production_test
        Display_injection_scale
        Display_test
        Transducer_test
        HP_test
        Vent_unit
        All_production_test
        Market_target
        USA
        EMEA

        ''' <summary>
        ''' Like every member, this one's id comes from its position in the list, so moving it
        ''' changes the string it loads.
        ''' </summary>
        Pulizia_Servizio_Installazione

        'Allarmi da legalizzazione
        Pressione_troppo_alta_per_pompa_vuoto
        Pressione_bombola_bassa
        Pressione_bombola_alta
        Pressione_separatore_bassa
        Pressione_separatore_alta
        Pressione_LP_bassa
        Pressione_LP_alta

        Versioni
        OS
        Applicazione
        Libreria
        Pressione_Bombola
        Pressione_Aria
        Impostazione_Ship_Mode
        Bloccare_la_macchina
        Errore_di_checksum
        Necessaria_calibrazione
        Controllo_sensori
        Riavviare_l_unita
        RRR
        Database
        Aggiornamento
        Istantanea
        Recupero
        Automatica
        Service
        Produzione
        Inserire_password
        Abilitare
        Disabilitare
        il_Beep
        Manutenzione_contatori
        Valore_reimpostato

        Gestione_refrigerante

        Resettare_la_scheda
        Taratura_T_Ext
        Taratura_T_Bombola

        VIN
        Esporta_Reports
        Cancella_Reports
        Stampa_Reports
        Vedi_Reports

        Dati_gia_presenti
        Aggiorna_applicazione
        Aggiornare_l_applicazione
        Premere_OK_per_eseguire_il_test

        Brand
        Errore_Serial_Number
        Visualizzazione_Separatore
        Pressione_Separatore

        Test_Board
        Valore_livello_bombola
        Display_cells

        Pressione_LP
        Pressione_HP
        Errato
        Settagio_tara_bombola_refrigerante
        Tara
        Modalita_automatica
        Controllare_che_non_ci_sia_refrigerante_nella_bombola
        Taratura_DIGITAL_POT_UL
        Valore_UL
        punti
        Funzioni_Digital_POT_non_presenti
        Superato_limite_massimo_UL
        Salvare_il_valore_del_UL
        Pausa_Carica
        Pausa_Recupero
        Pre_Carica_Leak_Test
        Errore_di_calibrazione
        Calibrazione_rifiutata
        Appoggiare_il_peso_di_riferimento_sulla_bilancia
        Cicalino

        Olio_tracciante_manuale
        PAG_POE
        Pag_ST_KIT
        Istruzioni_video
        Firma_operatore
        Inserire_la_bottiglia_olio
        Inserire_la_bottiglia_tracciante
        PAG
        POE

        Nell_attacco_superiore_di_iniezione
        Nell_attacco_centrale_di_iniezione
        selezionato
        disabilitato
        Inserire_la_bottiglia
        Iniezione_olio_manuale
        Premere_OK_per_aprire_e_chiudere
        ESC_per_continuare
        Iniezione_tracciante_manuale
        Test_finali
        Premere_MENU_per_aprire_e_chiudere
        SAE
        Hose_Flush
        Flushing_Hoses
        Connect_both_service_hoses
        to_storage_ports
        and_open_both_coupler_valves
        No_refrigerant_flow
        Pausa_Hose_Flush
        to_vehicle
        digitare_codice
        Controllo_abilitazione_db
        Aggiornamento_disponibile
        presente
        Aggiornare
        Versione_abilitata
        Codice_valido
        Codice_non_valido
        Occorre_riparazione
        Continuare_comunque
        Premere_OK_per_terminare
        Db_PRN
        Personal_Code
        Disconnect_both_service_hoses_from_storage_ports
        inserire_un_valore
        numerico
        alfanumerico
        compreso_tra_0_e
        se_una_porta_e_connessa
        Condizione_bombola
        Superato
        Fallito
        Chiudere_tubo_HP
        Aprire_tubo_LP
        Chiudere_tubo_LP
        Chiudere_tubi_HP_LP
        Tempo_test_tenuta
        Pressione_obbiettivo
        Pressione_attuale
        '*******************************
        '***        ASANETWORK         ***
        '*******************************
        Asanetwork_Service
        Comunication_Error
        Connection
        Connection_error
        Database_non_valido

        '*******************************
        '***          NET              ***
        '*******************************
        Ethernet_Configuration
        Ip_Address
        Subnet_Mask
        Default_Gateway
        DHCP
        Static_IP

        DHCP_set_correctly
        Static_IP_set_correctly

        '*******************************
        '***          Varie            ***
        '*******************************
        Values_shown
        for_reference_only
        not_legal_for_trade
        order_list_empty
        Vacuum_pressure_not_reached

        '*******************************
        '***          Installer        ***
        '*******************************
        Packet_Wrong
        Packet_Hardware_mismatch
        Packet_OS_mismatch
        Packet_App_mismatch
        Packet_OS_and_App_mismatch
        Start_installation
        Unit_empty
        Please_follow_application
        Extract_sd_card
        Press_ok_to_start_app


        '*******************************
        '***          Restore          ***
        '*******************************
        Set_Date_Time_Ok
        Set_Date_Time_Error
        Set_SN_Ok
        Set_SN_Error
        Unit_SN_not_match
        Restore_completed
        Update_OS_Question
        Update_OS_Start_1
        Update_OS_Start_2

        '*******************************
        '***        CHP TEST           ***
        '*******************************
        Compressor_High_Pressure_Test
        Chp_Test_Deleted
        Test_Bottle
        Chp_Test_Pause


        '*******************************
        '***        BLUETOOTH          ***
        '*******************************
        BlueTooth_Configuration
        Enable_BlueTooh
        Disable_BlueTooth
        Bluetooth_disabled
        Please_wait_BT_connection
        approx
        minute
        Press_ESC_to_STOP_connection
        BlueTooh_Found
        Searching_BT_devices
        Bluetooth_devices_not_found
        Connection_to
        BT_Connection_ERROR
        selected
        Restart_AC_unit
        to_make_BLUETOOTH_connection
        When_needed_insert_PIN_1111
        on_the_PC_Windows
        Reset_Device_Paired
        Pair_Device
        Bluetooth_enabled
        Bluetooth

        Refrigerant_recovered
        Refrigerant_filtered
        Refrigerant_charged

        '*******************************
        '***           CICLO         ***
        '*******************************
        Refrigerant_replenished

        '*******************************
        '***          TEXT Service Station           ***
        '*******************************
        Compressor_Run_Time
        Vacuum_Run_Time
        Vacuum_Oil_Time

        '*******************************
        '**** Programming PRINTER     **
        '*******************************
        Language_Printer_Program
        Language_Printer_Programming

        successfully
        Printer_file_not_found_for_selected_language
        Recovery_final_clearing
        '*******************************
        '**** WIFI                      *
        '*******************************
        WIFI_wifi_configurations
        WIFI_search_networks
        WIFI_connect_hidden_networks
        WIFI_Available_Wireless_Networks
        WIFI_Insert_the_Passcode
        WIFI_Connecting_to
        WIFI_Invalid_passcode
        WIFI_Please_retry
        WIFI_Unit_associated_with
        WIFI_Unit_connected_to

        '*******************************
        '**** AC Service               *
        '*******************************
        AC_Service
        AC_Service_Station
        AC_Refrigerant_Result
        AC_Flushing_Cycles

        '*******************************
        '**** NETWORK test             *
        '*******************************
        NET_Test_Network_Connection
        NET_Enter_ip_address_to_ping
        NET_Ethernet_Status
        NET_WiFi_Status
        NET_Ping
        NET_Ping_test_in_progress
        NET_Ping_test_completed
        NET_sent
        NET_received
        NET_Network_not_available


        '*******************************
        '**** WIFI Optional            *
        '*******************************
        WIFI_SSID
        WIFI_SSID_not_found
        WIFI_Test
        WIFI_Wifi_setup_file_missing
        WIFI_o
        WIFI_WiFi_Info
        NET_WiFi_Signal_Strength
        WIFI_Signal_Strength

        '*******************************
        '**** test stampante           *
        '*******************************
        Printer_Test
        PrnTest_Select_Language_for_Printer_Test
        PrnTest_Selected_Language
        PrnTest_System_Language_remains
        PrnTest_Please_go_in_setup_menu_to_change_it_permanently
        PrnTest_Press_OK_to_continue_the_printer_test_or_Press_ESC_to_finish


        '*******************************
        '**** Controlli settatura               *
        '*******************************
        WCode_A_correct_VIN_requires_17_digit
        Errore_connessione


        '*******************************
        '**** CORE - Car OBD            *
        '*******************************
        CoRe_Main_Menu
        CoRe_Configuration
        CoRe_Server_succesfully_connected
        CoRe_server_not_found

        Select_Available_AC_Task
        Create_New_AC_Task
        Settings
        Check_Connection
        Select_Available_AC_Job_Cards

        List_of_Available_Job_Cards
        Select_Procedure_to_Run
        Select_one_of_this_TecDoc
        Error_Get_Workshop_Data
        TecDocType_not_found
        Error_PDF_Creation

        Check_JobCards
        Task_In_Progress
        Core_task_not_started
        Core_Task_Error
        New_Task_not_created
        Task_Creation_Error

        Reset_CoRe_Task_in_Progress
        Cancel_the_current_task
        Do_you_want_to_send_the_report_to_CoRe_Server
        PDF_and_XML_Report_sent
        Task_completed_successfully
        Server_is_not_responding
        Server_Error
        Impossible_to_conclude_the_task
        Impossible_to_send_the_report

        Select_one_of_these_fields
        Matching_TecDoc
        Match_Found
        TecDoc_Not_Found_in_DB
        Wait
        Press_OK_to_print_and_make_PDF
        TCP_Port
        Operator_


        '*******************************
        '**** Core TecDoc                *
        '*******************************
        Air_Conditioning_Service
        Air_Conditioning_Service_Charge
        AC_Service_Vacuum
        Air_Conditioning_Service_Recovery
        Air_Conditioning_Automatic
        Air_Conditioning_Flush

        Name
        Surname
        Measure
        ZipCode
        Measurement_Result

        Unit_of_measurement
        Test_result_is
        Costantino

        ''' <summary>
        ''' Members added just above this one get new ids without moving any earlier id; only
        ''' IDS_last itself shifts.
        ''' </summary>
        IDS_last

    End Enum

    ''' <summary>
    ''' Loads the language DLL for gidLngg and sets the printer code page. The argument "updater"
    ''' picks the updater's folder; any other value picks App.strPath.
    ''' </summary>
    Public Function lng_Init(ByVal program As String) As Integer

        ' Stays 0 unless the file is missing or the load returns a failure marker.
        Dim ris As Integer = 0
        Dim resu As IntPtr

        Dim strModName As String

        If program = "updater" Then
            ' Example: program = "updater" and gidLngg = DE give "SDMemory\i\DE.dll".
            strModName = "SDMemory\i\" + gidLngg.ToString + ".dll"
        Else
            ' App.strPath is joined with no separator added, so it has to end in one for the path
            ' to be valid.
            strModName = App.strPath + gidLngg.ToString + ".dll"
        End If

        ' Return codes: 0 means loaded, -1 means the library file is missing and -2 means
        ' LoadLanguage returned the marker 1 or Zero. In every case the code page below is still set.
        If IO.File.Exists(strModName) = False Then
            ris = -1
        Else
            ' LoadLanguage also stores the handle in hLng, so lng_Gets uses this DLL right away,
            ' including for the alarm text further down.
            resu = LoadLanguage(strModName)
            If resu = New IntPtr(1) OrElse resu = IntPtr.Zero Then ris = -2
        End If

        ' Default set before the branch, so the mPLUS2 path and every language outside the Select
        ' Case groups (IND included) end with 16.
        modApp.gCodePage = 16

        ' With the mPLUS2 printer the per-language code page table is skipped; the printer is
        ' verified and programmed instead, and gCodePage stays 16.
        If gPrinter_mPLUS2 Then

            'Call NON presente in modPLUS2
            If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then
                ' The text comes from lng_Gets, so it is shown in the language just loaded; if
                ' that load failed the box shows the marked enum names instead.
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
            End If

        Else

            ' Languages are grouped into code page values. For example, PL gives 45, RU gives 46
            ' and IT falls to Case Else with 16.
            Select Case gidLngg
                Case LNGG.BG, LNGG.RU
                    modApp.gCodePage = 46

                Case LNGG.TK
                    modApp.gCodePage = 48

                Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO
                    modApp.gCodePage = 45

                Case LNGG.GR
                    modApp.gCodePage = 47

                Case Else
                    modApp.gCodePage = 16

            End Select

        End If

        ' Reflects only the DLL load; the printer check above never changes it.
        Return ris

    End Function

    ''' <summary>
    ''' Reloads the language after gidLngg has changed, always from App.strPath. Unlike lng_Init, it
    ''' does not recompute gCodePage. It returns 0, -1 or -2 with the same meaning as lng_Init.
    ''' </summary>
    Public Function lng_ChangeLanguage() As Integer

        Dim ris As Integer = 0
        Dim resu As IntPtr
        Dim strModName As String

        strModName = App.strPath + gidLngg.ToString + ".dll"
        ' When the file is missing, the function returns -1 before unloading, so the previous
        ' language stays loaded and lng_Gets keeps working.
        If IO.File.Exists(strModName) = False Then
            ris = -1
        Else
            ' The old module is released first because LoadLanguage overwrites hLng, which would
            ' lose the old handle.
            lng_UnLoadLanguage()
            resu = LoadLanguage(strModName)
            If resu = New IntPtr(1) OrElse resu = IntPtr.Zero Then
                ris = -2
            End If
        End If

        Return ris
    End Function

    ''' <summary>
    ''' Releases the module in hLng, if any. Any exception from the call is written to the debug log
    ''' and shown in a message box.
    ''' </summary>
    Public Sub lng_UnLoadLanguage()
        If hLng <> IntPtr.Zero Then
            Try
                FreeLibrary(hLng)

            Catch ex As Exception
                ' Err.Number and Err.Description carry the details of the caught exception for the
                ' log text built on the next line.
                Dim numerr As Integer = Err.Number
                gstrDbgLog = "EX! FreeLibrary() Error " & Err.Number & vbCrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)
            End Try
            ' Stores the marker 1 used by LoadLanguage; lng_ChangeLanguage replaces it straight
            ' away with the result of the next load.
            hLng = New IntPtr(1)
        End If
    End Sub

    ''' <summary>
    ''' Returns the string for id from the loaded DLL. With a handle but no matching string, it
    ''' returns "*" plus the member name with underscores turned into spaces. With hLng zero, it
    ''' returns "!" plus the bare member name, so IDS.Ok gives "!Ok". The prefix shows on screen
    ''' which failure happened.
    ''' </summary>
    Public Function lng_Gets(ByVal id As IDS) As String
        '------------------------------------------------------
        Dim strBuff As New StringBuilder(256)
        Dim uiId As UInteger
        '------------------------------------------------------
        If hLng <> IntPtr.Zero Then
            uiId = CUInt(id)
            ' The enum value is the resource id, so IDS.Ok looks up string 102. The buffer holds
            ' 256 characters, and longer strings come back cut to fit.
            If LoadString(hLng, CUInt(id), strBuff, 256) <> 0 Then
                Return strBuff.ToString
            Else
                ' Example: IDS.Premere_ESC with no entry in the DLL gives "*Premere ESC".
                Return "*" & id.ToString.Replace("_"c, " "c)
            End If
        Else
            ' Return default
            Return "!" & id.ToString
        End If

    End Function

    ''' <summary>
    ''' Sets hLng to 1 first, so an empty name or an exception leaves the marker. Otherwise hLng
    ''' takes LoadLibrary's result, which is zero when loading fails. Callers count both 1 and zero
    ''' as failure.
    ''' </summary>
    Private Function LoadLanguage(ByVal Name As String) As IntPtr

        hLng = New IntPtr(1)
        'Load the DLL
        If Name.Length > 0 Then
            Try
                ' The handle is stored in the module field before returning, because lng_Gets and
                ' lng_UnLoadLanguage read hLng, not the return value.
                hLng = LoadLibrary(Name)

                Return hLng
            Catch ex As Exception
                Dim numerr As Integer = Err.Number
                ' The exception is logged and shown, then reported to the caller as the marker 1.
                gstrDbgLog = "EX! LoadLibrary() Error " & Err.Number & vbCrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)
                Return New IntPtr(1)
            End Try
        Else
            ' An empty name never reaches LoadLibrary and is reported as the marker 1.
            Return New IntPtr(1)
        End If

    End Function

    ''' <summary>
    ''' Sets gstrFontUsed to "Arial" and broadcasts a font change. It does this whatever load_font
    ''' is and always returns True.
    ''' </summary>
    Public Function lng_SetFont(Optional ByVal load_font As Boolean = False) As Boolean
        Dim res As Boolean
        Dim nChar As Short

        nChar = 0

        res = True
        gstrFontUsed = "Arial"

        ' The broadcast runs every time, even though the font name is always set back to the same
        ' value.
        app_SendMessageFONTCHANGE()

        Return True
    End Function

    ''' <summary>
    ''' Sends WM_FONTCHANGE (29) to HWND_BROADCAST (&amp;HFFFF) so that top-level windows are told
    ''' the font set changed.
    ''' </summary>
    Public Sub app_SendMessageFONTCHANGE()
        Dim lresult As IntPtr

        ' SendMessage waits until the broadcast has been handled, and its Boolean result and
        ' lresult are not checked.
        SendMessage(New IntPtr(&HFFFF), 29, New IntPtr(0), lresult)
    End Sub

End Module
