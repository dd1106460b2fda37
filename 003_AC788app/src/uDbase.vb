Option Explicit On

Imports System.IO
Imports System.Collections.Generic


''' <summary>
''' Drives the vehicle-database browser as a resumable state machine. wDbase_Automa is called again
''' for every init, jump, key or I/O event. It runs states in a loop while each state asks to
''' continue, and returns as soon as a state must wait for input. Before browsing it reads the
''' database header and, for protected databases, runs the SoftwareProtection unlock dialogs, which
''' may replace the database file with a pending "A" copy. Browsing walks the levels with
''' db_DbScroll into lstM until the last level fills the two-column lstcolDb, from which the charge
''' and titles go into gastrCliente; when gblnPelveBexProcedureDb is set, the native FindTecDoc
''' search picks the record instead and offers a choice when candidates disagree on the charge.
''' </summary>
Module uDbase
    ' The gastrCliente slots the vehicle database fills: charge, make (series) and model.
    Private Const CARICA_GAS As Integer = IDCLI.CARICA
    Private Const SERIE As Integer = IDCLI.MARCA
    Private Const MODELLO As Integer = IDCLI.MODELLO


#Region " FUNCTION "

    'Routine che carica il database Ecold
    Public Declare Function LoadEcoldDb Lib "ecolddbCE.dll" (ByVal wFilename As String, ByVal language As Integer) As Integer

    'Chiude il database
    Public Declare Sub CloseEcoldDb Lib "ecolddbCE.dll" ()

    ' Ricerca la stringa wTecdoc nel TecDoc. 
    ' Se trovata restituisce l'indice del record piu vicino.
    ' Altrimenti restituisce -1.
    ' La decription viene inserita in wDescriptions
    Public Declare Function FindTecDoc Lib "ecolddbCE.dll" (ByVal wTecdoc As String, ByVal wDescritions As String, ByVal wDes_size As Integer) As Integer

    '
    ' void	SoftwareProtection( char *pCode, unsigned char Mode, uint Id, uint dbVersion)
    '
    '		pCode		= puntatore ad una stringa contenente il codice
    '		Mode		= 0 - legge dall'hardware il codice ed inserisce in pCode
    '					= 1 - scrive nell'hardware il codice contenuto in pCode
    '					= 2 - controlla se il codice contenuto in pCode è corretto
    '					= 3 - ritorna zero se il pCode contenuto nell'hardware è uguale a pCode
    '		Id			= 01 = ECOLD
    '					= 02 = UNIVERSAL TEXT
    '					= 03 = KTYPE
    '					= 04 = ECO
    '					= 05 = AC672
    '					= 06 = INTERNATIONAL
    '					= 07 = OPTIMA
    '		dbVersion		= versione data base
    '					= es. 1.2 -> 12
    '					= es. 3.3 -> 33
    '		ritorna >= 0 se ok
    '				 =-1 se errore

    Private Declare Function SoftwareProtection Lib "AC788lib.dll" (ByVal pCode As String, ByVal Mode As Byte, ByVal Id As UInteger, ByVal dbVersion As UInteger) As Byte


    Dim tmrLogo As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Counts one-second ticks in the static backcount and hides the logo on the fifth. Starting at
    ''' 1, ticks one to four raise it to 5, and the fifth tick disables the timer, resets the
    ''' counter to 1 for the next start and hides picLogoCopyright, so the logo stays up about five
    ''' seconds.
    ''' </summary>
    Sub tmrLogoEvent(ByVal myObject As System.Object, ByVal myEventArgs As System.EventArgs)
        Static backcount As Integer = 1
        io_DebugString("Timer Logo Interval: " & tmrLogo.Interval)
        If backcount = 5 Then
            io_DebugString("Timer Logo tick: " & backcount)
            tmrLogo.Enabled = False
            backcount = 1

            If picLogoCopyright.Visible Then
                picLogoCopyright.Visible = False
            End If

        Else
            ' A tick that arrives after the timer was disabled does not advance the count.
            If tmrLogo.Enabled Then
                io_DebugString("Timer Logo tick: " & backcount)
                backcount += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Arms the logo timer at one-second intervals; READFILEHEADER calls it right after drawing the
    ''' logo.
    ''' </summary>
    Public Sub tmrLogo_start()

        ' Removing before adding keeps exactly one handler attached, so repeated starts don't make
        ' each tick count twice.
        RemoveHandler tmrLogo.Tick, AddressOf tmrLogoEvent
        AddHandler tmrLogo.Tick, AddressOf tmrLogoEvent
        ' A timer that is already running is left alone, so a second start does not restart the
        ' countdown.
        If tmrLogo.Enabled = False Then
            tmrLogo.Interval = 1000
            tmrLogo.Enabled = True
        End If

    End Sub


#End Region

