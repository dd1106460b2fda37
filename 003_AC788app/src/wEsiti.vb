' Shows the outcome page at the end of a recovery, vacuum, flushing, charge or automatic cycle,
' and prints it or collects it for a report. The page's values come from other modules, and each
' is shown as a row of three controls: value, description and unit. wEsiti_Automa is the entry
' point. It is called repeatedly with a mode and steps through init, LAYOUT, BEEP, USERINPUT,
' optionally REQUESTCANCEL, and done, where it starts the next page. LAYOUT copies gPagp into
' idEsito and then calls CtlSetup. After that, Stampa and GetMeasures read both idEsito and the
' texts CtlSetup put on the controls. OK prints the page and locks both buttons, and tmrEsiti
' unlocks them two seconds later.
Option Explicit On

Friend Module wEsiti
    ' The codes the KEYPC automa gets for the bottom-row buttons: their ids, as app_OnKey maps Esc/Enter.
    Private Enum BTNLOWERMAP
        ''' <summary>
        ''' With the CTL order below, these resolve to 22 for ESC and 23 for OK, so the key codes
        ''' follow the control indexes: inserting or moving an entry in CTL shifts both values.
        ''' </summary>
        ESC = CTL.BTNESC
        OK = CTL.BTNOK
    End Enum


    ''' <summary>
    ''' Current state of the automa. Done sets it to -1, which matches no STS case, so later calls
    ''' do nothing until an INIT or GOTOSTS call sets a real state again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Declared WithEvents so tmrEsiti_Tick is bound to whatever Timer is assigned here; a new one
    ''' is assigned on each OK press.
    ''' </summary>
    Private WithEvents tmrEsiti As Timer
    ''' <summary>
    ''' Which cycle's outcome is shown; LAYOUT copies it from gPagp before CtlSetup runs, and
    ''' CtlSetup, Stampa and GetMeasures all branch on it, so it must be set before any of them.
    ''' </summary>
    Private idEsito As PAG
    ''' <summary>
    ''' Holds the delete-vehicle-data prompt text passed to app_MsgBox.
    ''' </summary>
    Private str As String

    '------------ Definizioni Nome Controlli (come in gCtl.Ctl(n)) --------------
    Private Enum CTL
        ''' <summary>
        ''' Index 0; the layout and visibility loops start here and run to LBL6UDM (20), so the 21
        ''' row controls must stay first.
        ''' </summary>
        LBL0
        LBL0DES
        LBL0UDM
        LBL1
        LBL1DES
        LBL1UDM
        LBL2
        LBL2DES
        LBL2UDM
        LBL3
        LBL3DES
        LBL3UDM
        LBL4
        LBL4DES
        LBL4UDM
        LBL5
        LBL5DES
        LBL5UDM
        LBL6
        LBL6DES
        LBL6UDM
        ''' <summary>
        ''' Title and buttons sit after the rows (21 to 23) so the row loops never touch them; a
        ''' separate loop from LBLTITLE to BTNOK adds them.
        ''' </summary>
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    '------------------- machine state costants ----------------------
    Private Enum STS
        init
        LAYOUT
        BEEP
        USERINPUT
        ''' <summary>
        ''' Entered only after the delete-vehicle-data question is shown; it waits for the next ESC
        ''' or OK key.
        ''' </summary>
        REQUESTCANCEL
        done
    End Enum

    ''' <summary>
    ''' Top y of the first row before centring; for a single-row page it is also added again as the
    ''' centring offset.
    ''' </summary>
    Private Const LAY_YBASE As Integer = 60
    ''' <summary>
    ''' Bottom y limit; the rows share the space between the adjusted top and this value.
    ''' </summary>
    Private Const LAY_YBOTTOM As Integer = 200
    ''' <summary>
    ''' Used twice: as the number of controls per row in the \ and Mod arithmetic and in the iPrg *
    ''' LAY_CTLDX visibility bound, and as the x of the description column. Changing it moves the
    ''' descriptions and also breaks the row arithmetic.
    ''' </summary>
    Private Const LAY_CTLDX As Integer = 3
    ''' <summary>
    ''' X of the value column.
    ''' </summary>
    Private Const LAY_CTLX As Integer = 180
    ''' <summary>
    ''' X of the unit column.
    ''' </summary>
    Private Const LAY_CTLUX As Integer = 280

    '------------------- setup controlli layout --------------------------
    Private Function CtlSetup() As Integer

        ' Receives BTNOK, the highest control index this page uses, and runs before any gCtl.Ctl
        ' entry is written below.
        app_InitCtls(CTL.BTNOK)

        Dim n As Integer
        Dim strMsg As String


        '---------------------- init parameters for CtlSetup ---------------------------------------
        Dim iPrg As Integer = 1
        Dim strTmp As String
        Dim intY As Integer
        Dim intYdelta As Integer     'delta y tra riga e riga
        Dim intYN As Integer
        Dim intYBottom As Integer
        ' Stays -1 unless there are six or seven rows (13 or 8); it is passed only to the
        ' value-column controls.
        Dim intYtop As Integer
        Dim ctlDx As Integer
        ' Column kind of the current control: 0 value, 1 description, 2 unit, from n Mod 3.
        Dim [cType] As Integer

        '------------------ parametrizzazioni per pagina -------------------------------
        Select Case idEsito
            ' Two rows: refrigerant recovered, then oil drained.
            Case PAG.RECUPERO
                iPrg = 2 'n° fasi programmate
                strTmp = lng_Gets(IDS.Esito_recupero)
                '-----recupero---preparazione recupero------
                n = CTL.LBL0
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wRecupero.gsngRefrigeranteRecuperato)
                n = CTL.LBL0DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.recuperato)
                n = CTL.LBL0UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                '-----recupero---recupero__RECUPERATO----
                n = CTL.LBL1
                ' With oil injection disabled the oil value starts as "0"; the last block of this
                ' function makes LBL1 an editable numeric field on this page so the operator can
                ' type the amount.
                If gblnOilInEnable = False Then
                    gCtl.Ctl(n).Text = "0"
                Else
                    gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato)
                End If
                n = CTL.LBL1DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Olio_scaricato)
                n = CTL.LBL1UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
            ' Two rows: vacuum time and leak-test outcome.
            Case PAG.VUOTO
                iPrg = 2 'n° fasi programmate
                strTmp = lng_Gets(IDS.Esito_vuoto)
                'vuoto __ TEMPO_VUOTO
                n = CTL.LBL0
                ' Whole minutes with ":00" appended: a value of 15.4 shows "15:00". CInt rounds
                ' halves to even, so 2.5 shows "2:00" and 3.5 shows "4:00".
                gCtl.Ctl(n).Text = (CInt(wVacuum.gsngTempoVuoto)).ToString & ":00"
                n = CTL.LBL0DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Tempo_di_vuoto)
                n = CTL.LBL0UDM
                gCtl.Ctl(n).Text = lng_Gets(IDS.min)
                'vuoto __ LEAK TEST
                If wVacuum.gblnExecLeakTest = True Then
                    If wVacuum.gblnEsitoLeakTest = True Then
                        strMsg = lng_Gets(IDS.Superato)
                    Else
                        strMsg = lng_Gets(IDS.Fallito)
                    End If
                Else
                    strMsg = lng_Gets(IDS.non_eseguito)
                End If
                n = CTL.LBL1
                gCtl.Ctl(n).Text = strMsg
                n = CTL.LBL1DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Esito_Leak_Test)
                n = CTL.LBL1UDM
                ' Left empty; the last block of this function hides this unit control and widens
                ' LBL1 to 130 so the outcome word has room.
                gCtl.Ctl(n).Text = ""
            ' Six rows: vacuum time, leak test, the three refrigerant amounts at indexes 0, 1 and
            ' 2 of gsngRefrigeranteCaricatoFlush, and drained oil.
            Case PAG.FLUSHING
                iPrg = 6 'n° fasi programmate
                strTmp = lng_Gets(IDS.Esito_flushing)
                'FLUSHING __ TEMPO_VUOTO
                n = CTL.LBL0
                gCtl.Ctl(n).Text = (CInt(wVacuum.gsngTempoVuoto)).ToString & ":00"
                n = CTL.LBL0DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Tempo_di_vuoto)
                n = CTL.LBL0UDM
                gCtl.Ctl(n).Text = lng_Gets(IDS.min)
                'FLUSHING __ LEAK TEST
                If wVacuum.gblnExecLeakTest = True Then
                    If wVacuum.gblnEsitoLeakTest = True Then
                        strMsg = lng_Gets(IDS.Superato)
                    Else
                        strMsg = lng_Gets(IDS.Fallito)
                    End If
                Else
                    strMsg = lng_Gets(IDS.non_eseguito)
                End If
                n = CTL.LBL1
                gCtl.Ctl(n).Text = strMsg
                n = CTL.LBL1DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Esito_Leak_Test)
                n = CTL.LBL1UDM
                gCtl.Ctl(n).Text = ""
                'FLUSHING __ CARICO_SERBATOIO
                n = CTL.LBL2
                ' Index 0 of gsngRefrigeranteCaricatoFlush; rows LBL3 and LBL4 show indexes 1 and
                ' 2 with the same description.
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(0))
                n = CTL.LBL2DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.Caricato)
                n = CTL.LBL2UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                'FLUSHING __ CARICO
                n = CTL.LBL3
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(1))
                n = CTL.LBL3DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.Caricato)
                n = CTL.LBL3UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                'FLUSHING __ CARICO
                n = CTL.LBL4
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(2))
                n = CTL.LBL4DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.Caricato)
                n = CTL.LBL4UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                'FLUSHING __ SCARICO
                n = CTL.LBL5
                ' Unlike the recovery and automatic pages, this oil row is not gated by
                ' gblnOilInEnable.
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato)
                n = CTL.LBL5DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Olio_scaricato)
                n = CTL.LBL5UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
            ' Three rows: refrigerant charged, oil injected, dye injected.
            Case PAG.CARICA
                iPrg = 3 'n° fasi programmate
                strTmp = lng_Gets(IDS.Esito_carica)
                'vuoto __ CARICO
                n = CTL.LBL0
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wCarica.gsngRefrigeranteCaricato)
                n = CTL.LBL0DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.Caricato)
                n = CTL.LBL0UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                'vuoto __ INIEZIONE_OLIO
                n = CTL.LBL1
                If gblnOilInEnable = False Then
                    gCtl.Ctl(n).Text = "0"
                Else
                    gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngOlioCaricato)
                End If
                ' The oil row's description gets a POE prefix when gblnPoe and gblnOilSelected are
                ' both set, a PAG prefix when only gblnPoe is set, and no prefix otherwise.
                If gblnPoe Then
                    If gblnOilSelected Then
                        n = CTL.LBL1DES
                        gCtl.Ctl(n).Text = lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.Caricato)
                    Else
                        n = CTL.LBL1DES
                        gCtl.Ctl(n).Text = lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.Caricato)
                    End If
                Else
                    n = CTL.LBL1DES
                    gCtl.Ctl(n).Text = lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.Caricato)
                End If
                n = CTL.LBL1UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
                'vuoto __ INIEZIONE_TRACCIANTE
                n = CTL.LBL2
                ' As with oil, a disabled dye feature shows "0", and the closing block may open
                ' the field for typing.
                If gblnDyeEnabled = False Then
                    gCtl.Ctl(n).Text = "0"
                Else
                    gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngTraccianteCaricato)
                End If
                n = CTL.LBL2DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Tracciante)
                n = CTL.LBL2UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
            ' Seven rows: charge (gas, oil, dye), recovery (gas, drained oil), vacuum time and
            ' leak test, in that order; Stampa and GetMeasures read them back in the same order.
            Case PAG.AUTOMATICA
                iPrg = 7 'n° fasi programmate
                strTmp = lng_Gets(IDS.Esito_Automatico)
                '-----CARICO----
                n = CTL.LBL0
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wCarica.gsngRefrigeranteCaricato)
                n = CTL.LBL0DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.Caricato)
                n = CTL.LBL0UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                '-----iniezione olio----
                n = CTL.LBL1
                If gblnOilInEnable = False Then
                    gCtl.Ctl(n).Text = "0"
                Else
                    gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngOlioCaricato)
                End If
                If gblnPoe Then
                    If gblnOilSelected Then
                        n = CTL.LBL1DES
                        gCtl.Ctl(n).Text = lng_Gets(IDS.POE) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.Caricato)
                    Else
                        n = CTL.LBL1DES
                        gCtl.Ctl(n).Text = lng_Gets(IDS.PAG) & " " & lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.Caricato)
                    End If
                Else
                    n = CTL.LBL1DES
                    gCtl.Ctl(n).Text = lng_Gets(IDS.Olio) & " " & lng_Gets(IDS.Caricato)
                End If
                n = CTL.LBL1UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
                '-----iniezione tracciante----
                n = CTL.LBL2
                If gblnDyeEnabled = False Then
                    gCtl.Ctl(n).Text = "0"
                Else
                    gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngTraccianteCaricato)
                End If
                n = CTL.LBL2DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Tracciante)
                n = CTL.LBL2UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
                '-----recupero_gas----
                n = CTL.LBL3
                gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.PESOK05, wRecupero.gsngRefrigeranteRecuperato)
                n = CTL.LBL3DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Gas) & " " & lng_Gets(IDS.recuperato)
                n = CTL.LBL3UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.PESOK)
                '-----recupero---recupero__RECUPERATO----
                n = CTL.LBL4
                If gblnOilInEnable = False Then
                    gCtl.Ctl(n).Text = "0"
                Else
                    gCtl.Ctl(n).Text = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato)
                End If
                n = CTL.LBL4DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Olio_scaricato)
                n = CTL.LBL4UDM
                gCtl.Ctl(n).Text = app_GetsUdm(DIMENSION.CAPACITA)
                'vuoto __ TEMPO_VUOTO
                n = CTL.LBL5
                gCtl.Ctl(n).Text = (CInt(wVacuum.gsngTempoVuoto)).ToString & ":00"
                n = CTL.LBL5DES
                gCtl.Ctl(n).Text = lng_Gets(IDS.Tempo_di_vuoto)
                n = CTL.LBL5UDM
                gCtl.Ctl(n).Text = lng_Gets(IDS.min)
                'vuoto __ LEAK TEST
                If wVacuum.gblnExecLeakTest = True Then
                    If wVacuum.gblnEsitoLeakTest = True Then
                        strMsg = lng_Gets(IDS.Superato)
                    Else
                        strMsg = lng_Gets(IDS.Fallito)
                    End If
                Else
                    strMsg = lng_Gets(IDS.non_eseguito)
                End If
                n = CTL.LBL6
                gCtl.Ctl(n).Text = strMsg
                n = CTL.LBL6DES
                ' The leak-test row here takes its description from the vacuum-outcome text, not
                ' the leak-test caption used on the vacuum and flushing pages.
                gCtl.Ctl(n).Text = lng_Gets(IDS.Esito_vuoto)
                n = CTL.LBL6UDM
                gCtl.Ctl(n).Text = ""
            ' Any other page gets only a title and seven visible rows with whatever texts the
            ' controls already hold.
            Case Else
                iPrg = 7 'n° fasi programmate
                strTmp = lng_Gets(IDS.Esito_Automatico)
        End Select

        '------------------ centraggio verticale del contenuto -----------------------
        intY = LAY_YBASE
        intYBottom = LAY_YBOTTOM
        intYtop = -1
        ' Example, two rows: the top becomes 60 + 36 = 96 and the bottom 200 - 36 = 164. Five rows
        ' have no case and keep 60 and 200. Six and seven rows keep the full span and only set
        ' intYtop.
        Select Case iPrg
            Case 1 '----------------------- numero di passi programmati
                intY = intY + LAY_YBASE
                intYBottom = intYBottom - LAY_YBASE
            Case 2
                intY = intY + 36
                intYBottom = intYBottom - 36
            Case 3
                intY = intY + 20
                intYBottom = intYBottom - 20
            Case 4
                intY = intY + 5
                intYBottom = intYBottom - 5
            Case 6
                intYtop = 13
            Case 7
                intYtop = 8
        End Select

        ' --------- calcola altezze delta per ogni riga --------
        intYN = intY
        ' Integer division leaves the remainder unused. For two rows (164 - 96) \ 2 = 34; for
        ' three (180 - 80) \ 3 = 33; for six 140 \ 6 = 23; for seven 140 \ 7 = 20.
        intYdelta = (intYBottom - intYN) \ iPrg
        '------------ alloca controlli in pagina----------------
        For n = 0 To CTL.LBL6UDM
            ' Row times spacing from the top. For LBL2DES (n = 7) with three rows: row 2, y = 80 +
            ' 2 * 33 = 146. Mod iPrg wraps unused rows onto used positions: with two rows, n = 13
            ' falls on row 4 Mod 2 = 0 and is hidden later.
            intY = intYN + (((n \ LAY_CTLDX) Mod iPrg) * intYdelta)
            [cType] = n Mod LAY_CTLDX
            Select Case [cType]
                Case 0
                    ' Pages with more than four rows use the INPUTUSER layout for values and
                    ' smaller pages use TXT. IIf evaluates both arguments and returns Object,
                    ' which is converted back to Integer here.
                    ctlDx = IIf(iPrg > 4, CTLLAYOUTTYPE.INPUTUSER, CTLLAYOUTTYPE.TXT)
                    '---------- set readonly for false inizioni--------------
                    Select Case idEsito
                        Case PAG.AUTOMATICA, PAG.CARICA, PAG.RECUPERO
                            If gblnOilInEnable = False And (n = CTL.LBL1 Or n = CTL.LBL4) Then
                                ctlDx = CTLLAYOUTTYPE.LBL
                            End If
                            If gblnDyeEnabled = False And n = CTL.LBL2 Then
                                ctlDx = CTLLAYOUTTYPE.LBL
                            End If
                    End Select
                    ' Value column at x 180, passing intYtop and no button slot.
                    app_LayoutAndSetCtl(n, ctlDx, LAY_CTLX, intY, -1, intYtop, BTNHORMAP.last)
                Case 1
                    ' With seven rows intY is 60 + 20 * row, always even, and CInt rounds 60.5 to
                    ' the even 60, so y stays as computed.
                    If iPrg = 7 Then
                        intY = CInt(intY + 0.5F)
                    End If
                    ' Description column at x = LAY_CTLDX (3) with width 170.
                    app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.DES, LAY_CTLDX, intY, 170, -1, BTNHORMAP.last)
                Case 2
                    ' Unit text sits 7 units lower than its row's y.
                    app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.UDM, LAY_CTLUX, intY + 7, -1, -1, BTNHORMAP.last)
            End Select
        Next

        '-------------------------------- titolo ------------------------------
        n = CTL.LBLTITLE
        gCtl.Ctl(n).Text = strTmp
        ' Title at (10, 38) in blue, above the first row at y 60 or lower.
        app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.MSG, 10, 38, -1, -1, BTNHORMAP.last, CODCOLOR.BLUE)
        '-------------------------------- ok -------------------------------
        n = CTL.BTNOK
        gCtl.Ctl(n).Text = lng_Gets(IDS.Ok)
        ' The BTNHORMAP slot, not coordinates, places the buttons, so all four position arguments
        ' are -1.
        app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)
        '-------------------------------- esc -------------------------------
        n = CTL.BTNESC
        gCtl.Ctl(n).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)

        ' Both branches set the same prompt; the PDF procedure also switches it to bold Arial 8.
        If gblnPelveBexProcedurePDF Then
            fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
            fMain.lblMsgBottom.Font = New Font("Arial", 8, FontStyle.Bold)
        Else
            fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
        End If

        ' -------------- draw su forn 
        fMain.SuspendLayout()
        For n = CTL.LBL0 To CTL.LBL6UDM
            ' Only the first iPrg rows are visible. With two rows, indexes 0 to 5 show and 6 to 20
            ' are hidden.
            If n < iPrg * LAY_CTLDX Then
                gCtl.Ctl(n).ctl.Visible = True
            Else
                gCtl.Ctl(n).ctl.Visible = False
            End If
            fMain.Controls.Add(gCtl.Ctl(n).ctl)
            ' Every text control starts read-only; the closing block reopens specific fields for
            ' editing.
            If gCtl.Ctl(n).typ = CTLTYP.TXT Then
                CType(gCtl.Ctl(n).ctl, clsTxtMobile).ReadOnly = True
            End If
        Next
        'LBLTITLE
        For n = CTL.LBLTITLE To CTL.BTNOK
            gCtl.Ctl(n).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(n).ctl)
        Next

        ' The PDF procedure adds a 24 x 24 logo, stretched, at (30, 10), loaded from logoIXTEVIO.bmp
        ' in App.strPath.
        If gblnPelveBexProcedurePDF Then
            Dim pbwoPDF As New PictureBox
            pbwoPDF.Width = 24
            pbwoPDF.Height = 24
            pbwoPDF.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            pbwoPDF.Left = 30
            pbwoPDF.Top = 10
            pbwoPDF.SizeMode = PictureBoxSizeMode.StretchImage
            pbwoPDF.Visible = True
            fMain.Controls.Add(pbwoPDF)
        End If

        fMain.lblMsgBottom.Visible = True

        ' Opens fields for editing after they were made read-only above. gMultiEdit is set
        ' whenever a field is opened here, and only the first opened field takes focus.
        Select Case idEsito
            Case PAG.RECUPERO
                If gblnOilInEnable = False Then
                    gMultiEdit = True
                    CType(gCtl.Ctl(CTL.LBL1).ctl, clsTxtMobile).IsNumeric = True
                    CType(gCtl.Ctl(CTL.LBL1).ctl, clsTxtMobile).ReadOnly = False
                    gCtl.Ctl(CTL.LBL1).ctl.Focus()
                End If
            ' The leak-test row has no unit, so its unit control is hidden and the value widened
            ' to 130.
            Case PAG.VUOTO, PAG.FLUSHING
                gCtl.Ctl(CTL.LBL1UDM).ctl.Visible = False
                gCtl.Ctl(CTL.LBL1).ctl.Width = 130
            Case PAG.CARICA
                If gblnOilInEnable = False Then
                    ' The oil field opens only when the oil amount is above zero; otherwise it
                    ' stays a read-only "0".
                    If gsngOlioCaricato > 0 Then
                        gMultiEdit = True
                        CType(gCtl.Ctl(CTL.LBL1).ctl, clsTxtMobile).IsNumeric = True
                        CType(gCtl.Ctl(CTL.LBL1).ctl, clsTxtMobile).ReadOnly = False
                        gCtl.Ctl(CTL.LBL1).ctl.Focus()
                    End If
                End If
                If gblnDyeEnabled = False Then
                    If gsngTraccianteCaricato > 0 Then
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsTxtMobile).IsNumeric = True
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsTxtMobile).ReadOnly = False
                        ' Dye takes focus only if the oil field was not opened first.
                        If gMultiEdit = False Then
                            gMultiEdit = True
                            gCtl.Ctl(CTL.LBL2).ctl.Focus()
                        End If
                    End If
                End If
            Case PAG.AUTOMATICA
                If gblnOilInEnable = False Then
                    gMultiEdit = True
                    ' Drained oil (LBL4) always opens and takes focus when oil injection is off.
                    ' Charged oil (LBL1) opens only if gblnOlioModificabile is set. Because
                    ' gMultiEdit is already True by then, the dye field below never takes focus in
                    ' this case.
                    If gblnOlioModificabile Then
                        CType(gCtl.Ctl(CTL.LBL1).ctl, clsTxtMobile).IsNumeric = True
                        CType(gCtl.Ctl(CTL.LBL1).ctl, clsTxtMobile).ReadOnly = False
                    End If
                    CType(gCtl.Ctl(CTL.LBL4).ctl, clsTxtMobile).IsNumeric = True
                    CType(gCtl.Ctl(CTL.LBL4).ctl, clsTxtMobile).ReadOnly = False
                    gCtl.Ctl(CTL.LBL4).ctl.Focus()
                End If
                If gblnDyeEnabled = False Then
                    If gblnTraccianteModificabile Then
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsTxtMobile).IsNumeric = True
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsTxtMobile).ReadOnly = False
                        If gMultiEdit = False Then
                            gMultiEdit = True
                            gCtl.Ctl(CTL.LBL2).ctl.Focus()
                        End If
                    End If
                End If
                ' The leak-test row on the automatic page has no unit.
                gCtl.Ctl(CTL.LBL6UDM).ctl.Visible = False
        End Select

        fMain.ResumeLayout(False)

        ' Marks the page as built with the tag "ES0".
        app_PageSign("ES0")

    End Function

    '-------------- AUTOMA: macchina a stati finiti ---------------
    Public Sub wEsiti_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Int32 = -1, Optional ByVal intOption As Int32 = -1)

        ' Static, so it survives between calls; it exists only to log each state change once, and
        ' done resets it to -2 so the next cycle logs its first state again.
        Static intStsLast As Integer = -2
        Dim blnLoop As Boolean
        ' Destination chosen by app_GotoPag in USERINPUT or REQUESTCANCEL and passed to
        ' app_StartPag in done; it stays PAG.init otherwise.
        Dim idPagDest As PAG = PAG.init
        ' -1 means no key this call; USERINPUT and REQUESTCANCEL act only on values above -1.
        Dim intKeyPC As Integer = -1
        Dim intMsgIo As IOMSG = -1
        Dim intUser As Integer = -1

        '-------- prima chiamata da app_PAGAutoma x init -------------
        If intMode = AUTOMA.INIT Then
            intSts = STS.init
        End If
        '-------- chiamata per richiesta di spostamento stato----------
        If intMode = AUTOMA.GOTOSTS Then
            intSts = CType(intParam, STS)
        End If
        '-------- input da tastiera --------
        If intMode = AUTOMA.KEYPC Then
            intKeyPC = intParam
        End If
        '-------- input da IO --------
        If intMode = AUTOMA.IOMESSAGE Then
            '--- considera msg solo se Inizializzata pagina ---
            If intSts = STS.BEEP Or intSts = STS.done Or intSts = STS.init Then
                intMsgIo = CType(intParam, IOMSG)
                Exit Sub
            Else
                intMsgIo = CType(intParam, IOMSG)
                intUser = intOption
            End If
        End If

        '-------- debug --------
        If intMsgIo > -1 Then io_DebugString("     !app wEsiti MSG: " & intMsgIo.ToString, False)

        '----------- loop automa a stati  ---------------
        Do
            blnLoop = False
            '----- gestione messaggi stato smistati do app_Automa
            Application.DoEvents()
            If CType(intSts, Integer) <> CType(intStsLast, Integer) Then
                intStsLast = CType(intSts, Integer)
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            '------------------------------  main automa a stati  -----------------------------------------
            Select Case intSts
                ' Clears fMain's controls, then chains into LAYOUT in the same call.
                Case STS.init
                    '------------------- inizializzazione stato ----------------------
                    app_TogliControlli(fMain, False)
                    blnLoop = True
                    intSts = STS.LAYOUT
                    If gblnPelveBexProcedurePDF Then
                        ' In the PelveBex PDF procedure, reaching this page marks the procedure
                        ' completed and opens the report notice; BEEP calls app_MsgBox with False
                        ' before the beep.
                        gblnPelveBexProcedureCompleted = True
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Report), -1)
                    End If
                Case STS.LAYOUT
                    '------------------- imposta layout controlli---------------------
                    idEsito = gPagp
                    CtlSetup()
                    ' Cleared only after the page has been built.
                    gblnOnChangePag = False

                    ' For the Asanet procedure, the end time is stored as day.month.year and
                    ' 24-hour hours:minutes, the result file for this page is written, and a stop
                    ' file is removed, all before the beep.
                    If gblnAsanetProcedure Then
                        uAsanet.AsanetRunningService.ora_fine_test = Format(Now, "dd.MM.yyyy HH:mm")
                        app_ASANETObject_WriteResultDataFile(idEsito)
                        app_removeSTOPFile()
                    End If

                    blnLoop = True
                    intSts = STS.BEEP
                    ' For a IXTEVIO task the result file is written and gstrPhaseProcedure set to
                    ' "PRC_END" before app_SendIXTEVIOMessageToServerApp is called.
                    If gblnIXTEVIOTask Then
                        app_IXTEVIOObject_WriteResultDataFile(idEsito)
                        gstrPhaseProcedure = "PRC_END"
                        app_SendIXTEVIOMessageToServerApp()
                    End If

                    ' The PDF procedure writes the same result file, without the server message.
                    If gblnPelveBexProcedurePDF Then
                        app_IXTEVIOObject_WriteResultDataFile(idEsito)
                    End If

                ' Closes any open message box, including the report notice opened in init, and
                ' beeps only when neither the user nor the procedure aborted.
                Case STS.BEEP
                    '------------------- segnalazione di fine ciclo cone beep  ----------------
                    app_MsgBox(False, MSGBOXTYP.INFO, "")
                    If gblnAbortUser = False And gblnAbortProc = False Then io_ProcEndBeep()
                    blnLoop = True
                    intSts = STS.USERINPUT
                ' Waits here across calls: without a key, blnLoop stays False and the sub returns.
                Case STS.USERINPUT
                    '------------------ OK / ESCAPE -------------------------------
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case BTNLOWERMAP.ESC
                                ' Keys arriving while the buttons are disabled after printing are
                                ' ignored because of the Enabled check.
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                    If fMain.lblMsgBottom.Visible = True Then
                                        fMain.lblMsgBottom.Visible = False
                                    End If

                                    ' Asks whether to delete the vehicle data when a database
                                    ' vehicle is selected and the Asanet procedure is not running.
                                    ' It moves to REQUESTCANCEL without looping, so the answer
                                    ' comes in a later KEYPC call.
                                    If (gblnDbAutoSelected Or gblnDbPersonalSelected) And gblnAsanetProcedure = False Then
                                        str = lng_Gets(IDS.Cancellare_dati_veicolo) & "?"
                                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True)
                                        intSts = STS.REQUESTCANCEL
                                    Else
                                        ' No question needed: chains straight into done with a
                                        ' destination from gPagp.
                                        blnLoop = True
                                        intSts = STS.done
                                        idPagDest = app_GotoPag(gPagp)
                                        io_DebugString("Pag di provenienza: " & CInt(gPagp), False)
                                    End If
                                    ' Runs before done is reached in the loop, while the row
                                    ' controls are still on fMain and still hold their texts.
                                    If gblnPelveBexProcedurePDF Then
                                        GetMeasures()
                                    End If
                                End If
                            Case BTNLOWERMAP.OK
                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                    ' Both buttons are disabled before printing so repeated
                                    ' presses are ignored, and DoEvents lets the disabled state
                                    ' paint before Stampa runs.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                    Application.DoEvents()
                                    ' Prints the current control texts, so any amount typed into
                                    ' an open field is what gets printed.
                                    Stampa()
                                    If gblnPelveBexProcedurePDF Then
                                        GetMeasures()
                                    End If

                                    ' A new one-shot 2000 ms timer unlocks the buttons through
                                    ' tmrEsiti_Tick; the state stays USERINPUT, so OK can print
                                    ' again afterwards.
                                    tmrEsiti = New Timer()
                                    tmrEsiti.Interval = 2000
                                    tmrEsiti.Enabled = True
                                End If
                        End Select
                    End If
                    ' When oil or dye injection is enabled no field was opened for typing, so
                    ' focus is put back on OK on every pass.
                    If gblnOilInEnable Or gblnDyeEnabled Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                    End If
                ' ESC keeps the database vehicle selection and OK clears both selection flags;
                ' either way the automa chains into done.
                Case STS.REQUESTCANCEL
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case BTNLOWERMAP.ESC
                                blnLoop = True
                                intSts = STS.done
                                idPagDest = app_GotoPag(gPagp)
                            Case BTNLOWERMAP.OK
                                blnLoop = True
                                intSts = STS.done
                                idPagDest = app_GotoPag(gPagp)
                                gblnDbAutoSelected = False
                                gblnDbPersonalSelected = False
                        End Select
                    End If
                ' Closes any message box and progress bar still showing and hides the bottom
                ' prompt before leaving the page.
                Case STS.done
                    '------------------- END -----------------
                    blnLoop = False
                    If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                    If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    If fMain.lblMsgBottom.Visible = True Then
                        fMain.lblMsgBottom.Visible = False
                    End If

                    ' -1 matches no state, so calls after this do nothing until INIT or GOTOSTS;
                    ' -2 forces the next state to be logged.
                    intSts = -1
                    intStsLast = -2
                    ' Starts the destination chosen by app_GotoPag; it stays PAG.init if neither
                    ' key path set it.
                    app_StartPag(gPag, -1, idPagDest)

            End Select
            '------------------------------------------------------
            If blnLoop = False Then Exit Do
            ' The key is consumed by the first state that runs, so chained states never act on it
            ' a second time.
            intKeyPC = -1
        Loop
    End Sub

    ''' <summary>
    ''' Prints a header and the vehicle data, then the title between two separator lines. After that
    ''' it prints two lines per row: the description, then value and unit joined by a space. It
    ''' reads the controls' current texts, so typed edits are printed. A row with an empty unit,
    ''' such as the leak test, prints its value followed by one space.
    ''' </summary>
    Private Sub Stampa()

        prn_Intestazione(True)
        prn_DatiVeicolo()
        prn_AddLine(128, "1")
        prn_AddLine(9, gCtl.Ctl(CTL.LBLTITLE).ctl.Text)
        prn_AddLine(128, "1")
        Dim intDesCTL As CTL, intRisCTL As CTL, intUdmCTL As CTL
        Dim strDes As String, strRis As String, strUdm As String
        ' The rows printed match the rows shown for each page: 2 for recovery, 2 for vacuum, 6 for
        ' flushing, 3 for charge and 7 for automatic. Any other page prints only the header, title
        ' and footer.
        Select Case idEsito
            Case PAG.RECUPERO
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)

                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
            Case PAG.VUOTO
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)

                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
            Case PAG.FLUSHING
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL2DES
                intRisCTL = CTL.LBL2
                intUdmCTL = CTL.LBL2UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL3DES
                intRisCTL = CTL.LBL3
                intUdmCTL = CTL.LBL3UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL4DES
                intRisCTL = CTL.LBL4
                intUdmCTL = CTL.LBL4UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL5DES
                intRisCTL = CTL.LBL5
                intUdmCTL = CTL.LBL5UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
            Case PAG.CARICA
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL2DES
                intRisCTL = CTL.LBL2
                intUdmCTL = CTL.LBL2UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
            Case PAG.AUTOMATICA
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL2DES
                intRisCTL = CTL.LBL2
                intUdmCTL = CTL.LBL2UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL3DES
                intRisCTL = CTL.LBL3
                intUdmCTL = CTL.LBL3UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL4DES
                intRisCTL = CTL.LBL4
                intUdmCTL = CTL.LBL4UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL5DES
                intRisCTL = CTL.LBL5
                intUdmCTL = CTL.LBL5UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
                intDesCTL = CTL.LBL6DES
                intRisCTL = CTL.LBL6
                intUdmCTL = CTL.LBL6UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                prn_AddLine(8, strDes)
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                prn_AddLine(8, strRis & " " & strUdm)
        End Select
        ' The footer is added before prn_Print sends the built page.
        prn_PiePagina(True, True)
        prn_Print()

    End Sub

    ''' <summary>
    ''' Disables itself on the first tick so it fires once, then re-enables both buttons about two
    ''' seconds after OK was pressed.
    ''' </summary>
    Private Sub tmrEsiti_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrEsiti.Tick
        tmrEsiti.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds gmeasuresProcedure from the controls' current texts, one Measure per shown row in
    ''' row order. It is called from both the ESC and OK paths of the PDF procedure, and each call
    ''' replaces the previous list.
    ''' </summary>
    Private Sub GetMeasures()

        ' A new list each time, so a second call does not append duplicates to the first.
        gmeasuresProcedure = New List(Of PelveBexReport.Measure)
        Dim intDesCTL As CTL, intRisCTL As CTL, intUdmCTL As CTL
        Dim strDes As String, strRis As String, strUdm As String
        Select Case idEsito
            Case PAG.RECUPERO
                Dim m1 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m1.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m1.measure = strRis
                m1.unit = strUdm
                gmeasuresProcedure.Add(m1)

                Dim m2 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m2.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m2.measure = strRis
                m2.unit = strUdm
                gmeasuresProcedure.Add(m2)
            Case PAG.VUOTO
                Dim m1 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m1.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m1.measure = strRis
                m1.unit = strUdm
                gmeasuresProcedure.Add(m1)

                ' The vacuum page's leak-test row fills result and description only, leaving
                ' measure and unit unset.
                Dim m2 As New PelveBexReport.Measure
                strDes = gCtl.Ctl(CTL.LBL1DES).ctl.Text
                m2.description = strDes
                strRis = gCtl.Ctl(CTL.LBL1).ctl.Text
                m2.result = strRis
                gmeasuresProcedure.Add(m2)
            Case PAG.FLUSHING
                Dim m1 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m1.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m1.measure = strRis
                m1.unit = strUdm
                gmeasuresProcedure.Add(m1)

                ' On the flushing page the leak-test row goes through measure and unit like the
                ' others, with an empty unit text.
                Dim m2 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m2.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m2.measure = strRis
                m2.unit = strUdm
                gmeasuresProcedure.Add(m2)

                Dim m3 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL2DES
                intRisCTL = CTL.LBL2
                intUdmCTL = CTL.LBL2UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m3.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m3.measure = strRis
                m3.unit = strUdm
                gmeasuresProcedure.Add(m3)

                Dim m4 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL3DES
                intRisCTL = CTL.LBL3
                intUdmCTL = CTL.LBL3UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m4.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m4.measure = strRis
                m4.unit = strUdm
                gmeasuresProcedure.Add(m4)

                Dim m5 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL4DES
                intRisCTL = CTL.LBL4
                intUdmCTL = CTL.LBL4UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m5.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m5.measure = strRis
                m5.unit = strUdm
                gmeasuresProcedure.Add(m5)

                Dim m6 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL5DES
                intRisCTL = CTL.LBL5
                intUdmCTL = CTL.LBL5UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m6.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m6.measure = strRis
                m6.unit = strUdm
                gmeasuresProcedure.Add(m6)
            Case PAG.CARICA
                Dim m1 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m1.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m1.measure = strRis
                m1.unit = strUdm
                gmeasuresProcedure.Add(m1)

                Dim m2 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m2.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m2.measure = strRis
                m2.unit = strUdm
                gmeasuresProcedure.Add(m2)

                Dim m3 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL2DES
                intRisCTL = CTL.LBL2
                intUdmCTL = CTL.LBL2UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m3.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m3.measure = strRis
                m3.unit = strUdm
                gmeasuresProcedure.Add(m3)

            Case PAG.AUTOMATICA
                Dim m1 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL0DES
                intRisCTL = CTL.LBL0
                intUdmCTL = CTL.LBL0UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m1.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m1.measure = strRis
                m1.unit = strUdm
                gmeasuresProcedure.Add(m1)

                Dim m2 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL1DES
                intRisCTL = CTL.LBL1
                intUdmCTL = CTL.LBL1UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m2.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m2.measure = strRis
                m2.unit = strUdm
                gmeasuresProcedure.Add(m2)

                Dim m3 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL2DES
                intRisCTL = CTL.LBL2
                intUdmCTL = CTL.LBL2UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m3.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m3.measure = strRis
                m3.unit = strUdm
                gmeasuresProcedure.Add(m3)

                Dim m4 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL3DES
                intRisCTL = CTL.LBL3
                intUdmCTL = CTL.LBL3UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m4.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m4.measure = strRis
                m4.unit = strUdm
                gmeasuresProcedure.Add(m4)

                Dim m5 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL4DES
                intRisCTL = CTL.LBL4
                intUdmCTL = CTL.LBL4UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m5.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m5.measure = strRis
                m5.unit = strUdm
                gmeasuresProcedure.Add(m5)

                Dim m6 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL5DES
                intRisCTL = CTL.LBL5
                intUdmCTL = CTL.LBL5UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m6.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                m6.measure = strRis
                m6.unit = strUdm
                gmeasuresProcedure.Add(m6)

                Dim m7 As New PelveBexReport.Measure
                intDesCTL = CTL.LBL6DES
                intRisCTL = CTL.LBL6
                intUdmCTL = CTL.LBL6UDM
                strDes = (gCtl.Ctl(CInt(intDesCTL)).ctl.Text)
                m7.description = strDes
                strRis = gCtl.Ctl(CInt(intRisCTL)).ctl.Text
                strUdm = gCtl.Ctl(CInt(intUdmCTL)).ctl.Text
                ' In the automatic page's last row, the leak-test outcome goes into result rather
                ' than measure, and its empty unit text is copied as is.
                m7.result = strRis
                m7.unit = strUdm
                gmeasuresProcedure.Add(m7)
        End Select

    End Sub
End Module
