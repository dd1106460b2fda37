''' <summary>
''' Builds and runs the application's paged menus. One shared record holds the current menu's items,
''' its page and its return targets, and a key-driven state machine lays out the page, reads row,
''' arrow, Esc and OK keys, and then either navigates or runs a direct procedure. Navigating to a
''' menu page makes CtlSetupMenu rebuild the item list through SetupMenu, and FontMenu picks one
''' font size for each page. A row whose item has a target page navigates there, and for three
''' targets it first hands its param to that page through a global. A row with no target but a param
''' runs the matching DIRECTPROC, which usually shows a prompt in SETUPUSER and acts on the next key
''' in WAITUSER. A call with INIT restarts the machine, and once it reaches done it ignores calls
''' until it gets INIT or GOTOSTS.
''' </summary>
Module uMenu
    ''' <summary>
    ''' Current state of wMenu_Automa, and only that routine changes it. INIT resets it, GOTOSTS
    ''' forces it, each state advances it, and done sets it to -1 so that later calls fall through
    ''' every case of the state Select.
    ''' </summary>
    Private intStsMenu As STSMENU
    ''' <summary>
    ''' One menu record shared by all menus. It outlives each page visit, which is how the page
    ''' index and the opening parent carry over from one visit to the next. Only the item array is
    ''' rebuilt on each visit.
    ''' </summary>
    Private em As UDT_MENU
    ''' <summary>
    ''' State of the menu being shown: current menu and page, Esc target, opening parent, and the
    ''' previous menu and page kept for restoring the page index.
    ''' </summary>
    Private Structure UDT_MENU
        ''' <summary>
        ''' Menu page whose items are in voci. CtlSetupMenu sets it from gPag just before calling
        ''' SetupMenu, which selects on it, and the arrow keys navigate back to it.
        ''' </summary>
        Dim idmenu As PAG
        ''' <summary>
        ''' Zero-based page within the item list. Row r on this page is item pagina * 6 + r, a rule
        ''' shared by the layout, the font sizing and the key handling.
        ''' </summary>
        Dim pagina As Integer
        ''' <summary>
        ''' Written by SetupMenu for each menu. Esc navigates to it, and so do the procedures that
        ''' return to the parent when they finish.
        ''' </summary>
        Dim idmenur As PAG
        ''' <summary>
        ''' Last menu page that opened this one. It is reset to init when the previous page value is
        ''' zero or less.
        ''' </summary>
        Dim idmenupadre As PAG
        ''' <summary>
        ''' Together with paginap, a copy of idmenu and pagina taken before the item list is
        ''' rebuilt, so that re-entering the same menu can keep its page.
        ''' </summary>
        Dim idmenup As PAG
        Dim paginap As Integer
        ''' <summary>
        ''' Zero-based item array, grown one slot at a time with ReDim Preserve. Its length sets the
        ''' number of pages: for example, 7 items make two pages, holding 6 and 1.
        ''' </summary>
        Dim voci() As UDT_VOCEMENU
    End Structure
    ''' <summary>
    ''' ids is -2 when strdes already holds the text. vaiapag is the target page, or init when there
    ''' is none.
    ''' </summary>
    Private Structure UDT_VOCEMENU
        Dim ids As IDS
        Dim strdes As String
        Dim vaiapag As PAG
        ''' <summary>
        ''' Holds -1 for none, or a DIRECTPROC code, a GIDTRIAL, a gauDbIds index or a service
        ''' display mode. Which reading applies is decided by vaiapag when the row is chosen.
        ''' </summary>
        Dim param As Integer
    End Structure
    'layout variables
    Private Const LAY_MENUYBASE As Integer = 40
    ''' <summary>
    ''' Top edge of the arrow button. It lies just below the lowest menu row, which ends at 40 + 5 *
    ''' 28 + 27 = 207.
    ''' </summary>
    Private Const LAY_MENUYBOTTOM As Integer = 210
    ''' <summary>
    ''' Row height. The row pitch adds 1 px to it, giving 28.
    ''' </summary>
    Private Const LAY_MENUHCTL As Integer = 27
    ''' <summary>
    ''' Left edge of the item buttons before the 5 px shift. Buttons therefore start at x 40 and,
    ''' being 260 wide, end at x 300.
    ''' </summary>
    Private Const LAY_MENUXCTL As Integer = 35
    ''' <summary>
    ''' Left edge of the row pictures. With the 5 px shift they sit at x 10, to the left of the
    ''' buttons at x 40.
    ''' </summary>
    Private Const LAY_MENUXPIC As Integer = 5
    ''' <summary>
    ''' Picture height, equal to the row height, so each picture fills its row. The arrow button
    ''' also uses it as its height.
    ''' </summary>
    Private Const LAY_MENUHPIC As Integer = 27
    Private Const LAY_MENUWPIC As Integer = 27
    ''' <summary>
    ''' Number of items on one page, which drives all paging arithmetic.
    ''' </summary>
    Private Const LAY_MENUNUM As Integer = 6
    ''' <summary>
    ''' Button width. FontMenu also measures every label against this width when it picks a font
    ''' size.
    ''' </summary>
    Private Const LAY_MENUWIDTHCTL As Integer = 260
    'declare CTL
    Private Enum CTL
        ''' <summary>
        ''' Control indexes: nine buttons 0 to 8, nine pictures 9 to 17, then Esc, OK and arrows at
        ''' 18, 19 and 20. The layout only fills 0 to 5 and 9 to 14 because a page holds six rows,
        ''' and a picture's index is always its button's index plus 9.
        ''' </summary>
        BTN0 = 0
        BTN1
        BTN2
        BTN3
        BTN4
        BTN5
        BTN6
        BTN7
        BTN8
        PIC0
        PIC1
        PIC2
        PIC3
        PIC4
        PIC5
        PIC6
        PIC7
        PIC8
        BTNESC
        BTNOK
        BTNARROWS
        ''' <summary>
        ''' last is 21, one past the highest control index, which is why the control setup passes
        ''' CTL.last - 1.
        ''' </summary>
        last
    End Enum
    ''' <summary>
    ''' States in the order a menu visit normally goes through them. init clears, LAYOUT draws,
    ''' INPUT reads a row or arrow, SETUPUSER prepares a direct procedure, WAITUSER takes its
    ''' answer, and done hands over to the next page.
    ''' </summary>
    Private Enum STSMENU
        init
        LAYOUT
        INPUT
        SETUPUSER
        WAITUSER
        done
    End Enum
    ''' <summary>
    ''' Values start at 1000 so they cannot collide with control indexes 0 to 20 or with key codes
    ''' in the same Select Case.
    ''' </summary>
    Public Enum BTNARROWS
        ''' <summary>
        ''' none is -1. idArrows holds it when the whole list fits on one page, and in that case no
        ''' arrow key is mapped.
        ''' </summary>
        none = -1
        LEFT = 1000
        RIGHT = 1001
        LEFTRIGHT = 1002
    End Enum

    ''' <summary>
    ''' Arrow offer for the current page. CtlSetupMenu writes it and wMenu_Automa reads it, mapping
    ''' the left and right keys only when the matching arrow is offered.
    ''' </summary>
    Public idArrows As BTNARROWS
    ''' <summary>
    ''' Direct procedure codes, stored in an item's param when the item has no target page.
    ''' Numbering starts at 0, so the param &gt; -1 test in INPUT lets every code through, including
    ''' PREPARETOSHIP.
    ''' </summary>
    Private Enum DIRECTPROC
        PREPARETOSHIP
        SETUPBUZZER
        RESETBOARDMEMORY
        INPUTPWD_SERVICE
        INPUTPWD_PRODUCTION
        REPORTS_ESPORTA
        REPORTS_CANCELLA
        REPORTS_STAMPA
        REPORTS_VEDI
        UPDATE_APPLICATION
        UPDATE_DATABASE
        TANKLEVEL_INPUT
        PRODUCTIONALLTEST
        VIDEO
        ETHERNET_DHCP
        UNPAIR_BT
        ENABLEDISABLE_BT
    End Enum
    ''' <summary>
    ''' Tick count taken when the password prompt opened or was last served. The 5 s timeout in
    ''' WAITUSER measures from it.
    ''' </summary>
    Private lngTimeStart As Long
    ''' <summary>
    ''' Scratch text for prompts and print lines, shared by several procedures. The password branch
    ''' declares its own local str, which hides this one inside that branch.
    ''' </summary>
    Private str As String
    ''' <summary>
    ''' Video list shown by the VIDEO procedure. It is created and added to the form there, and it
    ''' is removed and disposed when Esc closes it.
    ''' </summary>
    Private lstV As clsLstMobile
    ''' <summary>
    ''' One entry per video file found, in sorted file order. lstV shows these entries, and the
    ''' selected index picks the des1 text passed to the player.
    ''' </summary>
    Private aulstVdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Shared buffer. The print path fills it with report file lines, and the database update check
    ''' fills it with the database file list.
    ''' </summary>
    Private astrR() As String = Nothing
    ''' <summary>
    ''' Fills em.voci for the menu in em.idmenu and sets em.idmenur, its Esc target. Each branch
    ''' starts the array with ReDim and grows it with ReDim Preserve, writing for each item a
    ''' default, a label id, and then a target or a param. After the Select every label with a real
    ''' string id is localised and the online database flag is refreshed. A menu id that no branch
    ''' matches leaves the previous items and Esc target as they were.
    ''' </summary>
    Public Sub SetupMenu()
        Dim iv As Integer
        Dim i As Integer
        ' OS time as a number, filled by app_GetOSTime. It is compared with fixed thresholds to
        ' decide whether the video and printer test items become active or appear at all.
        Dim ul As Long
        Select Case em.idmenu
            Case PAG.MENUMAIN
                ' Esc from the main menu returns to standby. The service, production and
                ' development menus below do the same.
                em.idmenur = PAG.STBY
                iv = 0
                ' Each menu starts with a fresh one-item array, so no items from the previous menu
                ' survive.
                ReDim em.voci(iv)
                ' init is the default target, meaning "no page". An item that keeps init and param
                ' -1 is drawn grey and does nothing when chosen.
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Impostazioni
                ' Writing the target after the defaults turns this into a navigating item. The
                ' same order of defaults first, then label, then target is repeated for the items
                ' below.
                em.voci(iv).vaiapag = PAG.MENUSETUP
                iv = iv + 1
                ' ReDim Preserve copies the existing items into an array one slot longer, so the
                ' new last slot is the only one written after it.
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Funzioni
                em.voci(iv).vaiapag = PAG.MENUFUNCTIONS
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Aggiornamento
                em.voci(iv).vaiapag = PAG.MENUUPDATE

                ' The two optional entries are appended last, so the main menu holds 3, 4 or 5
                ' items and always fits on a single page with no arrows.
                If gblnAsanetwork Then
                    iv = iv + 1
                    ReDim Preserve em.voci(iv)
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                    em.voci(iv).ids = IDS.Asanetwork_Service
                    em.voci(iv).vaiapag = PAG.ASANET
                End If
                If gblnCOREMenu Then
                    iv = iv + 1
                    ReDim Preserve em.voci(iv)
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                    em.voci(iv).ids = IDS.CoRe_Main_Menu
                    em.voci(iv).vaiapag = PAG.PELVEBEX
                End If
            Case PAG.MENUUPDATE
                ' Neither item here has a target page, so choosing one runs its DIRECTPROC through
                ' SETUPUSER and then waits for confirmation.
                em.idmenur = PAG.MENUMAIN
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                ' For UPDATE_APPLICATION, SETUPUSER only checks that the update folder exists and
                ' asks for confirmation. The shutdown flag is set in WAITUSER.
                em.voci(iv).param = DIRECTPROC.UPDATE_APPLICATION
                em.voci(iv).ids = IDS.Aggiorna_applicazione
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = DIRECTPROC.UPDATE_DATABASE
                em.voci(iv).ids = IDS.Aggiorna_DB
            Case PAG.MENUFUNCTIONS
                ' The functions menu holds nine items, or ten with the printer test. It therefore
                ' always spans two pages, holding 6 and 3 or 6 and 4.
                em.idmenur = PAG.MENUMAIN
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Hose_Flush
                em.voci(iv).vaiapag = PAG.HF0

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_pressioni
                em.voci(iv).vaiapag = PAG.U10
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Diagnosi
                em.voci(iv).vaiapag = PAG.DIAGNOSI
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Carica_bombola
                em.voci(iv).vaiapag = PAG.U30
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                ' The video item becomes active only when the OS time can be read and is above
                ' this threshold. Otherwise it stays greyed.
                If app_GetOSTime(ul) Then
                    If ul > 20100429 Then em.voci(iv).param = DIRECTPROC.VIDEO
                End If
                em.voci(iv).ids = IDS.Istruzioni_video
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Gestione_report
                ' The report submenu is the target only when ini entry 8 holds "1", and otherwise
                ' -1 is stored as the target. IIf evaluates both branches and returns Object,
                ' which is converted back on assignment.
                em.voci(iv).vaiapag = IIf(gauIni(8).Val = "1", PAG.MENUREPORTS, -1)
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Autozero_bilance
                em.voci(iv).vaiapag = PAG.U50
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Change_vacuum_oil
                em.voci(iv).vaiapag = PAG.U80
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Cambio_filtro
                em.voci(iv).vaiapag = PAG.U90
                ' The printer test item is added only when the OS time can be read and is above
                ' this threshold.
                If app_GetOSTime(ul) Then
                    If ul > 20151111 Then
                        iv = iv + 1
                        ReDim Preserve em.voci(iv)
                        em.voci(iv).vaiapag = PAG.init
                        em.voci(iv).param = -1
                        em.voci(iv).ids = IDS.Printer_Test
                        em.voci(iv).vaiapag = PAG.PRINTERTEST
                    End If
                End If
            Case PAG.MENUREPORTS
                ' Esc returns to the functions menu. All four report items are direct procedures,
                ' and each first checks for the report file in SETUPUSER.
                em.idmenur = PAG.MENUFUNCTIONS
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = DIRECTPROC.REPORTS_ESPORTA
                em.voci(iv).ids = IDS.Esporta_Reports
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = DIRECTPROC.REPORTS_CANCELLA
                em.voci(iv).ids = IDS.Cancella_Reports
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = DIRECTPROC.REPORTS_STAMPA
                em.voci(iv).ids = IDS.Stampa_Reports
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = DIRECTPROC.REPORTS_VEDI
                em.voci(iv).ids = IDS.Vedi_Reports

            Case PAG.MENURRR
                ' Esc from this menu returns to the ASANET page.
                em.idmenur = PAG.ASANET
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Recupero
                em.voci(iv).vaiapag = PAG.RECUPERO
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Vuoto
                em.voci(iv).vaiapag = PAG.VUOTO
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Carica
                em.voci(iv).vaiapag = PAG.CARICA
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Automatica
                em.voci(iv).vaiapag = PAG.AUTOMATICA
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Flushing
                em.voci(iv).vaiapag = PAG.FLUSHING
            Case PAG.MENUSETUP
                ' The setup menu holds eleven items, or twelve with the WiFi item. It therefore
                ' always spans two pages, and the second holds 5 or 6 items.
                em.idmenur = PAG.MENUMAIN
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Selezione_lingue
                em.voci(iv).vaiapag = PAG.I10
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Impostazione_data_ora
                em.voci(iv).vaiapag = PAG.I20
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Unita_di_misura
                em.voci(iv).vaiapag = PAG.I30
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Visualizza_versioni
                em.voci(iv).vaiapag = PAG.VERSION
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Dati_garage
                em.voci(iv).vaiapag = PAG.I50
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Abilitazioni
                em.voci(iv).vaiapag = PAG.I60
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Numero_di_serie
                em.voci(iv).vaiapag = PAG.I70
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Ethernet_Configuration
                em.voci(iv).vaiapag = PAG.MENUETHERNET

                ' The WiFi item needs both the menu flag and the WiFi DLL to be present.
                If gblnWIFIMenu Then
                    If gblnWIFIDllPresent Then
                        iv = iv + 1
                        ReDim Preserve em.voci(iv)
                        ' Here the target is written before param and label, without the init
                        ' default, and the result is the same as for the other items.
                        em.voci(iv).vaiapag = PAG.MENUWIFI
                        em.voci(iv).param = -1
                        em.voci(iv).ids = IDS.WIFI_wifi_configurations
                    End If
                End If

                ' The network information item is always present, whether or not the WiFi item was
                ' added before it.
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).param = -1
                em.voci(iv).vaiapag = PAG.MENUNETWORKINFO
                em.voci(iv).ids = IDS.NET_Test_Network_Connection

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Refrigerant_managment
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Calibration_check
            Case PAG.MENUSERVICE
                ' The service menu has nineteen items, so it spans four pages: three full ones and
                ' a last page with a single row. That row is pushed down by 5 * 27 \ 6 = 22 px.
                em.idmenur = PAG.STBY
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Tarature
                em.voci(iv).vaiapag = PAG.MENUTARATURE
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_ingressi
                em.voci(iv).vaiapag = PAG.INTEST
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_uscite
                em.voci(iv).vaiapag = PAG.OUTTEST
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Dati_di_servizio
                em.voci(iv).vaiapag = PAG.S60

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Scarico_olio
                em.voci(iv).vaiapag = PAG.S70

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Keypad_test
                em.voci(iv).vaiapag = PAG.KEYPAD

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Display_test
                em.voci(iv).vaiapag = PAG.DISPLAY
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Set_tank_tare
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Board_test
                em.voci(iv).vaiapag = PAG.BOARDTEST
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Board_reset
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Maintenance_count
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Service_vacuum
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Service_leak_test
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Air_purge_info
                em.voci(iv).vaiapag = PAG.MANUALAIRPURGE
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Install_routine
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Prepare_to_ship
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Display_pressures
                em.voci(iv).vaiapag = PAG.SERVICEDISPLAY
                ' Set after the -1 default, so this value is passed as the service display mode
                ' when the item is chosen.
                em.voci(iv).param = 1
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Display_drain_scale_oil
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Display_injection_scale
            Case PAG.MENUTARATURE
                ' MENUTARATURE is opened from both the service and the production menu, so Esc
                ' returns to whichever recorded parent opened it. It falls back to the previous
                ' page when no parent is recorded.
                em.idmenur = em.idmenupadre
                ' gPagp is the page shown before this one. With no recorded parent, Esc therefore
                ' goes back to wherever the user came from.
                If em.idmenupadre = PAG.init Then em.idmenur = gPagp

                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Autozero_bilance
                em.voci(iv).vaiapag = PAG.U50
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Taratura_bombola
                em.voci(iv).vaiapag = PAG.T10
                ' Without the oil flag the list has four items on one page. With it, seven items
                ' make a second page that holds one row.
                If gblnOilInEnable Then
                    iv = iv + 1
                    ReDim Preserve em.voci(iv)
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                    em.voci(iv).ids = IDS.Taratura_in_oil
                    em.voci(iv).vaiapag = PAG.T20
                    iv = iv + 1
                    ReDim Preserve em.voci(iv)
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                    em.voci(iv).ids = IDS.Taratura_out_oil
                    em.voci(iv).vaiapag = PAG.T30

                    iv = iv + 1
                    ReDim Preserve em.voci(iv)
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                    em.voci(iv).ids = IDS.Taratura_tracciante
                    em.voci(iv).vaiapag = PAG.T40
                End If
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Taratura_T_Ext
                em.voci(iv).vaiapag = PAG.T50
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Taratura_T_Bombola
                em.voci(iv).vaiapag = PAG.T60

            Case PAG.MENUPRODUCTION
                em.idmenur = PAG.STBY
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Tarature
                em.voci(iv).vaiapag = PAG.MENUTARATURE
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Collaudo_finale
                em.voci(iv).vaiapag = PAG.MENUTESTFINALI
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_ingressi
                em.voci(iv).vaiapag = PAG.INTEST
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_uscite
                em.voci(iv).vaiapag = PAG.OUTTEST
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Brand
                em.voci(iv).vaiapag = PAG.BRAND

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_elio
                em.voci(iv).vaiapag = PAG.S50

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Dati_di_servizio
                em.voci(iv).vaiapag = PAG.S60

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Keypad_test
                em.voci(iv).vaiapag = PAG.KEYPAD

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Display_test
                em.voci(iv).vaiapag = PAG.DISPLAY

            Case PAG.MENUTESTFINALI
                ' Esc returns to the production menu. The first three items share the CF0 target
                ' and differ only in the trial kind, while the recycle trial goes to R00.
                em.idmenur = PAG.MENUPRODUCTION
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_vuoto
                em.voci(iv).vaiapag = PAG.CF0
                ' The trial kind travels in param and is copied into gModeTrial on selection.
                em.voci(iv).param = GIDTRIAL.Vacuum
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_circuito
                em.voci(iv).vaiapag = PAG.CF0
                em.voci(iv).param = GIDTRIAL.Loop
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_carica
                em.voci(iv).vaiapag = PAG.CF0
                em.voci(iv).param = GIDTRIAL.Charging
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Test_recupero
                em.voci(iv).vaiapag = PAG.R00
                em.voci(iv).param = GIDTRIAL.Recycle
            Case PAG.MENUDBPERSONALE
                ' Esc returns to the database list.
                em.idmenur = PAG.MENUDBASE
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Seleziona_modello
                ' Selecting and deleting a model are active only when the personal database file
                ' exists. Inserting is always active.
                If IO.File.Exists(App.strPath + "AC788dbp.csv") Then em.voci(iv).vaiapag = PAG.D21
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Inserisci_modello
                ' Inserting has no file check, so a model can be added even before the personal
                ' database file exists.
                em.voci(iv).vaiapag = PAG.D22
                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Elimina_modello
                If IO.File.Exists(App.strPath + "AC788dbp.csv") Then em.voci(iv).vaiapag = PAG.D23
            Case PAG.MENUDBASE
                ' Esc from the database list returns to standby, unless a pending browse request
                ' sends it back to the requesting page.
                em.idmenur = PAG.STBY
                ' Starting at -1 makes the personal database entry index 0 when no online
                ' databases are listed.
                iv = -1
                If gblnDbOnLine Then
                    ' Walks every known online database. With the flag off the loop is skipped and
                    ' only the personal entry is added.
                    For i = 0 To gauDbIds.Length - 1
                        ' The truck database is left out of the list when the request came from
                        ' diagnosis.
                        If gPagReturn = PAG.DIAGNOSI And gauDbIds(i).strNf = "dbtruck.db" Then

                        Else
                            iv = iv + 1
                            ' The first item uses ReDim without Preserve, so items left from the
                            ' previous menu are dropped.
                            If iv = 0 Then
                                ReDim em.voci(iv)
                            Else
                                ReDim Preserve em.voci(iv)
                            End If
                            em.voci(iv).vaiapag = PAG.init
                            em.voci(iv).param = -1

                            ' Only the first listed database gets a localised label, which
                            ' replaces the description set below.
                            If iv = 0 Then
                                em.voci(iv).ids = IDS.DB_Europeo
                            Else
                                ' Later entries keep -2, so the localisation loop after the Select
                                ' leaves their strdes, copied from gauDbIds, in place.
                                em.voci(iv).ids = -2
                            End If
                            em.voci(iv).strdes = gauDbIds(i).strDes
                            ' Every online entry opens D11. Which database is meant travels in
                            ' param and is copied to gidDbSel on selection.
                            em.voci(iv).vaiapag = PAG.D11
                            ' param is the index into gauDbIds, not the menu position. The two
                            ' differ once an entry is skipped, so the menu position is stored back
                            ' in idmenu.
                            em.voci(iv).param = i
                            gauDbIds(i).idmenu = iv
                        End If
                    Next i
                End If
                ' The personal entry is always appended after the online ones. For example, three
                ' listed databases give items 0 to 2 and the personal entry at 3. With none
                ' listed, iv goes from -1 to 0 and ReDim starts a fresh one-item array.
                iv = iv + 1
                If iv = 0 Then
                    ReDim em.voci(iv)
                Else
                    ReDim Preserve em.voci(iv)
                End If
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.DB_personale
                em.voci(iv).vaiapag = PAG.MENUDBPERSONALE
            Case PAG.MENUETHERNET
                ' Esc returns to the setup menu, as it does for the Bluetooth, WiFi and network
                ' information menus.
                em.idmenur = PAG.MENUSETUP
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                ' DHCP is a direct procedure that rewrites the network setting at once, without a
                ' confirmation prompt.
                em.voci(iv).param = DIRECTPROC.ETHERNET_DHCP
                em.voci(iv).ids = IDS.DHCP

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Static_IP
                em.voci(iv).vaiapag = PAG.I80

            Case PAG.MENUDEVELOPMENT
                em.idmenur = PAG.STBY
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Compressor_High_Pressure_Test
                em.voci(iv).vaiapag = PAG.CHP

            Case PAG.MENUBLUETOOTH
                em.idmenur = PAG.MENUSETUP
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                ' This toggle item runs ENABLEDISABLE_BT, which flips the state and then navigates
                ' to idmenur, the setup menu. The label is rebuilt the next time this menu is
                ' entered.
                em.voci(iv).param = DIRECTPROC.ENABLEDISABLE_BT
                ' The label shows the opposite of the current Bluetooth state.
                em.voci(iv).ids = IIf(gblnBTFunctionEnable = False, IDS.Enable_BlueTooh, IDS.Disable_BlueTooth)

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.Pair_Device
                em.voci(iv).vaiapag = PAG.BLUETOOTH
                ' Pairing and unpairing are greyed while Bluetooth is disabled.
                If gblnBTFunctionEnable = False Then
                    ' Clearing both fields after they were set makes the item grey and inactive
                    ' while Bluetooth is off.
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                End If

                iv = iv + 1
                ReDim Preserve em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = DIRECTPROC.UNPAIR_BT
                em.voci(iv).ids = IDS.Reset_Device_Paired
                If gblnBTFunctionEnable = False Then
                    em.voci(iv).vaiapag = PAG.init
                    em.voci(iv).param = -1
                End If

            Case PAG.MENUWIFI
                em.idmenur = PAG.MENUSETUP
                iv = 0
                ReDim em.voci(iv)
                em.voci(iv).vaiapag = PAG.init
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.WIFI_search_networks
                em.voci(iv).vaiapag = PAG.WIFI
            Case PAG.MENUNETWORKINFO
                em.idmenur = PAG.MENUSETUP
                iv = 0
                ReDim em.voci(iv)

                ' These two items are written without the init default. Setting the target just
                ' after makes them navigating items.
                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.NET_WiFi_Status
                em.voci(iv).vaiapag = PAG.WIFI_INFO
                iv = iv + 1
                ReDim Preserve em.voci(iv)

                em.voci(iv).param = -1
                em.voci(iv).ids = IDS.NET_WiFi_Signal_Strength
                em.voci(iv).vaiapag = PAG.WIFI_SIGNAL_STRENGHT

        End Select

        ' Only items with a string id get localised text. Database entries with id -2 keep the
        ' description copied from gauDbIds.
        For iv = 0 To em.voci.Length - 1
            If em.voci(iv).ids > -1 Then em.voci(iv).strdes = lng_Gets(em.voci(iv).ids)
        Next iv
        'METTO LO STATO DEL DB
        gblnDbOnLine = db_GetDBList()
    End Sub
    ''' <summary>
    ''' Menu detection depends only on the PAG member name starting with "MENU". Renaming a menu
    ''' page in the enum silently changes its colour and its parent tracking.
    ''' </summary>
    Private Function IsPagMenu(pg As PAG) As Boolean
        ' ToString on an enum gives the member name. A value with no named member gives its digits
        ' instead, so it never counts as a menu.
        IsPagMenu = pg.ToString.StartsWith("MENU")
    End Function
    ''' <summary>
    ''' Lays out the current page of the current menu. When the page id differs from the previous
    ''' one, it records the previous menu, page and parent and rebuilds the items through SetupMenu.
    ''' It then works out the page count, this page's row count, the arrow offer and the font size.
    ''' Finally it places up to six item buttons with their pictures, plus the Esc, OK and arrow
    ''' buttons, on fMain.
    ''' </summary>
    Private Function CtlSetupMenu() As Integer
        Dim i As Integer
        Dim iv As Integer
        Dim intNum As Integer
        Dim intY As Integer
        Dim intX As Integer
        Dim b1 As Boolean
        Dim b2 As Boolean
        Dim b3 As Boolean
        Dim intFontsize As Integer

        ' CTL.last - 1 is BTNARROWS (20), the highest control index this menu uses.
        app_InitCtls(CTL.last - 1)

        ' The item list is rebuilt only when the page has changed. The arrow keys change em.pagina
        ' and then navigate back to the same menu, so this branch runs for them too.
        If gPagp <> gPag Then
            ' Saved before idmenu and pagina are overwritten, so the check below can tell whether
            ' the same menu is being re-entered.
            em.paginap = em.pagina
            em.idmenup = em.idmenu
            ' em.idmenupadre records which menu opened this one, and MENUTARATURE uses it as its
            ' Esc target. A non-menu previous page with a positive value leaves the older parent
            ' in place.
            If IsPagMenu(gPagp) Then
                ' Coming from another menu records that menu as the parent. Coming from an
                ' ordinary page with a positive id keeps the parent recorded earlier.
                em.idmenupadre = gPagp
            Else
                If gPagp <= 0 Then
                    em.idmenupadre = PAG.init
                End If
            End If
            ' Default page for a different menu. The line below restores the saved page instead
            ' when the menu is the same.
            em.pagina = 0
            em.idmenu = gPag
            ' The page index saved above is restored only when re-entering the same menu. This
            ' keeps the arrow-adjusted page, while entering any other menu starts at page 0.
            If em.idmenup = em.idmenu Then em.pagina = em.paginap
            ' Called only after idmenu holds the new page, because SetupMenu selects on it.
            SetupMenu()
        End If
        ' Index of the last page. For example 14 items give 13 \ 6 = 2, so there are pages 0 to 2
        ' and the last one holds 14 Mod 6 = 2 items. With 12 items the last page is full.
        iv = ((em.voci.Length - 1) \ LAY_MENUNUM)
        Dim c1 As Color
        ' b1 is true on the first page and b3 on the last. Both are true when the list fits on one
        ' page, and then no arrow is offered.
        b1 = IIf(em.pagina = 0, True, False)
        b3 = IIf(em.pagina = iv, True, False)
        b2 = IIf(b1 = False And b3 = False, True, False)


        ' Full pages and middle pages show six rows.
        intNum = LAY_MENUNUM
        ' Only a partial last page shows fewer rows. When the count is an exact multiple of 6
        ' every page shows 6.
        If b3 = True And Not (em.voci.Length Mod LAY_MENUNUM = 0) Then intNum = em.voci.Length Mod LAY_MENUNUM

        ' The font size is chosen per page. Rows on one page share a size, while another page of
        ' the same menu may use a different one.
        intFontsize = FontMenu(em.pagina, intNum)


        Dim strtemp As String = ""
        ' Arrow offer by page position. With 14 items, page 0 shows ">", page 1 shows "<>" and
        ' page 2 shows "<". A list of six items or fewer offers none.
        If b1 Then
            If b3 Then
                idArrows = BTNARROWS.none
            Else
                idArrows = BTNARROWS.RIGHT
                strtemp = ">"
            End If
        Else

            If b3 Then
                idArrows = BTNARROWS.LEFT
                strtemp = "<"
            Else
                idArrows = BTNARROWS.LEFTRIGHT
                strtemp = "<>"
            End If
        End If

        ' Button height, the same value as LAY_MENUHCTL.
        Dim hbtn As Integer = 27
        ' Row pitch, one pixel more than the row height so that neighbouring rows do not touch.
        Dim hbtnx As Integer = LAY_MENUHCTL + 1


        Dim Wctl As Integer = LAY_MENUWIDTHCTL
        ' Horizontal shift added to both the buttons and the pictures.
        Dim wx As Integer = 5


        Dim w As Integer = 0
        Dim offy As Integer = 0


        ' Vertically centres a short page. With 2 rows, 4 rows are missing and offy = 4 * 27 \ 6 =
        ' 18 px. A full page of 6 gets no offset.
        w = intNum Mod LAY_MENUNUM
        ' intNum is between 1 and 6 here, so only a short page gets an offset, because 6 Mod 6 is
        ' 0.
        If w > 0 Then
            w = LAY_MENUNUM - w
            offy = (w * LAY_MENUHCTL) \ LAY_MENUNUM
        End If

        ' 18, 19 and 20 are BTNESC, BTNOK and BTNARROWS from CTL. The same numbers are the key
        ' codes tested for Esc and OK below.
        w = 18
        gCtl.Ctl(w).Text = lng_Gets(IDS.Esc)
        ' Esc and OK use the BTNH layout with their own horizontal map slots, while the arrow
        ' button below is placed at explicit coordinates.
        app_LayoutAndSetCtl(w, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        w = 19
        gCtl.Ctl(w).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(w, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)
        ' OK stays hidden while browsing and is shown only by the confirmation prompts.
        gCtl.Ctl(19).ctl.Visible = False

        w = 20
        gCtl.Ctl(w).Text = strtemp
        ' The arrow button sits at x 71, y 210 with a size of 61 by 27 and uses the page's font
        ' size for its arrow text.
        app_LayoutAndSetCtl(w, CTLLAYOUTTYPE.BTNOVAL, New Point(71, LAY_MENUYBOTTOM), New Size(61, LAY_MENUHPIC), Color.Black, gColBackButton, True, False, Color.Green, StringAlignment.Center, StringAlignment.Center, intFontsize, False, BTNHORMAP.H1)
        ' The arrow button is hidden when everything fits on one page.
        gCtl.Ctl(w).ctl.Visible = IIf(idArrows = BTNARROWS.none, False, True)

        Dim c3 As Color
        c3 = Drawing.Color.FromArgb(IIf(gColForeMenu.R > 150, gColForeMenu.R - 150, gColForeMenu.R), IIf(gColForeMenu.G > 150, gColForeMenu.G - 150, gColForeMenu.G), IIf(gColForeMenu.B > 150, gColForeMenu.B - 150, gColForeMenu.B))
        If c3 = gColForeMenu Then c3 = Drawing.Color.FromArgb(IIf(gColForeMenu.R > 50, gColForeMenu.R - 50, gColForeMenu.R), IIf(gColForeMenu.G > 50, gColForeMenu.G - 50, gColForeMenu.G), IIf(gColForeMenu.B > 50, gColForeMenu.B - 50, gColForeMenu.B))

        c3 = gColForeMenu

        ' Fills rows 0 to intNum - 1 only. Rows past the end of a short page are neither filled
        ' nor added to the form.
        For i = 0 To intNum - 1
            ' The item index is page * 6 + row. For example row 2 on page 1 is item 8.
            iv = ((em.pagina * LAY_MENUNUM) + i)
            gCtl.Ctl(i).Text = em.voci(iv).strdes
            c1 = IIf(IsPagMenu(em.voci(iv).vaiapag), c3, gColForeMenu)
            c1 = IIf(em.voci(iv).vaiapag = PAG.init And em.voci(iv).param = -1, Color.Gray, c1)
            intX = LAY_MENUXCTL
            ' The row pitch is 28 px (27 high plus 1). With 6 rows they start at 40, 68, …, 180,
            ' and the last one ends at 207, above the arrow button at y 210.
            intY = LAY_MENUYBASE + (i * hbtnx)

            ' Button x is 5 + 35 = 40. For row 3 on a full page, y is 40 + 3 * 28 = 124. On a
            ' two-row page every row moves down by the 18 px offset.
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNOVAL, New Point(wx + intX, offy + intY), New System.Drawing.Size(Wctl, hbtn), c1, gColBackground, True, False, Color.Green, StringAlignment.Center, StringAlignment.Center, intFontsize, True, BTNHORMAP.last)
            intX = LAY_MENUXPIC
            ' Each row's picture uses control index row + 9, which matches PIC0 to PIC8 in CTL.
            app_LayoutAndSetCtl(i + 9, CTLLAYOUTTYPE.BTNVPIC, wx + intX, offy + intY, LAY_MENUWPIC, LAY_MENUHPIC, -1, CODCOLOR.BLACK, -1)

        Next i
        ' Layout is suspended while the controls are added, so the form is not laid out once for
        ' each control.
        fMain.SuspendLayout()

        ' Esc, OK and the arrow button are added to the form on every layout. Their visibility was
        ' set above, with OK hidden.
        For i = 18 To 20
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i

        ' Only the first intNum buttons and pictures are added to the form, so the unused rows of
        ' a short page never appear.
        For i = 0 To intNum - 1
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            gCtl.Ctl(i).ctl.Visible = True
        Next i
        For i = 9 To (9 + (intNum - 1))
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            gCtl.Ctl(i).ctl.Visible = True
            gCtl.Ctl(i).ctl.Invalidate()
        Next i
        ' ResumeLayout(False) lifts the suspension without forcing an immediate layout pass.
        fMain.ResumeLayout(False)
    End Function
    ''' <summary>
    ''' Advances the menu state machine. INIT restarts at init, GOTOSTS jumps to the state in
    ''' intParam, KEYPC passes a key code in intParam, and IOMESSAGE stores a message and its
    ''' option. Row keys are 0 to 5, Esc is 18, OK is 19 and the arrows are 37 and 39, while -1
    ''' means no key. Several states may run in one call through the AGAIN loop.
    ''' </summary>
    Sub wMenu_Automa(Optional intMode As AUTOMA = AUTOMA.none, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        Dim blnRefresh As Boolean
        Dim i As Integer
        ' Despite its name this holds the key code, with -1 for no key. INPUT and most WAITUSER
        ' cases do nothing on a call without a key.
        Dim blnNoKey As Integer = -1
        Dim intIoMsg As IOMSG = -1
        Dim intParamIoMsg As Integer = -1
        ' Left at its default value and used here as the key for io_SetData, io_GetData and the
        ' values ini entries.
        Dim ioSetup As IOSETUPVAL
        Dim intRecyclePrevio As Integer
        Dim sngVal As Single
        Dim gPagNew As PAG
        ' Static because the chosen procedure must survive between calls. SETUPUSER and WAITUSER
        ' run on separate keypresses.
        Static dp As DIRECTPROC = -1

        ' The mode is applied before the first pass, so a GOTOSTS call runs the forced state
        ' within this same call.
        If intMode = AUTOMA.INIT Then intStsMenu = STSMENU.init
        If intMode = AUTOMA.GOTOSTS Then intStsMenu = intParam
        If intMode = AUTOMA.KEYPC Then blnNoKey = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            intIoMsg = intParam
            intParamIoMsg = intOption
        End If

' Each pass runs one state; a state that sets blnRefresh chains straight into the next one in the
' same call. LAYOUT and SETUPUSER-to-WAITUSER leave blnRefresh False on purpose, so the key that
' caused the change is not read again as a new choice or as the confirmation.
AGAIN:
        blnRefresh = False
        ' Processes pending window messages before each state runs.
        Application.DoEvents()
        Select Case intStsMenu
            Case STSMENU.init
                ' init calls app_TogliControlli on the form and chains into LAYOUT within the same
                ' call.
                app_TogliControlli(fMain, False)
                intStsMenu = STSMENU.LAYOUT
                blnRefresh = True
            Case STSMENU.LAYOUT
                ' LAYOUT draws the page and clears the change-page and abort flags. It does not
                ' chain, so INPUT only runs on a later call that brings a key.
                CtlSetupMenu()
                gblnOnChangePag = False
                gblnAbortUser = False
                gblnAbortProc = False
                gblnAbortProcId = 0
                intStsMenu = STSMENU.INPUT
            Case STSMENU.INPUT
                ' With no key there is nothing to read. The jump goes to ENDLOOP, where blnRefresh
                ' is still False, and the call ends.
                If blnNoKey = -1 Then GoTo ENDLOOP

                ' 37 and 39 are the Windows left and right arrow key codes. They are mapped only
                ' when that arrow is currently offered, otherwise they match no case and are
                ' ignored.
                If blnNoKey = 37 Then If idArrows = BTNARROWS.LEFT Or idArrows = BTNARROWS.LEFTRIGHT Then blnNoKey = BTNARROWS.LEFT
                If blnNoKey = 39 Then If idArrows = BTNARROWS.RIGHT Or idArrows = BTNARROWS.LEFTRIGHT Then blnNoKey = BTNARROWS.RIGHT
                ' Handles row keys 0 to 5, Esc and the two arrow codes from BTNARROWS. Any other
                ' key leaves the state in INPUT.
                Select Case blnNoKey
                    Case 18 'ESC
                        blnRefresh = True
                        ' done runs in the same call because blnRefresh is set, so the new page
                        ' starts at once.
                        intStsMenu = STSMENU.done
                        ' Esc normally goes to this menu's parent. During a database browse
                        ' request it returns to the requesting page instead, and the request ends
                        ' only when that page is standby.
                        gPagNew = app_GotoPag(em.idmenur)
                        If gblnBrowseDbRequest Then
                            If gPagReturn <> PAG.init Then
                                gPagNew = app_GotoPag(gPagReturn)
                                If gPagReturn = PAG.STBY Then gblnBrowseDbRequest = False
                            End If
                        End If
                        ' gPag is still the page being left, so leaving MENURRR during an Asanet
                        ' procedure sends the STOP event.
                        If gPag = PAG.MENURRR Then
                            If gblnAsanetProcedure = True Then
                                ce_SendEventData(uAsanet.AsanetRunningService.ordine & ";STOP")
                            End If

                        End If
                    Case BTNARROWS.LEFT
                        ' Left is mapped only when it is offered, which never happens on page 0,
                        ' so this key never takes the page index below 0.
                        em.pagina = em.pagina - 1
                        blnRefresh = True
                        gPagNew = app_GotoPag(em.idmenu)
                        intStsMenu = STSMENU.done
                    Case BTNARROWS.RIGHT
                        ' Navigating back to the same menu makes CtlSetupMenu keep the changed
                        ' index. For example, on page 1 of 3, pressing right sets 2. The layout
                        ' saves 2, resets to 0 and, because the menu is unchanged, restores 2.
                        em.pagina = em.pagina + 1
                        blnRefresh = True
                        gPagNew = app_GotoPag(em.idmenu)
                        intStsMenu = STSMENU.done
                    ' A row key selects item pagina * 6 + row. For example, row 4 on page 2 is
                    ' item 16.
                    Case 0 To 5
                        ' param has two meanings. With a target page, a param of 0 or more is
                        ' handed to that page through a global before navigating. With no target
                        ' page, it is a DIRECTPROC code run in SETUPUSER. An item with no target
                        ' and param -1 is greyed and ignored.
                        i = ((em.pagina * LAY_MENUNUM) + (blnNoKey - 0))
                        If em.voci(i).vaiapag <> PAG.init Then
                            If em.voci(i).param > -1 Then


                                ' Only these three targets read param. For any other target, a
                                ' param of 0 or more is ignored.
                                Select Case em.voci(i).vaiapag
                                    Case PAG.R00, PAG.CF0
                                        gModeTrial = CType(em.voci(i).param, GIDTRIAL)
                                    Case PAG.D11
                                        ' gidDbSel receives the gauDbIds index stored when the
                                        ' list was built, not the row number.
                                        gidDbSel = em.voci(i).param
                                    Case PAG.SERVICEDISPLAY
                                        gModeServiceDisplay = CType(em.voci(i).param, GIDSERVICEDISPLAY)


                                End Select
                            End If
                            blnRefresh = True
                            ' Every item with a target navigates, whether or not its param was
                            ' handed over.
                            gPagNew = app_GotoPag(em.voci(i).vaiapag)
                            intStsMenu = STSMENU.done
                        Else
                            If em.voci(i).param > -1 Then
                                ' dp is static, so SETUPUSER and the following WAITUSER calls
                                ' still know which procedure was chosen.
                                dp = em.voci(i).param
                                blnRefresh = True
                                ' SETUPUSER runs within this same call.
                                intStsMenu = STSMENU.SETUPUSER
                            End If
                        End If
                End Select
            Case STSMENU.SETUPUSER
                ' Prepares the chosen procedure. Most branches show OK and Esc, hide the arrow
                ' button and open a prompt before waiting. A branch whose precondition fails goes
                ' back to INPUT with a timed notice instead.
                Select Case dp
                    Case DIRECTPROC.PREPARETOSHIP 'imposta spedizione
                        gCtl.Ctl(19).ctl.Visible = True
                        gCtl.Ctl(18).ctl.Visible = True
                        gCtl.Ctl(20).ctl.Visible = False
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Impostazione_Ship_Mode) + vbLf + lng_Gets(IDS.Bloccare_la_macchina) + "?", -1, False, "")
                        intStsMenu = STSMENU.WAITUSER
                    Case DIRECTPROC.PRODUCTIONALLTEST
                        gCtl.Ctl(19).ctl.Visible = True
                        gCtl.Ctl(18).ctl.Visible = True
                        gCtl.Ctl(20).ctl.Visible = False
                        If gintProductionTest = 0 Then
                            str = lng_Gets(IDS.All_production_test)
                        Else
                            ' From the second test on the prompt shows "#n", where n is the
                            ' counter plus 1.
                            str = lng_Gets(IDS.All_production_test) + "#" + CStr(gintProductionTest + 1)
                        End If
                        ' The prompt stays up with no timeout until a key arrives in WAITUSER.
                        app_MsgBox(True, MSGBOXTYP.INFO, str + vbLf + lng_Gets(IDS.Premere_OK_per_eseguire_il_test), -1, False, "")
                        intStsMenu = STSMENU.WAITUSER
                    Case DIRECTPROC.INPUTPWD_SERVICE, DIRECTPROC.INPUTPWD_PRODUCTION
                        ' The password box replaces the buttons. Esc and the entered text are
                        ' handled during WAITUSER.
                        gCtl.Ctl(19).ctl.Visible = False
                        gCtl.Ctl(18).ctl.Visible = False
                        gCtl.Ctl(20).ctl.Visible = False
                        str = lng_Gets(IDS.Inserire_password)
                        ' The maximum input length equals the length of the code expected for the
                        ' chosen menu.
                        app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, str, IIf(dp = DIRECTPROC.INPUTPWD_SERVICE, "12345".Length, "54321".Length), True)
                        intStsMenu = STSMENU.WAITUSER
                        ' Starts the 5 s inactivity window that WAITUSER checks.
                        lngTimeStart = System.DateTime.Now.Ticks
                    Case DIRECTPROC.SETUPBUZZER
                        gCtl.Ctl(19).ctl.Visible = True
                        gCtl.Ctl(18).ctl.Visible = True
                        gCtl.Ctl(20).ctl.Visible = False
                        ' The wording comes from ini entry 10: "0" offers to enable and any other
                        ' value offers to disable, matching the toggle done on confirmation.
                        str = IIf(gauIni(10).Val = "0", lng_Gets(IDS.Abilitare), lng_Gets(IDS.Disabilitare)) & " " & lng_Gets(IDS.il_Beep)
                        app_MsgBox(True, MSGBOXTYP.INFO, str & "?", -1, True, "")
                        intStsMenu = STSMENU.WAITUSER
                    Case DIRECTPROC.RESETBOARDMEMORY
                        gCtl.Ctl(19).ctl.Visible = True
                        gCtl.Ctl(18).ctl.Visible = True
                        gCtl.Ctl(20).ctl.Visible = False
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Resettare_la_scheda) + "?", -1, True, "")
                        intStsMenu = STSMENU.WAITUSER
                    Case DIRECTPROC.REPORTS_CANCELLA
                        ' Without a report file the menu stays in INPUT and shows a 2 s notice.
                        If IO.File.Exists(App.strPath + "AC788reports.csv") Then
                            gCtl.Ctl(19).ctl.Visible = True
                            gCtl.Ctl(18).ctl.Visible = True
                            gCtl.Ctl(20).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Eliminare_reports) + "?", -1, True, "")
                            intStsMenu = STSMENU.WAITUSER
                        Else
                            ' Going back to INPUT without a prompt makes the next row key a new
                            ' choice.
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_report_disponibile), 2000, False, "")
                        End If
                    Case DIRECTPROC.REPORTS_ESPORTA
                        If IO.File.Exists(App.strPath + "AC788reports.csv") Then
                            ' Export needs the SD card folder and refuses to overwrite a report
                            ' already on the card.
                            If IO.Directory.Exists("\SDMemory\") Then
                                ' The Reports folder is created on demand, before the duplicate
                                ' check.
                                If IO.Directory.Exists("\SDMemory\Reports\") = False Then IO.Directory.CreateDirectory("\SDMemory\Reports\")
                                If IO.File.Exists("\SDMemory\Reports\AC788reports.csv") Then
                                    intStsMenu = STSMENU.INPUT
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_gia_presenti), 2000, False, "")
                                Else
                                    gCtl.Ctl(19).ctl.Visible = True
                                    gCtl.Ctl(18).ctl.Visible = True
                                    gCtl.Ctl(20).ctl.Visible = False
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Esportare_reports) + "?", -1, True, "")
                                    intStsMenu = STSMENU.WAITUSER
                                End If
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_supporto_disponibile), 2000, False, "")
                            End If
                        Else
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_report_disponibile), 2000, False, "")
                        End If

                    Case DIRECTPROC.REPORTS_VEDI
                        If IO.File.Exists(App.strPath + "AC788reports.csv") Then
                            ' Viewing needs no confirmation and goes straight to the report page
                            ' once the file exists.
                            blnRefresh = True : intStsMenu = STSMENU.done : gPagNew = app_GotoPag(PAG.U64)
                        Else
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_report_disponibile), 2000, False, "")
                        End If
                    Case DIRECTPROC.REPORTS_STAMPA
                        If IO.File.Exists(App.strPath + "AC788reports.csv") Then
                            gCtl.Ctl(19).ctl.Visible = True
                            gCtl.Ctl(18).ctl.Visible = True
                            gCtl.Ctl(20).ctl.Visible = False
                            ' The line count in the prompt comes from this read. The file is read
                            ' again when printing starts.
                            i = app_ReadTextFileInLines(App.strPath + "AC788reports.csv", astrR)
                            ' The line count reported is three times the number of report records.
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Stampare_reports) + "?" + vbLf + CStr(3 * i) + lng_Gets(IDS.righe) + vbLf + lng_Gets(IDS.controllare_carta), -1, True, "")
                            intStsMenu = STSMENU.WAITUSER
                        Else
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_report_disponibile), 2000, False, "")
                        End If

                    Case DIRECTPROC.UPDATE_DATABASE
                        If IO.Directory.Exists("\SDMemory\db\") Then
                            ' At least one .db file must be present before the update is offered.
                            astrR = IO.Directory.GetFiles("\SDMemory\db\", "*.db")
                            If Not IsNothing(astrR) Then
                                If astrR.Length > 0 Then
                                    gCtl.Ctl(19).ctl.Visible = True
                                    gCtl.Ctl(18).ctl.Visible = True
                                    gCtl.Ctl(20).ctl.Visible = False
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Aggiornare_Db) + "?", -1, True, "")
                                    intStsMenu = STSMENU.WAITUSER
                                Else
                                    intStsMenu = STSMENU.INPUT
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_aggiornamento), 2000, False, "")
                                End If
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_aggiornamento), 2000, False, "")
                            End If
                        Else
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_supporto_disponibile), 2000, False, "")
                        End If
                    Case DIRECTPROC.UPDATE_APPLICATION
                        ' Only the existence of the update folder is checked here, not its
                        ' contents.
                        If IO.Directory.Exists("\SDMemory\u\") Then
                            gCtl.Ctl(19).ctl.Visible = True
                            gCtl.Ctl(18).ctl.Visible = True
                            gCtl.Ctl(20).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Aggiornare_l_applicazione) + "?", -1, True, "")
                            intStsMenu = STSMENU.WAITUSER
                        Else
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_supporto_disponibile), 2000, False, "")
                        End If
                    Case DIRECTPROC.TANKLEVEL_INPUT
                        gCtl.Ctl(19).ctl.Visible = True
                        gCtl.Ctl(18).ctl.Visible = True
                        gCtl.Ctl(20).ctl.Visible = False
                        str = lng_Gets(IDS.Valore_livello_bombola)
                        ' Numeric box with at most 5 characters, with the weight unit shown in
                        ' brackets under the prompt.
                        app_InputBox(True, INPUTBOXTYP.NUMERIC, str + vbLf + "[" + app_GetsUdm(DIMENSION.PESOK) + "]", 5, False)
                        ' Reads the current adjustment to prefill the input box.
                        io_GetData(TYPEDATA.VALUE, ioSetup.fAdjustFill, sngVal, intRecyclePrevio)
                        ' The stored value is in EU units and is converted for display when the
                        ' metric is EN. This is the mirror of the conversion done on input.
                        If gidMetrica = GMETRICA.EN Then sngVal = app_ValConvert(sngVal, DIMENSION.PESOK, GMETRICA.EU, GMETRICA.EN)
                        ' Prefills the box with the current value to two decimals, for example 7.5
                        ' becomes "7.50".
                        txtMobInput.Text = (String.Format("{0:F2}", sngVal))
                        intStsMenu = STSMENU.WAITUSER

                    Case DIRECTPROC.VIDEO
                        Dim blnPlayer As Boolean
                        Dim intVideo As Short
                        Dim strFile As String
                        Dim strFilter As String
                        Dim astrFiles() As String
                        Dim astrFields() As String
                        str = ""
                        blnPlayer = False
                        ' INPUT is set first so every early exit below leaves the menu accepting
                        ' keys.
                        intStsMenu = STSMENU.INPUT
                        ' Exit Sub leaves without reaching ENDLOOP. The state is already INPUT and
                        ' blnRefresh is False, so the next key is read normally.
                        If Not IO.Directory.Exists("\SDMemory\") Then
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_supporto_disponibile), 2000, False, "")
                            Exit Sub
                        End If
                        ' The player is looked for in the application folder first, then at the
                        ' card root, then in the update folder on the card.
                        If IO.File.Exists(App.strPath + "player.exe") Then
                            str = App.strPath
                            blnPlayer = True
                        ElseIf IO.File.Exists("\SDMemory\player.exe") Then
                            str = "\SDMemory\"
                        ElseIf IO.File.Exists("\SDMemory\u\player.exe") Then
                            str = "\SDMemory\u\"
                        End If
                        If blnPlayer = False And Not (str = "") Then
                            blnPlayer = True
                            ' Copies the player into the application folder, overwriting any
                            ' existing copy, so later runs find it locally.
                            IO.File.Copy(str + "player.exe", App.strPath + "player.exe", True)
                        End If
                        If blnPlayer = False Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, "player.exe" + vbLf + lng_Gets(IDS.non_disponibile), 2000, False, "")
                        Else
                            strFilter = "*.wmv"
                            intVideo = 0
                            ' Without the Multimedia folder, or with no .wmv files in it, intVideo
                            ' stays 0 and a not-available notice is shown instead of the list.
                            If IO.Directory.Exists("\SDMemory\Multimedia\") Then
                                astrFiles = IO.Directory.GetFiles("\SDMemory\Multimedia\", strFilter)
                                ' Sorted so that the list order follows the file paths.
                                Array.Sort(astrFiles)
                                If astrFiles.Length > 0 Then
                                    ' Resized to exactly one entry per file, so entries from an
                                    ' earlier run are dropped.
                                    ReDim aulstVdata(astrFiles.Length - 1)
                                    For i = 0 To astrFiles.Length - 1
                                        strFile = IO.Path.GetFileNameWithoutExtension(astrFiles(i))
                                        ' File names split on "_" into four parts; a shorter one is listed as it is.
                                        ' For example "a_b_c_d" shows "d", dates "c", and passes
                                        ' "c b" to the player.
                                        astrFields = strFile.Split("_")
                                        If astrFields.Length > 3 Then
                                            aulstVdata(i).des = astrFields(3)
                                            aulstVdata(i).dat = astrFields(2)
                                            aulstVdata(i).des1 = astrFields(2) & " " & astrFields(1)
                                        Else
                                            aulstVdata(i).des = strFile
                                            aulstVdata(i).dat = ""
                                            aulstVdata(i).des1 = ""
                                        End If
                                    Next i
                                    intVideo = aulstVdata.Length
                                End If
                            End If
                            If intVideo > 0 Then
                                lstV = New clsLstMobile
                                lstV.BackColor = Color.White
                                lstV.ColFrame = Color.Black
                                lstV.Font = New Font("Arial", 9.0!, FontStyle.Bold)
                                lstV.FontMini = New Font("Courier New", 9.0!, FontStyle.Regular)
                                lstV.ForeColor = Color.Black
                                lstV.ForecolorMini = Color.Green
                                lstV.ColorBackSel = gColBackButton
                                lstV.Grid = True
                                lstV.HeightItem = 33
                                lstV.LeftTextItem = 1
                                ' More than five videos are placed at the top and scroll inside
                                ' the 150 px high list.
                                If intVideo > 5 Then
                                    lstV.Location = New Point(5, 38)
                                Else
                                    ' With five videos or fewer the list is centred on y 120. For
                                    ' example 3 videos give 120 - 33 * 1.5 = 70.5, which CInt
                                    ' rounds to even, giving 70.
                                    lstV.Location = New Point(5, CInt(120 - lstV.HeightItem * (intVideo / 2)))
                                End If
                                lstV.Name = "lstV"
                                lstV.ScrollVerticalVisible = True
                                lstV.SelectedIndex = -1
                                lstV.Size = New Size(310, 150)
                                lstV.Text = ""
                                lstV.TopTextItem = 0
                                ' Kept hidden until the items are added.
                                lstV.Visible = False
                                fMain.SuspendLayout()
                                gCtl.Ctl(19).ctl.Visible = True
                                gCtl.Ctl(18).ctl.Visible = True
                                gCtl.Ctl(20).ctl.Visible = False
                                ' The list is added to the form inside a suspended layout and is
                                ' filled and shown afterwards.
                                fMain.Controls.Add(lstV)
                                fMain.ResumeLayout(False)
                                lstV.ItemsAdd(aulstVdata)
                                lstV.Visible = True
                                ' The first video is preselected and scrolled into view, so
                                ' pressing OK at once plays it.
                                lstV.SelectedIndex = 0
                                lstV.ItemVisible(lstV.SelectedIndex)
                                lstV.BringToFront()
                                lstV.Focus()
                                ' Keys now go to the VIDEO case in WAITUSER until Esc closes the
                                ' list.
                                intStsMenu = STSMENU.WAITUSER
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, "Video" + vbLf + lng_Gets(IDS.non_disponibile), 2000, False, "")
                            End If
                        End If
                    Case DIRECTPROC.ETHERNET_DHCP
                        ' Switches to DHCP, applies it, then returns to the parent menu.
                        app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "TYPE", "AddressType", "DHCP")
                        ' Once DHCP is written, the change is applied and a 2.5 s confirmation is
                        ' shown. The procedure then navigates to idmenur, the setup menu, without
                        ' any prompt.
                        app_ChangeNetworkSetting()
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.DHCP_set_correctly), 2500, False, "")
                        blnRefresh = True
                        intStsMenu = STSMENU.done
                        gPagNew = app_GotoPag(em.idmenur)
                    Case DIRECTPROC.UNPAIR_BT
                        ' Disconnects and disables Bluetooth, then stays on the menu in INPUT with
                        ' a 3 s notice.
                        BlueTooh_Disconnect()
                        BlueTooh_Disable()
                        intStsMenu = STSMENU.INPUT
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Reset_Device_Paired), 3000, False, "")
                    Case DIRECTPROC.ENABLEDISABLE_BT
                        Dim sngBt As Single
                        Dim strBt As String
                        Dim strBtAddr As String
                        ' Flips the flag and writes the new state through io_SetData and the
                        ' values ini. It then navigates to idmenur, the setup menu.
                        If gblnBTFunctionEnable Then
                            gblnBTFunctionEnable = False
                            BlueTooh_Disconnect()
                            sngBt = 0
                            strBt = String.Format("{0:F2}", sngBt)
                            io_SetData(TYPEDATA.VALUE, ioSetup, sngBt, -1)
                            ' The state is stored as "0.00" or "1.00".
                            io_IniWriteValueString("AC788lib_values.ini", Nothing, ioSetup.ToString, strBt)
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Bluetooth_disabled), 3000, False, "")
                        Else
                            gblnBTFunctionEnable = True
                            sngBt = 1
                            strBt = String.Format("{0:F2}", sngBt)
                            io_SetData(TYPEDATA.VALUE, ioSetup, sngBt, -1)
                            io_IniWriteValueString("AC788lib_values.ini", Nothing, ioSetup.ToString, strBt)
                            ' The stored address decides which message follows enabling.
                            strBtAddr = io_IniGetValueString("AC788app.ini", "APPLICATION", "Btaddress")
                            ' Null characters and spaces are stripped before checking. A
                            ' 12-character address gets the restart message with no timeout, while
                            ' "0" or any other length gets the 3 s pairing hint.
                            strBtAddr = strBtAddr.Replace(vbNullChar, "")
                            strBtAddr = strBtAddr.Replace(" ", "")
                            If strBtAddr <> "0" Then
                                If strBtAddr.Length = 12 Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Bluetooth_enabled) + vbLf + lng_Gets(IDS.Restart_AC_unit) + vbLf + lng_Gets(IDS.to_make_BLUETOOTH_connection), -1, False, "")
                                Else
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Bluetooth_enabled) + vbLf + lng_Gets(IDS.Pair_Device) + vbLf + lng_Gets(IDS.to_make_BLUETOOTH_connection), 3000, False, "")
                                End If
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Bluetooth_enabled) + vbLf + lng_Gets(IDS.Pair_Device) + vbLf + lng_Gets(IDS.to_make_BLUETOOTH_connection), 3000, False, "")
                            End If
                        End If
                        blnRefresh = True
                        intStsMenu = STSMENU.done
                        gPagNew = app_GotoPag(em.idmenur)

                    ' An unknown procedure code returns to INPUT.
                    Case Else
                        intStsMenu = STSMENU.INPUT
                End Select
            Case STSMENU.WAITUSER
                Select Case dp
                    ' While the video list is open, Esc closes it and OK starts the player on the
                    ' selected entry. Any other key only closes an open message box.
                    Case DIRECTPROC.VIDEO
                        If blnNoKey > -1 Then
                            ' Any key first closes an open message box before the key is acted on.
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                    ' The list is removed from the form before it is disposed.
                                    fMain.Controls.Remove(lstV)
                                    lstV.Dispose()
                                    gCtl.Ctl(0).ctl.Focus()
                                    blnRefresh = True
                                    ' LAYOUT redraws the menu page that was under the list.
                                    intStsMenu = STSMENU.LAYOUT
                                Case 19 'Start
                                    Try
                                        Dim proc As System.Diagnostics.Process
                                        ' The list stays open after starting the player, so
                                        ' another video can be chosen. A start that fails leaves
                                        ' the state unchanged.
                                        proc = Diagnostics.Process.Start(App.strPath + "player.exe", aulstVdata(lstV.SelectedIndex).des1)
                                    Catch ex As Exception

                                    End Try

                            End Select
                        End If
                    ' Confirmation for ship mode. OK applies it and goes to standby, while Esc and
                    ' any other key redraw the menu.
                    Case DIRECTPROC.PREPARETOSHIP
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                    blnRefresh = True
                                    intStsMenu = STSMENU.LAYOUT
                                Case 19 'Start
                                    app_SetShipMode()
                                    blnRefresh = True
                                    intStsMenu = STSMENU.done
                                    gPagNew = app_GotoPag(PAG.STBY)
                                Case Else
                                    intStsMenu = STSMENU.LAYOUT
                                    blnRefresh = True
                            End Select
                        End If
                    Case DIRECTPROC.PRODUCTIONALLTEST
                        Dim rc As Rectangle
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                ' Clears the production test state: the boot flag, the counter and
                                ' ini value 6, which is reset to its default.
                                Case 119
                                    ' Clears and outlines a band 10 * 4 + 3 = 43 px high starting
                                    ' at y 167, so it reaches y 210.
                                    rc = New Rectangle(1, 167, 316, 10 * 4 + 3)
                                    gGra.FillRectangle(gBruBack, rc)
                                    gGra.DrawRectangle(gPen, rc)
                                    ' With the counter back at 0, the next run starts test 1
                                    ' again.
                                    gblnProductionTestOnBoot = False
                                    gintProductionTest = 0
                                    gauIni(6).Val = gauIni(6).ValDef
                                    app_IniWriteVal(6)
                                Case 18 'ESC
                                    blnRefresh = True
                                    intStsMenu = STSMENU.LAYOUT
                                Case 19 'Start
                                    ' Counter values 0, 1 and 2 start tests 1, 2 and 3. Any other
                                    ' value starts test 1.
                                    Select Case gintProductionTest
                                        Case 0 : gPagNew = app_GotoPag(PAG.PRODUCTIONTEST1)
                                        Case 1 : gPagNew = app_GotoPag(PAG.PRODUCTIONTEST2)
                                        Case 2 : gPagNew = app_GotoPag(PAG.PRODUCTIONTEST3)
                                        Case Else : gPagNew = app_GotoPag(PAG.PRODUCTIONTEST1)

                                    End Select


                                    blnRefresh = True
                                    intStsMenu = STSMENU.done
                                Case Else
                                    intStsMenu = STSMENU.LAYOUT
                                    blnRefresh = True
                            End Select
                        End If
                    Case DIRECTPROC.RESETBOARDMEMORY
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                ' Esc has no action of its own. Like OK, it falls through to the
                                ' redraw below.
                                Case 19 'Start
                                    Dim chk As Integer
                                    ' The configuration file is rebuilt first, and only then is
                                    ' its checksum taken and stored. Reversing this order would
                                    ' store the checksum of the deleted file.
                                    IO.File.Delete(App.strPath + "AC788lib_gz.ini")
                                    io_Readconfiguration(0)
                                    chk = app_FileChksum(App.strPath + "AC788lib_gz.ini")
                                    ' The checksum is stored in ini entry 21, which is written out
                                    ' at once.
                                    gauIni(21).Val = chk
                                    app_IniWriteVal(21)
                            End Select
                            ' Any key, including Esc, ends the prompt and redraws the menu.
                            intStsMenu = STSMENU.LAYOUT
                            blnRefresh = True
                        End If
                    Case DIRECTPROC.SETUPBUZZER
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                Case 19 'Start
                                    ' Toggles between "0" and 1. The prompt text was chosen from
                                    ' the same value.
                                    gauIni(10).Val = IIf(gauIni(10).Val = "0", 1, 0)
                                    app_IniWriteVal(10)
                            End Select
                            ' Both Esc and OK redraw the menu, and only OK changes the setting.
                            intStsMenu = STSMENU.LAYOUT
                            blnRefresh = True
                        End If
                    Case DIRECTPROC.INPUTPWD_SERVICE, DIRECTPROC.INPUTPWD_PRODUCTION
                        Dim str As String
                        Dim strPwd As String
                        Dim pgReq As PAG
                        ' Ticks are 100 ns, so dividing by 10000 gives milliseconds. More than
                        ' 5000 ms without a pass through here cancels the entry as if Esc were
                        ' pressed.
                        If (System.DateTime.Now.Ticks - lngTimeStart) / 10000 > 5000 Then blnNoKey = 18
                        ' Any key other than Esc, including no key at all, falls into the
                        ' comparison. The timeout and the entered text are therefore checked on
                        ' every call, keyed or not.
                        Select Case blnNoKey
                            Case 18 'CANCEL
                                ' The box is closed before LAYOUT, so the menu is drawn without
                                ' it.
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                                intStsMenu = STSMENU.LAYOUT
                                blnRefresh = True
                            Case Else

                                ' The expected length and code depend on which password item was
                                ' chosen, and so does the menu opened on a match.
                                i = IIf(dp = DIRECTPROC.INPUTPWD_SERVICE, "12345".Length, "54321".Length)
                                strPwd = IIf(dp = DIRECTPROC.INPUTPWD_SERVICE, "12345", "54321")
                                pgReq = IIf(dp = DIRECTPROC.INPUTPWD_SERVICE, PAG.MENUSERVICE, PAG.MENUPRODUCTION)
                                ' Every pass that is not a cancel restarts the timer, so the 5 s
                                ' limit counts from the last pass, not from when the prompt
                                ' opened.
                                lngTimeStart = System.DateTime.Now.Ticks
                                str = txtMobInput.Text
                                ' The entry is compared only once it reaches the expected length.
                                ' Shorter input keeps the box open, and a wrong full-length entry
                                ' just redraws the menu.
                                If str.Length = i Then
                                    app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                                    ' A match opens the service or production menu. A mismatch
                                    ' redraws the menu and ends the attempt.
                                    If str = strPwd Then
                                        blnRefresh = True
                                        intStsMenu = STSMENU.done
                                        gPagNew = app_GotoPag(pgReq)
                                    Else
                                        intStsMenu = STSMENU.LAYOUT
                                        blnRefresh = True
                                    End If
                                End If
                        End Select
                    Case DIRECTPROC.REPORTS_CANCELLA
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                ' OK hides both buttons, then deletes the file if it is still
                                ' there.
                                Case 19 'ENTER
                                    gCtl.Ctl(19).ctl.Visible = False
                                    gCtl.Ctl(18).ctl.Visible = False
                                    If IO.File.Exists(App.strPath + "AC788reports.csv") Then
                                        ' A 1 s pause follows the delete, before the confirmation
                                        ' is shown.
                                        IO.File.Delete(App.strPath + "AC788reports.csv")
                                        System.Threading.Thread.Sleep(1000)
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Reports_eliminati), 2000, False, "")
                                    Else
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Nessun_report_disponibile), 2000, False, "")
                                    End If
                            End Select

                            intStsMenu = STSMENU.LAYOUT
                            blnRefresh = True
                        End If
                    Case DIRECTPROC.REPORTS_ESPORTA
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                    ' Esc hides both buttons. With either key the menu is redrawn
                                    ' below.
                                    gCtl.Ctl(19).ctl.Visible = False
                                    gCtl.Ctl(18).ctl.Visible = False
                                Case 19 'ENTER
                                    gCtl.Ctl(19).ctl.Visible = False
                                    gCtl.Ctl(18).ctl.Visible = False
                                    ' A wait message stays up during the copy and is closed after
                                    ' the progress bar.
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere), -1, False, "")
                                    Application.DoEvents()

                                    Try
                                        ' Copy does not overwrite. A target that appears after the
                                        ' check throws and is reported as failed.
                                        IO.File.Copy(App.strPath + "AC788reports.csv", "\SDMemory\Reports\AC788reports.csv")
                                        app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 10)
                                        ' The bar is a fixed 10 steps of 400 ms, about 4 s, run
                                        ' after the copy has finished. It does not track the copy.
                                        For i = 0 To 9
                                            Threading.Thread.Sleep(400)
                                            app_ProgressBar(True, PROGRESSTYP.VALUE, i, 100)
                                            Application.DoEvents()
                                        Next i
                                        app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                                        Application.DoEvents()
                                    Catch ex As Exception
                                        Application.DoEvents()
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Operazione_fallita), 2000, False, "")
                                        Application.DoEvents()
                                    End Try
                                    ' Closes a progress bar or message box that is still shown,
                                    ' after success and after failure alike.
                                    If gblnPrgBarView Then
                                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                                    End If
                                    If gblnMsgBoxView Then
                                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                    End If
                            End Select


                            intStsMenu = STSMENU.LAYOUT
                            blnRefresh = True
                        End If
                    Case DIRECTPROC.REPORTS_STAMPA
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                    ' Esc only hides the buttons if they are still shown.
                                    If gCtl.Ctl(18).ctl.Visible = True Then
                                        gCtl.Ctl(19).ctl.Visible = False
                                        gCtl.Ctl(18).ctl.Visible = False
                                    End If
                                Case 19 'ENTER
                                    ' Printing runs only while OK is still shown, and OK is hidden
                                    ' before starting.
                                    If gCtl.Ctl(19).ctl.Visible = True Then
                                        Dim u() As String = Nothing
                                        gCtl.Ctl(19).ctl.Visible = False
                                        gCtl.Ctl(18).ctl.Visible = False
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere), -1, False, "")
                                        Application.DoEvents()

                                        ' The file is read again here, so lines added since the
                                        ' prompt are included.
                                        i = app_ReadTextFileInLines(App.strPath + "AC788reports.csv", astrR)
                                        Dim intRecupero As Single = 0
                                        Dim intCarica As Single = 0
                                        ' The end bound is evaluated once, before i is reset to 0,
                                        ' so the loop covers the line count returned just above.
                                        For i = 0 To i - 1
                                            u = astrR(i).Split(";")
                                            ' Each report line must have at least nine
                                            ' ";"-separated fields. Field 7 is recovered weight
                                            ' and field 8 is charged weight. Non-numeric values
                                            ' are left out of the totals.
                                            If u(7) <> "" Then
                                                If app_IsNumericString(u(7)) Then intRecupero = intRecupero + CSng(u(7))
                                            End If
                                            If u(8) <> "" Then
                                                If app_IsNumericString(u(8)) Then intCarica = intCarica + CSng(u(8))
                                            End If
                                        Next i

                                        ' Prints a header and the totals section, then one block
                                        ' for each recovered or charged value found in each line.
                                        prn_Intestazione(True)
                                        prn_AddLine(128, "1")
                                        prn_AddLine(9, lng_Gets(IDS.Reports))
                                        prn_AddLine(128, "1")
                                        prn_AddLine(8, lng_Gets(IDS.Dati_totali).ToUpper())
                                        ' The label is dot-padded to 15 characters, so "Label"
                                        ' becomes "Label.........." before the value and unit.
                                        str = lng_Gets(IDS.Recuperati).PadRight(15, ".") + app_ValVideo(DIMENSION.PESOK, intRecupero, False, -1, 0) + " " + app_GetsUdm(DIMENSION.PESOK)
                                        prn_AddLine(8, str)
                                        str = lng_Gets(IDS.Caricati).PadRight(15, ".") + app_ValVideo(DIMENSION.PESOK, intCarica, False, -1, 0) + " " + app_GetsUdm(DIMENSION.PESOK)
                                        prn_AddLine(8, str)
                                        prn_AddLine(128, "1")
                                        prn_AddLine(8, lng_Gets(IDS.Dati_parziali).ToUpper())
                                        prn_AddLine(128, "1")
                                        ' After the first loop ends, i again equals the line
                                        ' count, so this loop walks the same lines a second time.
                                        For i = 0 To i - 1


                                            Dim dat() As String
                                            u = astrR(i).Split(";")
                                            str = ""
                                            ' Field 1 must hold three "/"-separated parts, and
                                            ' they are printed in reverse order followed by field
                                            ' 2. For example "a/b/c" with time t prints as "c/b/a
                                            ' t".
                                            dat = u(1).Split("/")
                                            Dim res As String = dat(2) & "/" & dat(1) & "/" & dat(0) & " " & u(2)
                                            If u(7) <> "" Then
                                                str = prn_FormattaDes_Dat_Udm_pad(3 * 8, lng_Gets(IDS.Recuperati), app_ValVideo(DIMENSION.PESOK, CSng(u(7)), False, -1, 0), app_GetsUdm(DIMENSION.PESOK), 15, ".")
                                            End If
                                            ' A line prints a recovered block only when field 7 is
                                            ' present, and a charged block only when field 8 is
                                            ' present. Each block repeats the date and time.
                                            If str <> "" Then
                                                prn_AddLine(8, res)
                                                prn_AddLine(8, str)
                                                prn_AddLine(128, "1")
                                            End If
                                            str = ""
                                            If u(8) <> "" Then
                                                str = prn_FormattaDes_Dat_Udm_pad(3 * 8, lng_Gets(IDS.Caricati), app_ValVideo(DIMENSION.PESOK, CSng(u(8)), False, -1, 0), app_GetsUdm(DIMENSION.PESOK), 15, ".")
                                            End If
                                            If str <> "" Then
                                                prn_AddLine(8, res)
                                                prn_AddLine(8, str)
                                                prn_AddLine(128, "1")
                                            End If
                                        Next i
                                        ' The footer is added and the job is sent to the printer
                                        ' before the wait message closes.
                                        prn_PiePagina(True, True)
                                        prn_Print()
                                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                        ' Only Esc is shown again, and OK stays hidden.
                                        gCtl.Ctl(18).ctl.Visible = True
                                        If gblnPrgBarView Then
                                            app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                                        End If
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                        End If
                                    End If

                            End Select


                            intStsMenu = STSMENU.LAYOUT
                            blnRefresh = True
                        End If
                    Case DIRECTPROC.UPDATE_DATABASE
                        Dim strdb As String

                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                    gCtl.Ctl(19).ctl.Visible = False
                                    gCtl.Ctl(18).ctl.Visible = False
                                Case 19 'ENTER Start
                                    strdb = ""
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere) + vbLf + "...", -1, False, "")
                                    Application.DoEvents()
                                    gCtl.Ctl(19).ctl.Visible = False
                                    gCtl.Ctl(18).ctl.Visible = False
                                    Try
                                        ' The .db files are listed again at confirmation time, so
                                        ' this list may differ from the one counted during the
                                        ' check.
                                        Dim ui As IO.DirectoryInfo = New System.IO.DirectoryInfo("\SDMemory\db\")
                                        Dim fiArr As IO.FileInfo() = ui.GetFiles("*.db")
                                        Dim ri As IO.FileInfo
                                        i = fiArr.Length
                                        ' The bar's range is the number of files found.
                                        app_ProgressBar(True, PROGRESSTYP.SETUP, 0, i)
                                        Application.DoEvents()
                                        i = -1
                                        For Each ri In fiArr
                                            i = i + 1
                                            ' A file is accepted when db_ReadHeader returns 0 for
                                            ' it with the current language.
                                            If db_ReadHeader(ri.FullName, gidLngg) = 0 Then
                                                ' Each valid database is copied next to the
                                                ' application with "A" appended, for example "x.db"
                                                ' becomes "x.dbA". Any earlier copy is deleted first
                                                ' because Copy does not overwrite.
                                                If IO.File.Exists(App.strPath + ri.Name + "A") Then IO.File.Delete(App.strPath + ri.Name + "A")
                                                IO.File.Copy(ri.FullName, App.strPath + ri.Name + "A")
                                                If IO.File.Exists("\SDMemory\db\tmp0\" + ri.Name) Then IO.File.Delete("\SDMemory\db\tmp0\" + ri.Name)
                                                app_ProgressBar(True, PROGRESSTYP.VALUE, i, 100)
                                                fMain.lblMsgBox0.Text = ri.Name
                                                Application.DoEvents()
                                                ' One second is spent on each accepted file, with
                                                ' its name shown in the message box.
                                                System.Threading.Thread.Sleep(1000)
                                            Else

                                                If gblnMsgBoxView Then
                                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                                End If
                                                Application.DoEvents()
                                                ' An invalid header shows a message and the loop
                                                ' moves on to the next file.
                                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Database_non_valido), 1500, False, "")
                                                Application.DoEvents()
                                            End If
                                        Next ri
                                        app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                                        Application.DoEvents()
                                    Catch exp As Exception
                                        If IO.File.Exists("\SDMemory\db\tmp0\" + strdb) Then
                                            IO.File.Copy("\SDMemory\db\tmp0\" + strdb, App.strPath + strdb)
                                            IO.File.Delete("\SDMemory\db\tmp0\" + strdb)
                                            IO.Directory.Delete("\SDMemory\db\tmp0\")
                                        End If
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                        End If
                                        Application.DoEvents()
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Operazione_fallita) + vbLf + Err.Description, 2000, False, "")
                                        Application.DoEvents()
                                    End Try

                                    If IO.Directory.Exists("\SDMemory\db\tmp0\") Then IO.Directory.Delete("\SDMemory\db\tmp0\")
                                    ' Refreshes the online database flag after the copy, before
                                    ' the menu is redrawn.
                                    gblnDbOnLine = db_GetDBList()
                                    If gblnPrgBarView Then
                                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                                    End If
                                    If gblnMsgBoxView Then
                                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                    End If
                                    ' Esc is shown again, and OK stays hidden.
                                    gCtl.Ctl(18).ctl.Visible = True


                            End Select

                            intStsMenu = STSMENU.LAYOUT
                            blnRefresh = True
                        End If
                    Case DIRECTPROC.UPDATE_APPLICATION
                        If blnNoKey > -1 Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                Application.DoEvents()
                            End If
                            Select Case blnNoKey
                                Case 18 'ESC
                                    blnRefresh = True

                                    intStsMenu = STSMENU.LAYOUT
                                Case 19 'Start

                                    ' This only flags the update shutdown and goes to standby.
                                    ' Nothing is copied here.
                                    gShutDown = SHUTDOWN.UPDATE
                                    blnRefresh = True
                                    intStsMenu = STSMENU.done
                                    ' Goes to standby straight after setting the shutdown flag.
                                    gPagNew = app_GotoPag(PAG.STBY)
                            End Select

                        End If
                    Case DIRECTPROC.TANKLEVEL_INPUT
                        ' This case has no key guard. No key (-1) matches neither Cancel nor OK,
                        ' so the box stays open.
                        Select Case blnNoKey
                            Case 18 'Cancel
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                                intStsMenu = STSMENU.LAYOUT
                                blnRefresh = True
                            Case 19 'Ok
                                Dim strinp As String
                                Dim valinp As Single

                                ' The text is read before the box is closed.
                                strinp = txtMobInput.Text
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False)
                                ' Non-numeric text is dropped without a message, and the menu is
                                ' redrawn.
                                If app_IsNumericString(strinp) Then
                                    valinp = CSng(strinp)
                                    If gidMetrica = GMETRICA.EU Then
                                        ' With EU units the typed value is first converted to EN.
                                        ' The 5 to 15 check therefore always runs in EN units, and
                                        ' the shown range is converted to match.
                                        str = "[" & CStr(app_ValConvert(5, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)) & " - " & CStr(app_ValConvert(15, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)) & "]"
                                        valinp = app_ValConvert(valinp, DIMENSION.PESOK, GMETRICA.EU, GMETRICA.EN)
                                    Else
                                        str = "[" & CStr(5.0!) & " - " & CStr(15.0!) & "]"
                                    End If
                                    Application.DoEvents()
                                    ' The range is 5 to 15 in EN units. A value outside it keeps
                                    ' the old setting and shows the range in the display units.
                                    If valinp < 5.0! Or valinp > 15.0! Then
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Il_valore_non_e_corretto) + vbLf + str, 2000, False, "")
                                    Else
                                        ' The accepted value is converted back from EN to EU, so
                                        ' the stored setting is always in EU units whatever the
                                        ' display metric.
                                        valinp = app_ValConvert(valinp, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)
                                        io_SetData(TYPEDATA.VALUE, ioSetup.fAdjustFill, valinp, 0)
                                        ' The ini copy holds the same EU value that was passed to
                                        ' io_SetData, written with two decimals.
                                        str = String.Format("{0:F2}", (valinp))
                                        io_IniWriteValueString("AC788lib_values.ini", Nothing, ioSetup.fAdjustFill.ToString, str)
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valore_reimpostato), 2000, False, "")
                                    End If

                                    Application.DoEvents()

                                End If
                                ' Both OK and Cancel end with a redraw of the menu.
                                intStsMenu = STSMENU.LAYOUT
                                blnRefresh = True
                        End Select


                End Select

            ' -1 matches no state, so later calls do nothing until an INIT or GOTOSTS call.
            Case STSMENU.done
                intStsMenu = -1
                ' Hands control to the next page. gPag is the page being left and gPagNew is the
                ' page returned by app_GotoPag.
                app_StartPag(gPag, -1, gPagNew)
        End Select