#Region " VARIABILI GLOBALI "

    ''' <summary>
    ''' Return codes of the native database calls; results of db_ReadHeader and LoadEcoldDb are
    ''' compared against ECOLDDB_OK, and any other value is treated as failure.
    ''' </summary>
    Enum dbRetValue
        ECOLDDB_OK = 0
        ECOLDDB_ERROPENFILE = 1
        ECOLDDB_ERRREADFILE = 2
        ECOLDDB_ERRMEM = 3
        ECOLDDB_ERRLANG = 4
    End Enum

    ''' <summary>
    ''' Current state of wDbase_Automa; it persists between calls, which is what lets the machine
    ''' resume where it waited.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Re-enable timer for the print button; WithEvents lets the Handles clause of tmrDB_Tick
    ''' follow each new instance assigned in USERINPUT.
    ''' </summary>
    Private WithEvents tmrDB As Timer

    ''' <summary>
    ''' Two-column list for the final data level; audata holds its rows and is also read by Stampa.
    ''' </summary>
    Private lstcolDb As clsLstMobile
    Private audata() As UDT_LSTCOLITEM


    ' intdbLevel: livello attuale del database
    ' intdbNextLvl: il livello da raggiungere nell'articolo
    Dim intdbLevel As Integer = 0
    ''' <summary>
    ''' Tells the next db_DbScroll call what to do: FORWARD to descend, BACKWARD to go up, or DATA
    ''' at the last level. LAYOUTPAGE and USERINPUT branch on it to tell a menu level from the data
    ''' page.
    ''' </summary>
    Dim intdbNextLvl As DBAUTO_NEXTLVL
    ''' <summary>
    ''' Descriptions and values read back after each db_DbScroll call; astrV is only copied at the
    ''' data level.
    ''' </summary>
    Dim astrD() As String
    Dim astrV() As String
    ''' <summary>
    ''' Multi-tap key table built by init_MyKeys and searched by FindLstIndexFromKey.
    ''' </summary>
    Dim myKeys As ArrayList

    ''' <summary>
    ''' One slot per level, indexes 0 to 8. astrTitles keeps the text picked at each level for the
    ''' title bar, the print-out and gastrCliente. aintSelect keeps the list index picked there, so
    ''' going back can restore it.
    ''' </summary>
    Dim astrTitles(8) As String
    Dim aintSelect(8) As Integer

    ''' <summary>
    ''' Logo box created in CtlSetup, drawn on in READFILEHEADER and disposed in STS.done.
    ''' </summary>
    Dim picLogoCopyright As PictureBox

    ''' <summary>
    ''' Milliseconds within which a further key press counts as another tap.
    ''' </summary>
    Private Const DELTA_MAX As Long = 850
    ''' <summary>
    ''' Record indexes returned by FindTecDoc, stored as text; the entry at gQuantiTecDoc preselects
    ''' lstM when the search falls back to normal browsing.
    ''' </summary>
    Private listOfTecDocIndex As List(Of String)

    Private indexTrace As Boolean
    ''' <summary>
    ''' Level descriptions collected in READFILEDATA during a PelveBex run; added to
    ''' glstMoreTecDocTypeData when a match is accepted.
    ''' </summary>
    Private listData As List(Of String)
    ''' <summary>
    ''' One readable description per entry of listTecdocFromDb, at the same index, used as the row
    ''' text of the candidate list.
    ''' </summary>
    Private listTitleDataTecDoc As List(Of String)

    ''' <summary>
    ''' Each parsed search record as its list of fields; the last field is the charge that is
    ''' compared for uniqueness and copied to uDati.intCarica.
    ''' </summary>
    Private listTecdocFromDb As List(Of List(Of String))

#End Region

#Region "   START DBASE   "

    ''' <summary>
    ''' Entry point of the state machine, and intMode decides how the call is used. INIT restarts at
    ''' STS.init, GOTOSTS jumps to the state given in intParam, and KEYPC hands a key or button id
    ''' to the current state. IOMESSAGE carries an I/O message unless the machine is already done.
    ''' The loop below keeps running states while each sets blnX and returns once a state leaves it
    ''' False, so states that wait for input are re-entered on the next call.
    ''' </summary>
    Sub wDbase_Automa(Optional ByVal intMode As modApp.AUTOMA = modApp.AUTOMA.none, _
                        Optional ByVal intParam As Integer = -1, _
                        Optional ByVal intOption As Integer = -1)

        ' Starts at -2, a value no state has, so the first pass always logs its state.
        Static intStsOld As Integer = -2
        Static strTitleSel As String
        ' Language in use when browsing began, kept across calls so STS.done can restore it.
        Static idLang As LNGG

        Dim blnX As Boolean = False
        Dim n As Integer
        ' -1 means no key; states test KeyPc > -1 before acting on it.
        Dim KeyPc As Integer = -1
        Dim IoMsg As IOMSG = -1
        Dim IoEventWparam As EWID = -1
        Dim uPag As modApp.PAG = modApp.PAG.init

        If intMode = modApp.AUTOMA.INIT Then
            intSts = STS.init
        End If

        If intMode = modApp.AUTOMA.GOTOSTS Then
            intSts = intParam
        End If

        If intMode = modApp.AUTOMA.KEYPC Then
            KeyPc = intParam
        End If

        If intMode = modApp.AUTOMA.IOMESSAGE Then

            ' Once the machine is done, I/O messages are dropped without touching the state.
            If intSts = STS.done Then
                Exit Sub
            End If

            IoMsg = intParam
            IoEventWparam = intOption

        End If

        ' Each pass runs one state; a state that sets blnX makes the next state run at once within
        ' the same call.
        Do

            ' Cleared on every pass so a state must opt in to continue; otherwise the sub returns
            ' and waits for the next event.
            blnX = False

            ' Per evitare il freezing...
            System.Windows.Forms.Application.DoEvents()

            ' State changes are logged only in PelveBex runs, and only when the state differs from
            ' the one logged last.
            If gblnPelveBexProcedureDb Then
                If intSts <> intStsOld Then
                    intStsOld = intSts
                    io_DebugString("   #uDbase STS: " & intSts.ToString)
                End If
            End If

            ' AUTOMA -------------------------------------------------------------------
            Select Case intSts

                ' ------------------------------------------------------
                Case STS.init

                    ' Removes the calling page's controls before CtlSetup builds this module's
                    ' own.
                    app_TogliControlli(fMain, False)

                    ' A PelveBex run resets its search state: blnPrimo makes READ_TECDOC run the
                    ' native search once, and the index and title lists start empty.
                    If gblnPelveBexProcedureDb Then
                        blnPrimo = True

                        listOfTecDocIndex = New List(Of String)

                        indexTrace = True

                        ' Several search types turn on the one-time preselection of lstM that
                        ' READ_TECDOC does when it falls back to browsing.
                        If gblnMoreTecDocType Then
                            blnIndexing = True
                        End If

                        listTitleDataTecDoc = New List(Of String)

                        gblnTecDocTypeFound = False

                    End If

                    blnX = True

                    intSts = STS.LAYOUT


                    ' Must run before USERINPUT, since FindLstIndexFromKey reads myKeys.
                    Call init_MyKeys()

                    ' International Version
                    ' Definizione lingua db: forzo la lingua a Inglese del caricamento db (menu automobile)
                    ' in maniera da vedere il nome dei veicoli in tale lingua
                    ' Cambio lingua
                    idLang = gidLngg
                    ' Russian is switched to English for the whole browse so vehicle names come
                    ' out in English; STS.done switches back using idLang.
                    If idLang = LNGG.RU Then
                        gidLngg = LNGG.EN
                        Call lng_ChangeLanguage()
                    End If


                Case STS.LAYOUT

                    CtlSetup()


                    gblnOnChangePag = False

                    gblnOpenAllKeys = True

                    blnX = True


                    ' creo codice stringa per personal code
                    PersonalCode = New String(" ", 19)

                    ' inizializzo abilitazione
                    gblncCodeOk = False
                    ' These flags steer the unlock dialogs. gblncCodeOk makes WAITINPUTYN take its
                    ' ESC path, and glbnWrongCcode makes it replay its OK path. gblnAbilitation_Ok
                    ' tells READFILEHEADER that the protection check has already passed.
                    gblnAbilitation_Ok = False
                    glbnWrongCcode = False

                    ' Default next state; the branches below may replace it with a waiting state.
                    intSts = STS.READFILEHEADER

                    'pronto a iniziare con i tasti
                    io_GoProcedure(IOPROC.IDLE, 2000)


                    ' PelveBex runs skip the subscription and unlock dialogs. With gblnTecDoc they
                    ' ask for confirmation and wait in LAYOUT_TECDOC; otherwise they finish
                    ' straight away.
                    If gblnPelveBexProcedureDb Then

                        If gblnTecDoc Then

                            Dim strMsg As String
                            strMsg = lng_Gets(IDS.Matching_TecDoc) & "?" & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
                            app_MsgBox(True, MSGBOXTYP.INFO, strMsg)

                            ' Waits here for the user's OK or ESC.
                            intSts = STS.LAYOUT_TECDOC

                        Else

                            blnX = True
                            intSts = STS.done
                            gblnTecDocTypeFound = False
                            uPag = app_GotoPag(gPagp)
                        End If

                    Else


                        ' Without a valid subscription the user must type a code shown next to the
                        ' serial number; WAITINPUTSN checks the input on each later call.
                        If gblnSubscriptionOk = False Then
                            app_MsgBox(False, MSGBOXTYP.INFO)
                            Dim strMsg As String
                            strMsg = "SN.:" & gstrSerialNumber & vbLf & lng_Gets(IDS.digitare_codice)
                            app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, strMsg, , True)
                            intSts = STS.WAITINPUTSN
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                        ElseIf gidDbSel = 0 Then
                            ' Only database 0 goes through the update and unlock checks here;
                            ' other selections go straight on to READFILEHEADER.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            ' Verifico se è presente un nuovo data base protetto da chiedere per sblocco
                            If File.Exists(App.strPath & gauDbIds(gidDbSel).strNf & "A") Then


                                ' A file with the same name plus "A" is a pending update, and the
                                ' user is asked whether to install it. WAITINPUTYN handles the
                                ' answer: OK installs it and ESC keeps the current file.
                                Dim strMsg(7) As String
                                strMsg(0) = lng_Gets(IDS.Aggiornamento_disponibile)
                                strMsg(1) = ":" & vbLf & "'"
                                strMsg(2) = gauDbIds(gidDbSel).strDes
                                strMsg(3) = "' "
                                strMsg(4) = lng_Gets(IDS.presente)
                                strMsg(5) = "." & vbLf
                                strMsg(6) = lng_Gets(IDS.Aggiornare)
                                strMsg(7) = "?"


                                app_MsgBox(True, MSGBOXTYP.ALARM, String.Concat(strMsg), , True)
                                intSts = STS.WAITINPUTYN
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                            Else ' no aggiornamento da chiedere

                                ' With no update pending, a header type byte of 10 or more marks a
                                ' protected database. Setting gblncCodeOk sends WAITINPUTYN down
                                ' its ESC path, which checks protection on the current file.
                                db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf, gidLngg)


                                If (uHead.TypeDB And &HFF) >= 10 Then
                                    intSts = STS.WAITINPUTYN
                                    gblncCodeOk = True
                                End If
                            End If
                        End If
                    End If


                Case STS.LAYOUT_TECDOC

                    ' Waits for the confirmation shown in LAYOUT: OK starts the search and ESC
                    ' returns to the previous page.
                    If KeyPc > -1 Then

                        Select Case KeyPc

                            Case CTL.BTNOK

                                app_MsgBox(False, MSGBOXTYP.INFO)
                                Dim strMsg As String
                                strMsg = lng_Gets(IDS.Matching_TecDoc) & vbLf & lng_Gets(IDS.Wait)
                                app_MsgBox(True, MSGBOXTYP.INFO, strMsg)
                                ' blnX stays False here, so the sub returns with the Wait message
                                ' shown, and READ_TECDOC runs on the next call.
                                intSts = STS.READ_TECDOC

                            Case CTL.BTNESC

                                app_MsgBox(False, MSGBOXTYP.INFO)

                                blnX = True
                                intSts = STS.done

                                gblnTecDocTypeFound = False
                                uPag = app_GotoPag(gPagp)

                        End Select

                    End If


                Case STS.WAITINPUTSN

                    ' Only the first two characters of the code computed from the displayed serial
                    ' number are compared with the typed text. On a match, the full code is stored
                    ' under INI.CODICE_SEZ_STR_S.
                    If txtMobInput.Text <> "" Then
                        Dim strcCode As String
                        strcCode = app_GetCodeSubscription(gstrSerialNumber_display)

                        If txtMobInput.Text = strcCode.Substring(0, 2) Then
                            gblnSubscriptionOk = True

                            With gauIni(INI.CODICE_SEZ_STR_S)
                                .Val = strcCode
                                Call app_IniWriteVal(INI.CODICE_SEZ_STR_S)

                            End With
                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            blnX = True
                            intSts = STS.READFILEHEADER

                            ' The header is read next with the protection check still pending.
                            gblnAbilitation_Ok = False

                        End If
                    End If

                    ' ESC abandons the dialog and leaves the browser.
                    If KeyPc > -1 Then

                        Select Case KeyPc

                            Case CTL.BTNESC

                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)

                                intSts = STS.done


                                uPag = app_GotoPag(gPagp)

                                blnX = True

                        End Select

                    End If

                Case STS.WAITINPUTYN

                    ' Flags set by earlier states stand in for a key press. gblncCodeOk selects
                    ' ESC, which checks and keeps the current file. glbnWrongCcode selects OK,
                    ' which retries with the "A" file after a wrong unlock code.
                    If gblncCodeOk Then

                        KeyPc = CTL.BTNESC

                    ElseIf glbnWrongCcode Then

                        KeyPc = CTL.BTNOK

                    End If

                    If (KeyPc > -1) Then
                        Select Case KeyPc 'ok

                            ' ESC keeps the current database: its header is read and, if it is
                            ' protected, SoftwareProtection decides whether an unlock code must be
                            ' typed.
                            Case CTL.BTNESC

                                app_MsgBox(False, MSGBOXTYP.INFO)

                                gblncCodeOk = True

                                blnX = True

                                'Lettura Header DbAutoclima.DB se ha gia il codice
                                db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf, gidLngg)

                                'Controlli se abilita Personal Code
                                If (uHead.TypeDB And &HFF) >= 10 Then
                                    ' When COMPARE_PCODE against "0" returns 0, the personal code
                                    ' is read and shown, and the user types a code of at least 10
                                    ' digits in WAITINPUTCCODE. Otherwise the version is shown and
                                    ' the database is treated as enabled. The Id is the low byte
                                    ' of TypeDB, and the version is VersioneDB divided by 10 with
                                    ' the remainder dropped, e.g. 33 gives 3.
                                    If (SoftwareProtection("0", ABILITATION.COMPARE_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10) = 0) Then

                                        SoftwareProtection(PersonalCode, ABILITATION.READ_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10)

                                        Dim strMsg As String
                                        strMsg = lng_Gets(IDS.digitare_codice) & vbLf & _
                                            lng_Gets(IDS.Personal_Code) & vbLf & _
                                            Mid(PersonalCode, 1, 18)

                                        app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 10)

                                        intSts = STS.WAITINPUTCCODE
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                    Else
                                        Dim infoMsg As String
                                        infoMsg = ShowDbVersion(uHead.TypeDB)
                                        app_MsgBox(True, MSGBOXTYP.INFO, infoMsg, 1500)

                                        intSts = STS.READFILEHEADER
                                        gblnAbilitation_Ok = True
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    End If

                                Else
                                    ' leggere il file
                                    intSts = STS.READFILEHEADER
                                    gblnAbilitation_Ok = True
                                End If

                            ' OK installs the update: the header of the "A" file is read and
                            ' checked the same way as on the ESC path.
                            Case CTL.BTNOK

                                app_MsgBox(False, MSGBOXTYP.INFO)

                                glbnWrongCcode = False

                                blnX = True

                                ' Reading this header leaves uHead describing the update, so the
                                ' protection values passed below and in WAITINPUTCCODE refer to
                                ' it.
                                db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf & "A", gidLngg)

                                'Controlli se abilita Personal Code
                                If (uHead.TypeDB And &HFF) >= 10 Then
                                    If (SoftwareProtection("0", ABILITATION.COMPARE_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10) = 0) Then

                                        SoftwareProtection(PersonalCode, ABILITATION.READ_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10)

                                        Dim strMsg As String
                                        strMsg = lng_Gets(IDS.digitare_codice) & vbLf & _
                                            lng_Gets(IDS.Personal_Code) & vbLf & _
                                            Mid(PersonalCode, 1, 18)

                                        app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 10)

                                        intSts = STS.WAITINPUTCCODE
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                    Else
                                        Dim infoMsg As String
                                        infoMsg = ShowDbVersion(uHead.TypeDB)
                                        app_MsgBox(True, MSGBOXTYP.INFO, infoMsg, 1500)

                                        intSts = STS.READFILEHEADER
                                        gblnAbilitation_Ok = True
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        'Ripristino versione vecchio DbAutoclima.DB che viene cancellato
                                        If File.Exists(App.strPath & gauDbIds(gidDbSel).strNf) Then
                                            ' The update replaces the current file by deleting it,
                                            ' copying the "A" file over and deleting the "A" file.
                                            ' This runs only when the current file exists.
                                            File.Delete(App.strPath & gauDbIds(gidDbSel).strNf)
                                            File.Copy(App.strPath & gauDbIds(gidDbSel).strNf & "A", App.strPath & gauDbIds(gidDbSel).strNf, True)
                                            File.Delete(App.strPath & gauDbIds(gidDbSel).strNf & "A")
                                        End If
                                    End If

                                Else

                                    ' An unprotected update is installed at once with the same
                                    ' replace steps.
                                    If File.Exists(App.strPath & gauDbIds(gidDbSel).strNf) Then
                                        File.Delete(App.strPath & gauDbIds(gidDbSel).strNf)
                                        File.Copy(App.strPath & gauDbIds(gidDbSel).strNf & "A", App.strPath & gauDbIds(gidDbSel).strNf, True)
                                        File.Delete(App.strPath & gauDbIds(gidDbSel).strNf & "A")

                                    End If

                                    ' leggere il file
                                    intSts = STS.READFILEHEADER
                                    gblnAbilitation_Ok = True
                                End If

                        End Select

                    End If

                Case STS.WAITINPUTCCODE

                    ' OK is offered only once 10 or more characters are typed; the OK handler
                    ' below checks that visibility, so an OK arriving with a shorter code does
                    ' nothing.
                    If Len(txtMobInput.Text) >= 10 Then

                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

                    End If

                    If KeyPc > -1 Then
                        Select Case KeyPc

                            Case CTL.BTNESC
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)

                                ' If gstrNfDb already names the current file, as READFILEHEADER
                                ' leaves it, ESC ends with a failure message. Otherwise it returns
                                ' to READFILEHEADER with the check still pending.
                                If gstrNfDb = App.strPath & gauDbIds(gidDbSel).strNf Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                                    intSts = STS.done
                                    uPag = app_GotoPag(gPagp)
                                    blnX = True

                                Else
                                    intSts = STS.READFILEHEADER
                                    gblnAbilitation_Ok = False
                                    blnX = True

                                End If

                            Case CTL.BTNOK
                                If gCtl.Ctl(CTL.BTNOK).ctl.Visible = True Then

                                    CCode = txtMobInput.Text

                                    blnX = True

                                    ' CHECK_CCODE returns 1 for a valid code. The personal code is
                                    ' then written back, and the "A" file is installed when
                                    ' gblncCodeOk is False, as it stays on the update path.
                                    If SoftwareProtection(CCode, ABILITATION.CHECK_CCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10) = 1 Then

                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Codice_valido) & "!", 2000)
                                        SoftwareProtection(PersonalCode, ABILITATION.WRITE_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10)

                                        'copia il file originale se protetto oppure se la password di sblocco iniziale è sbagliata 
                                        If gblncCodeOk = False Then

                                            If File.Exists(App.strPath & gauDbIds(gidDbSel).strNf) Then
                                                File.Delete(App.strPath & gauDbIds(gidDbSel).strNf)
                                                File.Copy(App.strPath & gauDbIds(gidDbSel).strNf & "A", App.strPath & gauDbIds(gidDbSel).strNf, True)
                                                File.Delete(App.strPath & gauDbIds(gidDbSel).strNf & "A")

                                            End If
                                        End If

                                        intSts = STS.READFILEHEADER

                                        gblnAbilitation_Ok = True


                                    Else

                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Codice_non_valido) & "!", 3000)
                                        ' A wrong code returns to WAITINPUTYN with glbnWrongCcode
                                        ' set, which replays that state's OK branch and asks for
                                        ' the code again; both buttons stay hidden meanwhile.
                                        intSts = STS.WAITINPUTYN

                                        glbnWrongCcode = True
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                    End If
                                End If

                        End Select

                    End If


                Case STS.READFILEHEADER

                    app_MsgBox(False, MSGBOXTYP.INFO)

                    ' composizione path e nome file database
                    gstrNfDb = App.strPath & gauDbIds(gidDbSel).strNf

                    ' db_ReadHeader fills uHead, which the protection calls, the logo text and
                    ' Stampa all read afterwards.
                    intRv = db_ReadHeader(gstrNfDb, gidLngg)
                    If intRv <> dbRetValue.ECOLDDB_OK Then

                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Database_non_valido), 2000)

                        intSts = STS.done
                        uPag = app_GotoPag(gPagp)
                        blnX = True

                    Else

                        ' A protected database not yet enabled repeats the check done in
                        ' WAITINPUTYN. If a code is needed, Exit Select leaves the whole state
                        ' before the list is loaded and before the logo is drawn.
                        If gblnAbilitation_Ok = False And (uHead.TypeDB And &HFF) >= 10 Then
                            If (SoftwareProtection("0", ABILITATION.COMPARE_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10) = 0) Then

                                SoftwareProtection(PersonalCode, ABILITATION.READ_PCODE, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10)

                                Dim strMsg As String
                                strMsg = lng_Gets(IDS.digitare_codice) & vbLf & _
                                    lng_Gets(IDS.Personal_Code) & vbLf & _
                                    Mid(PersonalCode, 1, 18)

                                app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 10)

                                intSts = STS.WAITINPUTCCODE
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                Exit Select
                            Else
                                Dim infoMsg As String
                                infoMsg = ShowDbVersion(uHead.TypeDB)
                                app_MsgBox(True, MSGBOXTYP.INFO, infoMsg, 1500)

                                gblnAbilitation_Ok = True
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If
                        End If

                        ' leggere il file
                        lstM.SelectedIndex = 0

                        ' Browsing always restarts at the top level with the first item selected.
                        intdbLevel = 0
                        intdbNextLvl = DBAUTO_NEXTLVL.FORWARD

                        intQuanti = db_DbScroll(intdbNextLvl, _
                                        lstM.SelectedIndex, _
                                        intdbLevel, _
                                        astrD, _
                                        astrV)

                        ' -1 from db_DbScroll means failure; any other value is the number of
                        ' items, copied into aulstMdata one at a time.
                        If intQuanti = -1 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                            intSts = STS.done
                            uPag = app_GotoPag(gPagp)
                            blnX = True

                        Else

                            For n = 0 To intQuanti - 1
                                ' ReDim Preserve with n as the upper bound resizes the array one
                                ' slot per item, so it ends with exactly intQuanti entries when
                                ' intQuanti is at least 1.
                                ReDim Preserve aulstMdata(n)
                                aulstMdata(n).des = astrD(n)
                            Next n

                            lstM.ItemsAdd(aulstMdata)

                            intListSelect = 0
                            blnX = True
                            intSts = STS.LAYOUTPAGE

                        End If
                    End If

                    ' International version
                    If gauDbIds(gidDbSel).copyright Then
                        Dim stringphormat As StringFormat
                        Dim pic As Bitmap
                        Dim imageGraph As Graphics
                        Dim rect As Rectangle
                        stringphormat = New StringFormat
                        pic = New Bitmap(picLogoCopyright.Image)
                        imageGraph = Graphics.FromImage(pic)
                        rect.X = 0
                        ' Text starts halfway down the box: with the 50-pixel height from
                        ' CtlSetup, 25 pixels from the top.
                        rect.Y = picLogoCopyright.Height / 2
                        rect.Width = picLogoCopyright.Width
                        rect.Height = picLogoCopyright.Height
                        stringphormat.Alignment = StringAlignment.Center
                        stringphormat.LineAlignment = StringAlignment.Near

                        Dim fntLogo As New Font("Arial", 8, FontStyle.Italic)
                        Dim brsLogo As New SolidBrush(Color.Yellow)
                        imageGraph.DrawString(gauDbIds(gidDbSel).strDes & vbLf & "rel. " & CStr(uHead.VersioneDB \ 10) & "." & CStr(uHead.VersioneDB Mod 10), _
                        fntLogo, _
                        brsLogo, _
                        rect, _
                        stringphormat)
                        fntLogo.Dispose()
                        brsLogo.Dispose()
                        imageGraph.Dispose()
                        ' The drawn copy replaces the image; STS.done disposes whichever image is
                        ' assigned here.
                        picLogoCopyright.Image = pic
                        picLogoCopyright.Visible = True
                        picLogoCopyright.BringToFront()
                        tmrLogo_start()

                    End If

                ' Moves one level forward or back according to intModo and reloads the list; both
                ' lists are hidden while they are rebuilt.
                Case STS.READFILEDATA

                    lstM.Visible = False
                    lstcolDb.Visible = False
                    Dim blnAddRow As Boolean = False

                    ' PelveBex runs skip the manual walk; this state only passes them on to
                    ' READ_TECDOC below.
                    If Not gblnPelveBexProcedureDb Then
                        intQuanti = 1
                        ' The walk repeats while a level returns exactly one item, so a level
                        ' whose only entry is "-" is passed through in the same direction without
                        ' stopping. It ends at the first level with a real entry, at the data
                        ' level, or when the count is not 1.
                        Do While intQuanti = 1

                            ' intModo: tasto premuto
                            Select Case intModo

                                ' Forward stores the selected item's text, plus its dat field when
                                ' present, as the title of the current level. It also remembers
                                ' the item's index and descends with the first item of the new
                                ' list selected.
                                Case MODOUTENTE.AVANTI

                                    intdbNextLvl = DBAUTO_NEXTLVL.FORWARD

                                    If intdbLevel < uHead.numLivelliSelAuto Then

                                        If aulstMdata(lstM.SelectedIndex).dat <> "" Then
                                            astrTitles(intdbLevel) = aulstMdata(lstM.SelectedIndex).des & " " & aulstMdata(lstM.SelectedIndex).dat
                                        Else
                                            astrTitles(intdbLevel) = aulstMdata(lstM.SelectedIndex).des
                                        End If

                                    End If

                                    aintSelect(intdbLevel) = lstM.SelectedIndex

                                    intdbLevel = intdbLevel + 1

                                    intListSelect = 0
                                ' Back is only entered with intdbLevel above 0, as USERINPUT
                                ' ensures. The level goes up and its title is cleared, and its old
                                ' choice comes back through intListSelect after the reload. lstM's
                                ' selection is set to the choice one level higher, because that
                                ' index is what is passed to db_DbScroll to rebuild this level.
                                Case MODOUTENTE.INDIETRO

                                    intdbNextLvl = DBAUTO_NEXTLVL.BACKWARD

                                    intdbLevel -= 1

                                    astrTitles(intdbLevel) = ""

                                    intListSelect = aintSelect(intdbLevel)

                                    If intdbLevel > 0 Then
                                        lstM.SelectedIndex = aintSelect(intdbLevel - 1)
                                    End If


                            End Select

                            ' Resets the list to its standard 120-pixel height; LAYOUTPAGE sizes
                            ' it again for the new rows.
                            lstM.Height = ALTEZZA_LST

                            ' intdbLevel: livello raggiunto
                            ' uHead.numLivelliSelAuto: livello finale
                            If intdbLevel = uHead.numLivelliSelAuto Then

                                ' sono arrivato al data
                                intdbNextLvl = DBAUTO_NEXTLVL.DATA

                            End If

                            ' Records whether this level has any entry other than "-".
                            blnAddRow = False
                            intQuanti = db_DbScroll(intdbNextLvl, lstM.SelectedIndex, intdbLevel, _
                                                    astrD, _
                                                    astrV)

                            If intQuanti > -1 Then

                                ' At the data level both description and value go into audata for
                                ' lstcolDb; a count of 0 gives an empty array.
                                If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then
                                    lstcolDb.ItemsClear()
                                    ReDim audata(intQuanti - 1)

                                    For n = 0 To intQuanti - 1
                                        If gblnPelveBexProcedureDb Then
                                            io_DebugString("Descrizione: " & astrD(n).ToString)
                                            io_DebugString("Dato: " & astrV(n).ToString)
                                        End If
                                        audata(n).des = astrD(n)
                                        audata(n).dat = astrV(n)
                                    Next n

                                    lstcolDb.ItemsAdd(audata)

                                Else

                                    lstM.ItemsClear()

                                    For n = 0 To intQuanti - 1

                                        ReDim Preserve aulstMdata(n)
                                        aulstMdata(n).des = astrD(n)


                                        ' "-" entries are placeholders: they stay in the list but
                                        ' don't count as a real row, and in PelveBex runs only
                                        ' real rows are added to strTitleTecDoc and listData.
                                        If aulstMdata(n).des <> "-" Then

                                            blnAddRow = True

                                            If gblnPelveBexProcedureDb Then
                                                strTitleTecDoc = strTitleTecDoc + astrD(n) & ","
                                                listData.Add(astrD(n))
                                            End If

                                        End If
                                    Next n

                                    lstM.ItemsAdd(aulstMdata)
                                    ' After going back this restores the earlier choice; going
                                    ' forward it is 0.
                                    lstM.SelectedIndex = intListSelect

                                End If

                            End If

                            If blnAddRow OrElse intdbNextLvl = DBAUTO_NEXTLVL.DATA Then
                                ' Uscita del ciclo
                                Exit Do
                            End If

                        Loop

                    End If

                    ' A failed read leaves the browser; otherwise the page is redrawn, or PelveBex
                    ' runs continue in READ_TECDOC.
                    If intQuanti = -1 Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                        intSts = STS.done
                        uPag = app_GotoPag(gPagp)

                    Else

                        If Not gblnPelveBexProcedureDb Then

                            intSts = STS.LAYOUTPAGE

                        Else

                            intSts = STS.READ_TECDOC

                        End If
                    End If

                    blnX = True

                ' Runs the native search once per run, guarded by blnPrimo, then chooses how to
                ' continue. It either accepts a single charge, offers a choice of candidates, or
                ' falls back to manual browsing.
                Case STS.READ_TECDOC

                    Dim isUnique As Boolean = True

                    If blnPrimo Then
                        blnPrimo = False
                        strTitleTecDoc = ""
                        listData = New List(Of String)
                        gstrNfDb = App.strPath & gauDbIds(gidDbSel).strNf
                        ' PelveBex runs search a separate database file in the program folder
                        ' instead of the selected one.
                        If gblnPelveBexProcedureDb Then gstrNfDb = App.strPath & "dbecold_tec.db"
                        io_DebugString("Percorso DB: " + gstrNfDb)
                        intRv = db_ReadHeader(gstrNfDb, gidLngg)


                        intQuanti = 0
                        listTecdocFromDb = New List(Of List(Of String))
                        ' The native library opens the file itself; the search below runs only
                        ' when this returns ECOLDDB_OK, and CloseEcoldDb closes the file
                        ' afterwards.
                        Dim retInit As Integer = LoadEcoldDb(gstrNfDb, 0)

                        Dim tecdoc As String
                        Dim ptr As Integer
                        Dim desc As String

                        If (retInit = dbRetValue.ECOLDDB_OK) Then

                            ' Every search string of every list in glstMoreTecDocTypeData is
                            ' looked up, and the hits of all of them are gathered in one
                            ' listTecdocFromDb.
                            For m As Integer = 0 To glstMoreTecDocTypeData.Count - 1
                                For Each strItem As String In glstMoreTecDocTypeData(m)

                                    ' copio il tecdoc da cercare
                                    io_DebugString("Look for: " + strItem)
                                    ' A 400-space buffer for FindTecDoc to write descriptions
                                    ' into; the same size is passed so the call knows its limit.
                                    tecdoc = Space(400)

                                    ptr = FindTecDoc(strItem, tecdoc, 400)

                                    ' -1 means not found; any other value is a record index, kept
                                    ' for preselecting lstM.
                                    If ptr <> -1 Then

                                        listOfTecDocIndex.Add(ptr.ToString)
                                        lstM.SelectedIndex = ptr
                                        gblnTecDocTypeFound = True

                                        ' The description text is split into records on "#" and
                                        ' each record into fields on "@". Empty records and
                                        ' records with fewer than two fields are dropped, and each
                                        ' kept record adds one to intQuanti.
                                        Dim values As String() = tecdoc.Split(CType("#", Char))

                                        For Each value As String In values
                                            If Not String.IsNullOrEmpty(value) Then
                                                Dim value2 As String() = value.Split(CType("@", Char))
                                                If value2.Length >= 2 Then

                                                    Dim listRecord As List(Of String) = New List(Of String)
                                                    intQuanti += 1

                                                    ' Declared without an initializer inside the loop,
                                                    ' so VB keeps its value from the previous record. It
                                                    ' holds the field count of the last full record and
                                                    ' starts at 0, which sends the first record to the
                                                    ' full branch.
                                                    Dim diffLevels As Integer

                                                    Dim cntLevel As Integer = value2.Length

                                                    ' A record with fewer fields than the last full one
                                                    ' copies the previously stored record and overwrites
                                                    ' its last fields with its own. With the nine-slot
                                                    ' astrTitles, a 3-field record gives j3 = 9 - 3 + 1
                                                    ' = 7. Fields 0 to 2 land in positions 7 to 9, and
                                                    ' positions 0 to 6 keep the previous record's
                                                    ' levels.
                                                    If cntLevel < diffLevels Then

                                                        If listTecdocFromDb.Count > 0 Then
                                                            For Each rec As String In listTecdocFromDb(listTecdocFromDb.Count - 1)
                                                                listRecord.Add(rec)
                                                            Next


                                                            Dim j3 As Integer = astrTitles.Length - cntLevel + 1
                                                            Dim k3 As Integer = 0

                                                            'copy key
                                                            While (k3 < cntLevel)
                                                                listRecord(j3) = value2(k3)
                                                                k3 += 1
                                                                j3 += 1
                                                            End While
                                                        End If
                                                    Else
                                                        ' Bisogna ampliare le voci del titolo.

                                                        diffLevels = value2.Length

                                                        ' A full record sets diffLevels to its field count
                                                        ' and copies its first nine fields into astrTitles,
                                                        ' so it needs at least nine fields. It is then
                                                        ' stored whole.
                                                        For i1 As Integer = 0 To astrTitles.Length - 1
                                                            astrTitles(i1) = value2(i1)
                                                        Next

                                                        For i2 As Integer = 0 To diffLevels - 1
                                                            listRecord.Add(value2(i2))
                                                        Next

                                                    End If

                                                    ' The description joins every field but the last
                                                    ' (the charge) with ", ": fields A, B, C, D give "A,
                                                    ' B, C".
                                                    desc = ""
                                                    For a As Integer = 0 To diffLevels - 3
                                                        desc = desc + listRecord(a) + ", "
                                                    Next

                                                    desc = desc + listRecord(diffLevels - 2)


                                                    ' Both lists grow together, so index i of
                                                    ' listTitleDataTecDoc describes record i of
                                                    ' listTecdocFromDb.
                                                    listTitleDataTecDoc.Add(desc)
                                                    listTecdocFromDb.Add(listRecord)

                                                End If
                                            End If

                                        Next
                                    End If

                                Next
                            Next

                            CloseEcoldDb()
                        End If

                        If gblnTecDocTypeFound Then
                            ' Every record is compared at the last position of record 0. If all
                            ' have the same charge it is taken directly; otherwise the user picks
                            ' in MORETECDOC_INIT. Charges 500, 500, 650 lead to a choice, while
                            ' 500, 500 give 500 without asking.
                            Dim lastIndex As Object = listTecdocFromDb(0).Count - 1
                            Dim tecdocToCompare0 = listTecdocFromDb(0)(lastIndex)
                            For Each l As List(Of String) In listTecdocFromDb
                                Dim tecdocToCompare1 = l(lastIndex)
                                If tecdocToCompare1 <> tecdocToCompare0 Then
                                    isUnique = False
                                    Exit For
                                End If
                            Next

                            If isUnique Then
                                uDati.intCarica = listTecdocFromDb(0)(lastIndex)
                            Else
                                blnX = True
                                intSts = STS.MORETECDOC_INIT
                                Exit Select
                            End If
                        End If

                        io_DebugString("Trovato = " & gblnTecDocTypeFound & " - Carica unica: " & isUnique)

                        ' Found records lead to the data step; when nothing is found, browsing
                        ' goes forward by hand.
                        intdbNextLvl = IIf(gblnTecDocTypeFound, DBAUTO_NEXTLVL.DATA, DBAUTO_NEXTLVL.FORWARD)

                        If intQuanti = -1 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                            intSts = STS.done
                            uPag = app_GotoPag(gPagp)
                            blnX = True

                        End If

                    End If


                    ' Outside PelveBex runs this state just redraws the current page.
                    If Not gblnPelveBexProcedureDb Then
                        io_DebugString("Chiamata normale DB")
                        intListSelect = 0
                        blnX = True
                        intSts = STS.LAYOUTPAGE
                    Else
                        io_DebugString("Chiamata da PelveBex DB")
                        intListSelect = 0

                        blnX = True


                        ' DATA means a charge is known. It is stored as the selected model the
                        ' same way the OK key does in USERINPUT, and the browser moves to the
                        ' standby page.
                        If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then

                            gblnDbAutoSelected = True
                            gblnDbPersonalSelected = False

                            strTitleAutoSelected = strTitleSel

                            If gblnMoreTecDocType Then
                                io_DebugString("Stringa titolo: " & strTitleTecDoc)
                                listTitleDataTecDoc.Add(strTitleTecDoc)
                            End If

                            gastrCliente(CARICA_GAS) = uDati.intCarica

                            io_DebugString("Carica gas: " & gastrCliente(CARICA_GAS))


                            If Not gblnPelveBexProcedureDb Then
                                io_DebugString("Match found")
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Modello_Selezionato), 1500)
                            End If

                            uPag = app_GotoPag(PAG.STBY)

                            ' When the main OK button asked for the browser, the page to return to
                            ' is reopened; the request is cleared once that page is standby.
                            If gblnBrowseDbRequest Then ' main Ok button has to open data base browser

                                If gblnBrowseDbRequest Then

                                    If gPagReturn <> PAG.init Then
                                        uPag = app_GotoPag(gPagReturn)
                                        If gPagReturn = PAG.STBY Then
                                            gblnBrowseDbRequest = False
                                            gPagReturn = PAG.init
                                        End If
                                    End If
                                End If
                            End If
                            If gblnPelveBexProcedureDb Then
                                ' isUnique is set to True at the start of every pass, so after a
                                ' choice made in MORETECDOC_USERINPUT this branch ends the run
                                ' with the picked charge.
                                If Not isUnique Then
                                    blnX = True
                                    intSts = STS.MORETECDOC_INIT
                                Else
                                    ' Ending the run clears gblnPelveBexProcedureDb, sets
                                    ' gblnPelveBexIntroProc and reports the match.
                                    io_DebugString("uDbase: end scan DB, gPagp: " & gPagp.ToString)
                                    uPag = app_GotoPag(gPagp)

                                    gblnPelveBexProcedureDb = False
                                    gblnPelveBexIntroProc = True
                                    intSts = STS.done
                                    blnX = True

                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Match_Found), 1500)
                                End If
                            End If
                            ' The levels collected in listData are kept as one more list in
                            ' glstMoreTecDocTypeData.
                            glstMoreTecDocTypeData.Add(listData)
                        Else
                            ' On the first fallback after the search, lstM is preselected at entry
                            ' gQuantiTecDoc (here 0) of listOfTecDocIndex, and READFILEDATA then
                            ' moves forward from it.
                            If gQuantiTecDoc = 0 And blnIndexing Then
                                blnIndexing = False
                                io_DebugString("Dbase: num TecDoc: " & gQuantiTecDoc.ToString)
                                lstM.SelectedIndex = CInt(listOfTecDocIndex(gQuantiTecDoc))
                            End If

                            ' The logo is hidden before browsing continues by hand.
                            picLogoCopyright.Visible = False
                            intModo = MODOUTENTE.AVANTI
                            blnX = True
                            intSts = STS.READFILEDATA
                        End If

                    End If

                    ' Nothing found in a PelveBex run ends the browser, overriding the
                    ' READFILEDATA step chosen above.
                    If gblnPelveBexProcedureDb = True And gblnTecDocTypeFound = False Then

                        blnX = True
                        intSts = STS.done
                        uPag = app_GotoPag(gPagp)

                    End If


                ' Clears the page before the candidate list is laid out.
                Case STS.MORETECDOC_INIT

                    app_TogliControlli(fMain, False)
                    blnX = True

                    intSts = STS.MORETECDOC_LAYOUT

                Case STS.MORETECDOC_LAYOUT

                    gblnOnChangePag = False

                    blnX = True

                    app_MsgBox(False, MSGBOXTYP.INFO)

                    ' One row per candidate record, whose text (des1) comes from
                    ' listTitleDataTecDoc at the same index.
                    Dim liv As Integer = 0

                    ' Reset to one slot before rows are added, so a previous list leaves no rows
                    ' behind.
                    ReDim aulstMdataTecDocs(0)

                    For Each l As List(Of String) In listTecdocFromDb

                        ReDim Preserve aulstMdataTecDocs(liv)

                        aulstMdataTecDocs(liv).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                        aulstMdataTecDocs(liv).intdat = 0
                        aulstMdataTecDocs(liv).des = ""
                        aulstMdataTecDocs(liv).des1 = listTitleDataTecDoc(liv)

                        liv = liv + 1
                    Next


                    ' The buttons come up disabled from the setup and are enabled only here, after
                    ' the rows exist.
                    CtlSetupSelectProcedure_MoreTecDoc()

                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True

                    lstMTecDocs.ItemsClear()
                    lstMTecDocs.ItemsAdd(aulstMdataTecDocs)
                    lstMTecDocs.Visible = True
                    lstMTecDocs.SelectedIndex = 0
                    lstMTecDocs.ItemVisible(lstMTecDocs.SelectedIndex)
                    lstMTecDocs.Focus()

                    blnX = True
                    intSts = STS.MORETECDOC_USERINPUT

                Case STS.MORETECDOC_USERINPUT

                    If KeyPc > -1 Then

                        Select Case KeyPc

                            Case CTL.BTNESC

                                blnX = True
                                intSts = STS.done
                                gblnTecDocTypeFound = False

                                uPag = app_GotoPag(gPagp)


                            ' The chosen row's last field becomes the charge, at the last index of
                            ' record 0. READ_TECDOC then runs again; blnPrimo is already False, so
                            ' no new search starts and its DATA branch finishes the run.
                            Case CTL.BTNOK

                                ' Set again so READ_TECDOC takes its PelveBex path.
                                gblnPelveBexProcedureDb = True

                                uDati.intCarica = listTecdocFromDb(lstMTecDocs.SelectedIndex)(listTecdocFromDb(0).Count - 1)
                                intdbNextLvl = DBAUTO_NEXTLVL.DATA

                                gQuantiTecDoc = 0

                                blnX = True
                                intSts = STS.READ_TECDOC

                        End Select
                    End If


                ' Draws the current level, showing the data list at the last level and the menu
                ' list otherwise, then rebuilds the title.
                Case STS.LAYOUTPAGE

                    intSts = STS.USERINPUT

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then

                        ' The print button appears only at the data level.
                        gCtl.Ctl(CTL.BTNDB).ctl.Visible = True

                        lstcolDb.Visible = True
                        lstcolDb.SelectedIndex = 0
                        lstcolDb.ItemVisible(lstcolDb.SelectedIndex)
                        lstcolDb.Focus()

                    Else

                        Dim blnOK As Boolean = False
                        Dim str(1) As String

                        ' Descriptions longer than 35 characters have their spaces removed and get
                        ' taller 60-pixel rows; shorter ones drop their dat text so only the
                        ' description shows.
                        For n = 0 To aulstMdata.Length - 1

                            If aulstMdata(n).des.Length > MAX_CARATTERI_VISUALIZZABILI Then
                                ' avviso
                                blnOK = True
                                aulstMdata(n).des = app_TogliSpazi(aulstMdata(n).des)
                            Else
                                aulstMdata(n).dat = ""

                            End If
                        Next

                        ' Tall rows need the list rebuilt from the edited array; with short rows
                        ' the existing items stay and the list goes back to standard mode.
                        If blnOK Then
                            lstM.HeightItem = 60
                            lstM.ItemsClear()
                            lstM.ItemsAdd(aulstMdata)
                        Else
                            lstM.HeightItem = 20
                            lstM.Standard = True
                        End If

                        lstM.ForeColor = Color.Black
                        lstM.ForecolorMini = Color.Black
                        ' Height grows with the rows up to 120 pixels: 4 rows of 20 give 80, while
                        ' 10 rows of 20 are capped at 120.
                        If lstM.HeightItem * aulstMdata.Length < 120 Then
                            lstM.Height = lstM.HeightItem * aulstMdata.Length

                        Else
                            lstM.Height = 120
                        End If

                        fMain.Refresh()
                        lstM.SelectedIndex = intListSelect
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Visible = True
                        lstM.Focus()

                    End If

                    ' The title joins the level titles with "-" and skips any that are empty, one
                    ' character long, or 35 or more. "FIAT" and "PUNTO" give "FIAT-PUNTO".
                    strTitleSel = ""

                    For n = 0 To astrTitles.Length - 1
                        If astrTitles(n) <> "" Then

                            strTitleSel = strTitleSel _
                                                    & IIf(astrTitles(n).Length > 1 And _
                                                    astrTitles(n).Length < MAX_CARATTERI_VISUALIZZABILI, _
                                                            IIf(strTitleSel = "", "", "-") & astrTitles(n), _
                                                            "")

                        End If
                    Next

                    ' At the top level the last accepted selection is shown, and the per-level
                    ' titles are cleared for a new walk.
                    If intdbLevel = 0 Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = strTitleAutoSelected

                        ' cancella la titolazione automatica
                        For n = 0 To astrTitles.Length - 1
                            astrTitles(n) = ""
                        Next
                    Else

                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = strTitleSel

                    End If

                ' Handles one key or button. ESC goes up a level or leaves, BTNDB or F6 prints the
                ' data page, OK goes down or accepts, and any other key jumps within the list.
                Case STS.USERINPUT
                    If gblnPelveBexProcedureDb Then
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If

                    If KeyPc > -1 Then

                        ' Any key press hides the logo early.
                        If picLogoCopyright.Visible Then
                            picLogoCopyright.Visible = False
                        End If
                        Select Case KeyPc

                            Case CTL.BTNESC


                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then

                                    ' At the top level ESC leaves; in PelveBex runs blnPrimo is
                                    ' set so a later run searches again.
                                    If intdbLevel = 0 Then
                                        If gblnPelveBexProcedureDb Then
                                            blnPrimo = True
                                        End If
                                        intSts = STS.done
                                        uPag = app_GotoPag(gPagp)
                                        blnX = True
                                    Else

                                        ' Leaving the data level hides the print button.
                                        If gCtl.Ctl(CTL.BTNDB).ctl.Visible Then
                                            gCtl.Ctl(CTL.BTNDB).ctl.Visible = False
                                        End If


                                        intModo = MODOUTENTE.INDIETRO
                                        blnX = True
                                        intSts = STS.READFILEDATA

                                    End If

                                End If


                            ' Printing disables the three buttons, and tmrDB re-enables them after
                            ' 2 seconds; meanwhile the Enabled checks in this state ignore further
                            ' presses.
                            Case Keys.F6, CTL.BTNDB

                                If gCtl.Ctl(CTL.BTNDB).ctl.Enabled Then

                                    If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then

                                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNDB).ctl.Enabled = False
                                        Application.DoEvents()

                                        Stampa()

                                        ' A new timer is made for each print, and WithEvents ties
                                        ' tmrDB_Tick to it.
                                        tmrDB = New Timer
                                        tmrDB.Interval = 2000
                                        tmrDB.Enabled = True

                                    End If

                                End If

                            Case CTL.BTNOK

                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then

                                    ' At the data level OK accepts the vehicle: the charge goes to
                                    ' gastrCliente, and outside PelveBex runs titles 0 and 1 fill
                                    ' the make and model slots.
                                    If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then

                                        gblnDbAutoSelected = True
                                        gblnDbPersonalSelected = False

                                        strTitleAutoSelected = strTitleSel

                                        gastrCliente(CARICA_GAS) = uDati.intCarica

                                        If Not gblnPelveBexProcedureDb Then
                                            gastrCliente(SERIE) = astrTitles(0) 'MODELLO E ANNO
                                            gastrCliente(MODELLO) = astrTitles(1) 'GRUPPO
                                        End If

                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Modello_Selezionato), 1500)

                                        Application.DoEvents()
                                        fMain.Refresh()
                                        Application.DoEvents()

                                        ' Returns to the calling page, then to gPagReturn instead
                                        ' when the main OK button asked for the browser.
                                        uPag = app_GotoPag(gPagp)
                                        ' gestione caso main open Db call without TecDoc code

                                        If gblnBrowseDbRequest Then

                                            If gPagReturn <> PAG.init Then
                                                uPag = app_GotoPag(gPagReturn)

                                                If gPagReturn = PAG.STBY Then
                                                    gblnBrowseDbRequest = False
                                                    gPagReturn = PAG.init
                                                End If
                                            End If
                                        End If

                                        intSts = STS.done
                                        blnX = True

                                    Else

                                        If picLogoCopyright.Visible Then
                                            picLogoCopyright.Visible = False
                                        End If

                                        intModo = MODOUTENTE.AVANTI
                                        blnX = True
                                        intSts = STS.READFILEDATA

                                    End If

                                End If

                            Case Else

                                ' Any other key is taken as a keypad character and selects the
                                ' first item starting with the letter it maps to; with no match
                                ' the selection stays.
                                Dim idxKey As Short

                                ' key pressione
                                If aulstMdata.Length > 0 Then

                                    idxKey = FindLstIndexFromKey(KeyPc)

                                End If

                                If idxKey <> -1 Then

                                    lstM.SelectedIndex = idxKey
                                    lstM.ItemVisible(lstM.SelectedIndex)

                                End If

                        End Select

                    End If

                ' Restores the language and removes and disposes the three controls built in
                ' CtlSetup. It then closes any message box or progress bar and hands control to
                ' the page in gPag with the page chosen in uPag.
                Case STS.done

                    If idLang = LNGG.RU Then
                        gidLngg = LNGG.RU
                        Call lng_ChangeLanguage()
                    End If
                    fMain.Refresh()

                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    fMain.Controls.Remove(lstcolDb)
                    lstcolDb.Dispose()

                    fMain.Controls.Remove(picLogoCopyright)
                    If picLogoCopyright.Image IsNot Nothing Then picLogoCopyright.Image.Dispose()
                    picLogoCopyright.Dispose()

                    gblnOpenAllKeys = False

                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP)
                    End If
                    io_GoProcedure(IOPROC.IDLE)

                    ' -1 matches no state, so a later call without INIT runs no state and returns.
                    intSts = -1
                    app_StartPag(gPag, -1, uPag)

            End Select

            If blnX = False Then Exit Do
            KeyPc = -1

        Loop

    End Sub

#End Region


#Region "     LAYOUT   "

    ''' <summary>
    ''' Indexes into gCtl.Ctl for this module's controls; last is one past BTNOK, so app_InitCtls
    ''' receives the top index 3.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNESC = 1
        BTNDB = 2
        BTNOK = 3
        last = 4
    End Enum


    ''' <summary>
    ''' Builds the browser page and adds it all to fMain: the title and three buttons in gCtl, the
    ''' menu list lstM, the logo box and the data list lstcolDb. Outside PelveBex runs the gCtl
    ''' controls are added and shown, and the print button stays hidden until LAYOUTPAGE reaches the
    ''' data level. Return Nothing in an Integer function returns 0.
    ''' </summary>
    Private Function CtlSetup() As Integer

        ' inizializzo i controlli
        app_InitCtls(CTL.last - 1)
        ' layout del titolo

        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = ""
            ' posizione e dimensione controllo

            Call app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.MSG, 10, 34, , 35, BTNHORMAP.last, CODCOLOR.BLUE)

        End With


        ' BTN ESC

        With gCtl.Ctl(CTL.BTNESC)

            .Text = lng_Gets(IDS.Esc) 'ESC
            ' posizione e dimensione controllo

            Call app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        End With


        With gCtl.Ctl(CTL.BTNDB)
            .Text = ""
            'stampa info, dbase
            Call app_LayoutAndSetCtl(CTL.BTNDB, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H1)
            'Font In grassetto
            gCtl.Ctl(CTL.BTNDB).ctl.Font = New Font("Arial", 10, FontStyle.Bold)
            gCtl.Ctl(CTL.BTNDB).ctl.Text = lng_Gets(IDS.Db_PRN)
            gCtl.Ctl(CTL.BTNDB).ctl.Width += 2

        End With

        '     Btn OK

        With gCtl.Ctl(CTL.BTNOK)

            .Text = lng_Gets(IDS.Ok)


            ' posizione e dimensione controllo
            Call app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        End With


        ' creazione dei controlli
        lstM = New clsLstMobile

        ' Menu list of 310 by 120 at (5, 72), the same place as lstcolDb; READFILEDATA and
        ' LAYOUTPAGE keep only one of them visible.
        With lstM

            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font("Arial", 12, FontStyle.Bold)
            .FontMini = New Font("Courier New", 9, FontStyle.Regular)
            .ForeColor = Color.Black
            .ForecolorMini = Color.Green
            .ColorBackSel = gColBackButton
            .Grid = True
            .HeightItem = ALTEZZA_ITEM 'Selezione su una colonna
            .LeftTextItem = 1
            .Location = New Point(5, 72)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New Size(310, 120)
            .Text = ""
            .TopTextItem = 0
            .Visible = False

            .Standard = True
            .StandardTextAlignHor = StringAlignment.Center
            .StandardTextAlignVer = StringAlignment.Center

            .KeysEvent = True

        End With

        '  Suspend Layout del form principale.
        fMain.SuspendLayout()

        fMain.Controls.Add(lstM)

        ' inizializzazione variabile globale
        picLogoCopyright = New PictureBox
        picLogoCopyright.Width = 100
        picLogoCopyright.Height = 50

        picLogoCopyright.Image = ce_GetBitmap("autoclimate100.gif") ' LOGO_COPYRIGHT gif è già nella cartella risorse
        ' Centred horizontally on fMain, 100 by 50, with the image stretched to fit.
        picLogoCopyright.Left = (fMain.Width - picLogoCopyright.Width) / 2
        picLogoCopyright.Top = 30

        picLogoCopyright.SizeMode = PictureBoxSizeMode.StretchImage
        picLogoCopyright.Visible = False
        fMain.Controls.Add(picLogoCopyright)

        lstcolDb = New clsLstMobile

        With lstcolDb

            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font("Arial", 10, FontStyle.Bold)
            .FontMini = New Font("Courier New", 8.25, FontStyle.Regular)
            .ForeColor = Color.Blue
            .ForecolorMini = Color.Green
            .Grid = False
            .HeightItem = 45
            .LeftTextItem = 1
            .Location = New Point(5, 72)
            .Name = "lstcolDb"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New Size(310, 136)
            .Text = ""
            .TopTextItem = 0
            .Visible = False

        End With

        fMain.Controls.Add(lstcolDb)

        ' In PelveBex runs the title and buttons are not added to the form.
        If Not gblnPelveBexProcedureDb Then

            ' attivazione di tutti i controlli
            For n = CTL.LBLTITLE To CTL.BTNOK

                gCtl.Ctl(n).ctl.Visible = True
                fMain.Controls.Add(gCtl.Ctl(n).ctl)


            Next
        End If

        '  Resume Layout del form principale.
        fMain.ResumeLayout(False)

        ' attivazione dei controlli di default
        gCtl.Ctl(CTL.BTNDB).ctl.Visible = False

        ' exit
        Return Nothing

    End Function


    ''' <summary>
    ''' Builds the candidate page for MORETECDOC_LAYOUT: a title, OK and ESC, and a three-column
    ''' lstMTecDocs with 68-pixel rows. The buttons are shown but disabled until the caller has
    ''' filled the list.
    ''' </summary>
    Private Function CtlSetupSelectProcedure_MoreTecDoc() As Integer

        ' inizializzo i controlli
        app_InitCtls(CTL.last - 1)
        ' layout del titolo

        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = lng_Gets(IDS.Select_one_of_these_fields)

            ' posizione e dimensione controllo

            Call app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.TITLE, 10, 35, , 25, , CODCOLOR.BLUE, )

        End With

        ' BTN OK

        With gCtl.Ctl(CTL.BTNOK)

            .Text = lng_Gets(IDS.Ok)


            ' posizione e dimensione controllo
            Call app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        End With


        With gCtl.Ctl(CTL.BTNESC)

            .Text = lng_Gets(IDS.Esc) ' Esc


            ' posizione e dimensione controllo
            Call app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        End With

        ' creazione dei controlli

        lstMTecDocs = New clsLstMobile

        With lstMTecDocs
            .Triplo = True
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font("Arial", 12, FontStyle.Bold)
            .FontMini = New Font("Courier New", 8, FontStyle.Regular)
            .ForeColor = Color.Black
            .Grid = True
            .HeightItem = 68
            .LeftTextItem = 1
            .Location = New Point(5, 65)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New Size(310, 140)
            .Text = ""
            .TopTextItem = 0
            .TriploWidth1 = 210
            .TriploWidth2 = 60
            .TriploBackcolor2 = Color.White
            .ForeColor = Color.Black
            .TriploForecolor2 = Color.Blue
            .TriploFont2 = New Font("Courier New", 7.5, FontStyle.Bold)
            .TriploFont3 = New Font("Courier New", 7.5, FontStyle.Regular)

            .StandardTextAlignHor = StringAlignment.Near

            .Visible = False
        End With


        fMain.Controls.Add(lstMTecDocs)
        '  Suspend Layout del form principale.
        fMain.SuspendLayout()

        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)

        '  attivazione dei controlli di default
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False


        '  Resume Layout del form principale.
        fMain.ResumeLayout(False)

    End Function