ENDLOOP:
        ' A state that set blnRefresh runs the next state within the same call.
        If blnRefresh Then GoTo AGAIN
    End Sub

    ''' <summary>
    ''' Measures every item on the page at 14 pt bold Arial, then tries only the widest one at 12,
    ''' 10 and 8 pt until it fits the 260 px button. If it still does not fit at 8 pt, 7 is returned
    ''' without measuring. Returns 14 when every item fits.
    ''' </summary>
    Public Function FontMenu(ByVal pagina As Integer, ByVal quantevoci As Integer) As Integer
        Dim font As Font
        Dim fontsize As Integer = -1
        Dim size As Single
        Dim pg As Integer
        Dim idmac As Integer
        ' Widest width seen so far. It starts at -1, so the first item always sets it.
        Dim ymax As Integer = -1
        Dim fs As SizeF
        Dim maxW As Integer = LAY_MENUWIDTHCTL
        ' Index of the widest item. Only this item is measured at the smaller sizes.
        Dim idwm As Integer = -1
        size = 14 : font = New Font("Arial", size, FontStyle.Bold)
        ymax = -1

        For pg = 0 To quantevoci - 1
            idmac = ((pagina * LAY_MENUNUM) + pg)
            ' Widths are compared as floats but stored truncated in an Integer, so an item only a
            ' fraction of a pixel over 260 still fits.
            fs = gGra.MeasureString(em.voci(idmac).strdes, font)
            ' The strict comparison keeps the first of several equally wide items.
            If fs.Width > ymax Then
                ymax = fs.Width
                idwm = idmac
            End If
        Next pg
        ' Each Font is disposed right after it is used for measuring.
        font.Dispose()

        ' Nothing below 14 is tried when the widest item fits.
        If ymax > maxW Then
            size = 12 : font = New Font("Arial", size, FontStyle.Bold)
            fs = gGra.MeasureString(em.voci(idwm).strdes, font)
            font.Dispose()
            If fs.Width > maxW Then
                size = 10 : font = New Font("Arial", size, FontStyle.Bold)
                fs = gGra.MeasureString(em.voci(idwm).strdes, font)
                font.Dispose()
                If (fs.Width > maxW) Then
                    size = 8 : font = New Font("Arial", size, FontStyle.Bold)
                    fs = gGra.MeasureString(em.voci(idwm).strdes, font)
                    font.Dispose()
                    If (fs.Width > maxW) Then
                        size = 7
                    End If
                End If
            End If
        End If


        ' size only ever holds 14, 12, 10, 8 or 7, so the conversion is exact.
        fontsize = CInt(size)
        FontMenu = fontsize
    End Function

    ''' <summary>
    ''' Each character code is decremented by one and then XORed with the key, which cycles through
    ''' its four bytes. The output has the same length as the input.
    ''' </summary>
    Public Function PassCodeDecode(ByVal Cripted As String) As String
        Dim sRetVal As String = "(no!one)"
        Dim vkey() As Byte = {0, 0, 0, 0}
        Dim Loop1 As Integer, Loop2 As Integer
        Dim vCript() As Byte
        Dim temp As Char
        ' ASCII encoding turns any non-ASCII character into "?" before decoding.
        vCript = System.Text.Encoding.ASCII.GetBytes(Cripted)
        Loop1 = 0 : Loop2 = 0

        ' Input of zero or one character returns the fixed placeholder unchanged.
        If Cripted.Length > 1 Then
            temp = Chr(0)
            ' Loops over the input length, which equals the byte count because ASCII encoding
            ' gives one byte per character.
            For Loop1 = 0 To Cripted.Length - 1
                ' The subtraction is done on the byte value, and the result is converted back to a
                ' byte before the XOR.
                vCript(Loop1) = CByte(vCript(Loop1) - 1)
                vCript(Loop1) = vCript(Loop1) Xor vkey(Loop2)
                ' Loop2 runs 0, 1, 2, 3 and back to 0, so characters 0 to 5 use key bytes 0, 1, 2,
                ' 3, 0 and 1.
                If Loop2 >= 3 Then Loop2 = 0 Else Loop2 = Loop2 + 1
            Next

            ' The whole byte array is turned back into ASCII text.
            sRetVal = System.Text.Encoding.ASCII.GetString(vCript, 0, vCript.Length)
        End If
        PassCodeDecode = sRetVal
    End Function

End Module