#End Region


#Region "   START Dbase   "

    ''' <summary>
    ''' intQuanti is the item count from the last db_DbScroll, or the record count after the search,
    ''' and it is also the number of rows Stampa prints. intListSelect is the index lstM selects
    ''' when it is redrawn.
    ''' </summary>
    Private intQuanti, intListSelect As Integer

    Dim aulstMdata() As UDT_LSTCOLITEM
    Dim aulstMdataTecDocs() As UDT_LSTCOLITEM

    ''' <summary>
    ''' ALTEZZA_LST resets lstM's height on each level change. MAX_CARATTERI_VISUALIZZABILI is the
    ''' length above which descriptions get tall rows, and from which titles are left out of the
    ''' title bar.
    ''' </summary>
    Const ALTEZZA_LST As Short = 120
    Const ALTEZZA_ITEM As Short = 20
    Const ALTEZZA_ITEM_MULTIPLO As Short = 60
    Const MAX_CARATTERI_VISUALIZZABILI As Short = 35

    Dim lstM, lstMTecDocs As clsLstMobile '  Controllo lista

    ''' <summary>
    ''' Direction that READFILEDATA moves in; it is set before each transition into that state.
    ''' </summary>
    Private Enum MODOUTENTE

        AVANTI = 0
        INDIETRO

    End Enum

    Private intModo As MODOUTENTE
    Private intRv As Integer

    Dim intPagDati As Integer = 0


    ''' <summary>
    ''' State numbers follow declaration order from 0, and GOTOSTS callers pass them as plain
    ''' integers.
    ''' </summary>
    Private Enum STS

        init
        LAYOUT

        LAYOUT_TECDOC

        READFILEHEADER
        READFILEDATA

        LAYOUTPAGE
        USERINPUT

        WAITINPUTSN
        WAITINPUTYN
        WAITINPUTCCODE

        READ_TECDOC
        MORETECDOC_INIT
        MORETECDOC_LAYOUT
        MORETECDOC_USERINPUT

        done


    End Enum

    ''' <summary>
    ''' Values 0 to 3 match the Mode argument of SoftwareProtection described at its declaration.
    ''' </summary>
    Private Enum ABILITATION

        READ_PCODE = 00
        WRITE_PCODE
        CHECK_CCODE
        COMPARE_PCODE


    End Enum


    Private xp, yp, wp, hp As Integer
    ''' <summary>
    ''' PersonalCode is filled by SoftwareProtection in READ mode and written back after a valid
    ''' code; CCode holds the typed unlock code.
    ''' </summary>
    Dim PersonalCode As String
    Dim CCode As String

    ''' <summary>
    ''' Set at init when several search types are requested, and cleared the first time READ_TECDOC
    ''' falls back to browsing, so the preselection happens once.
    ''' </summary>
    Private blnIndexing As Boolean = False
    Dim strTitleTecDoc As String = ""
    Dim strTitleAutoSelected As String = ""
    ''' <summary>
    ''' True until READ_TECDOC runs its search; it is set again at init and when a PelveBex run
    ''' leaves from the top level.
    ''' </summary>
    Dim blnPrimo As Boolean = True

#End Region

#Region "   FUNCTION DB   "

    ''' <summary>
    ''' Phone-keypad lookup that returns the first lstM item starting with the tapped letter, or -1.
    ''' Pressing a digit again within 850 ms steps through its letters. "2" once gives "A", twice
    ''' quickly gives "B", three times "C", and a fourth press wraps back to "A" because the count
    ''' reaches the entry's length of 4. The count grows on any press inside the window, whichever
    ''' key it is.
    ''' </summary>
    Private Function FindLstIndexFromKey(ByVal key As Integer) As Short
        Static lval As Integer = 0
        Static lcnt As Short = 1
        Static lTickOld As Integer = 0
        Dim itm As Short
        Dim idxSel As Short
        Dim keyOld As Integer = 0

        idxSel = -1

        ' se il delta tempo tra due pressioni successive è > delta_max
        ' ripristina il contatore delle ripetizioni
        If Environment.TickCount - lTickOld <= DELTA_MAX Then
            ' incrementa il contatore delle ripetizioni
            lcnt = lcnt + 1

        Else
            ' ripristina il contatore
            lcnt = 1
        End If
        ' memorizza tick correnti
        lTickOld = Environment.TickCount

        ' memorizza key premuto
        keyOld = key

        ' individua il primo key dell'array che ha come primo carattere il key 
        ' basta cercare lì
        For itm = 0 To myKeys.Count - 1

            ' The key code is compared as a character with the first character of each entry, so
            ' only digits 0 to 9 match; other keys keep their own code for the search below.
            If Chr(key) = myKeys(itm).ToString.Substring(0, 1).ToUpper Then

                ' Entries for "0" and "1" have length 2, so any repeat count maps back to the
                ' digit itself.
                If lcnt >= myKeys(itm).ToString.Length Then lcnt = 1

                ' derivazione key numerico
                key = Asc(myKeys(itm).ToString.Substring(lcnt, 1).ToUpper)


                Exit For
            End If

        Next itm

        For itm = 0 To aulstMdata.Length - 1

            ' The comparison is case-sensitive and the mapped letter is upper case, so it matches
            ' items that start with a capital letter or a digit.
            If Chr(key) = Left(aulstMdata(itm).des, 1) Then

                idxSel = itm
                Exit For
            End If

        Next

        lval = keyOld
        Return idxSel

    End Function

    ''' <summary>
    ''' Table for FindLstIndexFromKey: each entry starts with its digit, followed by the characters
    ''' its repeated taps cycle through.
    ''' </summary>
    Private Sub init_MyKeys()

        myKeys = New ArrayList
        myKeys.Add("00")
        myKeys.Add("11")
        myKeys.Add("2ABC")
        myKeys.Add("3DEF")
        myKeys.Add("4GHI")
        myKeys.Add("5JKL")
        myKeys.Add("6MNO")
        myKeys.Add("7PQRS")
        myKeys.Add("8TUV")
        myKeys.Add("9WXYZ")
    End Sub


    ''' <summary>
    ''' Runs once 2 seconds after a print: it stops the timer and re-enables OK, ESC and the print
    ''' button.
    ''' </summary>
    Private Sub tmrDB_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDB.Tick


        tmrDB.Enabled = False

        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True

        Application.DoEvents()
    End Sub

#End Region

#Region "   STAMPA VELOCE   "
    ''' <summary>
    ''' Prints the data page. It adds the header, a double-size title, the database name and
    ''' release, and each level title longer than one character. Then come each description and
    ''' value from audata, and the footer.
    ''' </summary>
    Private Sub Stampa()

        prn_Intestazione()
        prn_AddLine(128, "2") ' set double font
        prn_AddLine(9, lng_Gets(IDS.Dati_veicolo))

        Dim strX As String, intV As UInt16

        ' For TypeDB of 10 or more, 256 is ORed into the version, so the release prints with major
        ' 1: VersioneDB 33 gives 289, printed "rel.1.33", and otherwise 33 prints "rel.0.33".
        If uHead.TypeDB >= 10 Then _
            intV = (uHead.VersioneDB Or 256) _
        Else intV = uHead.VersioneDB

        strX = gauDbIds(gidDbSel).strDes & " rel." & CStr(intV \ 256) & "." & CStr(intV Mod 256)
        prn_AddLine(32, strX)
        prn_AddLine(128, "1")

        ' Titolazione automatica
        prn_AddLine(32, lng_Gets(IDS.Modello))
        For n = 0 To astrTitles.Length - 1
            If astrTitles(n).Length > 1 Then
                prn_AddLine(8, astrTitles(n))
            End If

        Next

        ' intQuanti must still hold the data-level count here, which holds because printing is
        ' only offered at the data level.
        For n = 0 To intQuanti - 1

            prn_AddLine(128, "1")
            prn_AddLine(32, audata(n).des)
            prn_AddLine(8, audata(n).dat)

        Next n

        prn_PiePagina(False)
        prn_Print()

    End Sub

#End Region


End Module
