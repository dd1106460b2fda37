''' <summary>
''' Runs the settings page that lists nine on/off features in a list control, lets the user flip the
''' selected one with OK, and saves each change. uAbilitazioni_Automa is a state machine driven by
''' repeated calls: init clears the form, LAYOUT builds the controls with CtlSetup and fills the
''' list with Setup_Abilitazioni, USERINPUT handles Esc and OK, and done tears the page down and
''' starts the next one. The module-level intSts, lstM and aulstMdata are shared by all three
''' methods. lstM and aulstMdata exist only between LAYOUT and done. On OK the new value is written
''' either to the gauIni table or through io_SetData plus AC788lib_values.ini.
''' </summary>
Module uAbilitazioni
	' The oil-tare reread: the IOSETUPVAL value table, and the gauTare slots the tares 5..7 go to
	' (the same slots SetTareConfiguration fills).
	Private Enum io_GETDATA_TYPE
		TARA_VALUE = TYPEDATA.VALUE
	End Enum
	''' <summary>
	''' Indices into gauTare: OIL_IN takes the value of ADCVAL.B2_OLIOIN, and DYE and WI take the
	''' next two values, so the three re-read tares land in consecutive slots.
	''' </summary>
	Private Enum FREQ
		OIL_IN = ADCVAL.B2_OLIOIN
		DYE
		WI
	End Enum


	'****************************************************************
	'In questa pagina gestisce le icone del menù
	'****************************************************************
	Private intSts As STS											'Stato della macchina
	''' <summary>
	''' Steps 0..3 of the page. After done, intSts is set to -1, which no Case matches, so later
	''' calls do nothing until mode 1 restarts at init.
	''' </summary>
	Private Enum STS
		init
		LAYOUT
		USERINPUT
		done
	End Enum

	''' <summary>
	''' A new list is created in each CtlSetup and added to fMain. The done step removes and
	''' disposes it, so the list is only valid from LAYOUT until done.
	''' </summary>
	Private lstM As clsLstMobile

	'Definizione degli ID di lstCol
	Private Enum IDFLAG
		''' <summary>
		''' Values 0..8 are stored in each row's intdat, and the OK handler casts intdat back to
		''' choose the setting, so the mapping does not depend on row position.
		''' </summary>
		REPORTS
		BUZZER
		OIL
		PAGPOE
		STKIT
    ASANETWORK
    WIFI
    CORE
    TECDOC
	End Enum

	''' <summary>
	''' Besides being the title's x position, LAY_SPUNTAX (10) is also the gauIni index read and
	''' written for the buzzer row.
	''' </summary>
	Private Const LAY_SPUNTAW As Integer = 20
	Private Const LAY_SPUNTAX As Integer = 10

	''' <summary>
	''' Rebuilt by Setup_Abilitazioni with one row per IDFLAG. Each row's dat holds the "0" or "1"
	''' shown in the list, and the OK handler flips it in place before saving it.
	''' </summary>
	Private aulstMdata() As UDT_LSTCOLITEM			   'array che contiene i data dei blocchi del lstM

	'----------------------------------------------------------------
	'Enum che identifica i control
	'----------------------------------------------------------------
	Private Enum CTL
		LBLTITLE
		BTNESC
		BTNOK
		''' <summary>
		''' last equals the number of controls (3), so CTL.last - 1 is the highest control index.
		''' </summary>
		last
	End Enum

	'--------------------------------------------------------------------------------------------
	'routine che inizializza le dimensioni dei Control in pagina con valori standard o presi dal
	'file .ini tenendo conto della eventuale presenza di ComboBox
	'--------------------------------------------------------------------------------------------
	Private Const LAY_MENUYBASE As Integer = 60
	Private Const LAY_MENUYBOTTOM As Integer = 210
	Private Const LAY_MENUNUMxCOL As Integer = 5
	Private Const LAY_MENUHCTL As Integer = 20
	Private Const LAY_MENUWCTL As Integer = 50
	Private Const LAY_MENUXCTL As Integer = 30
	Private Const LAY_MENUXPIC As Integer = 5
	Private Const LAY_MENUHPIC As Integer = 20
	Private Const LAY_MENUWPIC As Integer = 20

	Private y0 As Integer
	Private y1 As Integer
	Private h0 As Integer
	Private h1 As Integer
	Private w As Integer
	Private l0 As Integer
	Private t0 As Integer
	Private w0 As Integer 'width delle combo
	Private str As String

	''' <summary>
	''' Builds the title, Esc and OK controls through the gCtl helpers, then creates and styles a
	''' fresh lstM that stays hidden until LAYOUT has filled it and selected a row.
	''' </summary>
	Private Function CtlSetup() As Integer

		y0 = LAY_MENUYBASE
		y1 = LAY_MENUYBOTTOM
    ' Integer division: (210 - 60) \ 5 = 30.
    h1 = (y1 - y0) \ LAY_MENUNUMxCOL
    h0 = LAY_MENUHCTL
		w = LAY_MENUWCTL
		w0 = 0

		' Passes 2 (CTL.last - 1), the top index of the three controls configured below.
		app_InitCtls(CTL.last - 1)

		Dim i As Integer
		i = CTL.LBLTITLE
		gCtl.Ctl(i).Text = lng_Gets(IDS.Abilitazioni)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)
		i = CTL.BTNESC
		gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)
		i = CTL.BTNOK
		gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)

    'lstM
    lstM = New clsLstMobile
    lstM.Triplo = True
    lstM.BackColor = Color.White
    lstM.ColFrame = Color.Black
    lstM.Font = New Font("Arial", 12, FontStyle.Bold)
    lstM.FontMini = New Font("Courier New", 8, FontStyle.Regular)
    lstM.ForeColor = Color.Black
    lstM.ForecolorMini = Color.Green
    lstM.Grid = True
    lstM.HeightItem = 26
    lstM.LeftTextItem = 1
    lstM.Location = New Point(5, 65)
    lstM.Name = "lstM"
    lstM.ScrollVerticalVisible = True
    lstM.SelectedIndex = -1
    lstM.Size = New Size(310, 140)
    lstM.Text = ""
    lstM.TopTextItem = 0
    lstM.TriploWidth1 = 260
    ' Width is read after Size was set above, so the second column gets 310 - 260 = 50 pixels.
    ' Moving this line above the Size assignment would base it on the control's earlier width.
    lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
    lstM.TriploBackcolor2 = Color.White
    lstM.ForeColor = Color.Black
    lstM.TriploForecolor2 = Color.Blue
    lstM.TriploFont2 = New Font("Courier New", 8, FontStyle.Bold)
    lstM.StandardTextAlignHor = StringAlignment.Near
    lstM.Visible = False

		' Suspends layout so the list and the three controls are added in one batch.
		' ResumeLayout(False) then resumes without forcing an immediate layout pass.
		fMain.SuspendLayout()

    fMain.Controls.Add(lstM)

		' Makes each of controls 0..2 visible and hosts it on fMain.
		For i = 0 To CTL.last - 1
			gCtl.Ctl(i).ctl.Visible = True
			fMain.Controls.Add(gCtl.Ctl(i).ctl)
		Next

		fMain.ResumeLayout(False)

	End Function

	'-------------------------------------------------------------
	'Function che gestisce le abilitazioni
	'-------------------------------------------------------------
	Public Sub uAbilitazioni_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

		' intMode selects how a call is used. 1 restarts at init, 2 forces the step to intParam, 3
		' delivers button number intParam, and 4 delivers an io message in intParam with its index
		' in intOption; 0 just runs the current step.
		Dim blnExitLoop As Boolean						'Flag di uscita dal loop
		' Starts at -2, which matches no step, so the first step after each entry is always
		' logged; done resets it to -2.
		Static intStsLast As Integer = -2			'Flag di controllo variazione di stato
		Dim intBtn As Integer							'Ritorna il numero del bottone premuto
		Dim intPagpExit As modApp.PAG
		Dim iomsg As modIo.IOMSG									'ID Valore che arriva dalla receiveMsg()
		Dim intIndex As Integer									'Indice per ottenere gauData()
		Dim strValOut As String					'Variabile di appoggio
		Dim idselect As Integer

		intPagpExit = PAG.init
		intBtn = -1
		iomsg = -1
		intIndex = -1

		'Init della macchina a stati
		If intMode = 1 Then
			intSts = STS.init
		End If

		'Force del passo
		If intMode = 2 Then
			intSts = intParam
		End If

		'Gestione del Btn
		If intMode = 3 Then
			intBtn = intParam
		End If

		'gestione dello iomsg
		If intMode = 4 Then
			iomsg = intParam
			intIndex = intOption
		End If

		' The loop repeats only while a step sets blnExitLoop to True, so init flows into LAYOUT
		' and Esc flows into done within the same call. Any step that leaves it False returns and
		' waits for the next call.
		Do
			blnExitLoop = False

			' Lets pending window messages be handled on every pass of the loop.
			System.Windows.Forms.Application.DoEvents()

			' Debug
			If intSts <> intStsLast Then
				intStsLast = intSts
				io_DebugString("   #app STS: " & intSts.ToString, False)
			End If

			Select Case intSts

				Case STS.init

					'****************************************************************
					'STS: Inizializzazione
					'****************************************************************
          app_TogliControlli(fMain)

          'pulisco la lista
          blnExitLoop = True
          intSts = STS.LAYOUT

				Case STS.LAYOUT

					'****************************************************************
					'STS: Inizializzazione Layout
					'****************************************************************
					CtlSetup()

					' disabilito l'onchange della comboSetup
					gblnOnChangePag = False
          intSts = STS.USERINPUT

          '****************
          'user input
          '****************
          '---------------------------------------------------------------
          'Fill lstM_Setup()
          '---------------------------------------------------------------
          Setup_Abilitazioni(idselect)

          ' Setup_Abilitazioni has set idselect to 0, so the first row is selected, scrolled into
          ' view and focused before the list is shown.
          lstM.SelectedIndex = idselect
          lstM.ItemVisible(lstM.SelectedIndex)
          lstM.Visible = True
          lstM.Focus()

				Case STS.USERINPUT

					'****************************************************************
					'STS: Attesa pressione pulsante
					'****************************************************************
					'Gestione btn
					If intBtn > -1 Then

						Select Case intBtn

							Case 1	'btnEsc

                ' Continuing the loop runs done within this same call. That matters because
                ' intPagpExit is a local variable that done passes to app_StartPag.
                blnExitLoop = True
                intSts = STS.done
                intPagpExit = app_GotoPag(gPagp)

							Case 2	'btnOK

                ' Uses the row currently selected in lstM; LAYOUT selects row 0, so a row is
                ' selected from the start.
                idselect = lstM.SelectedIndex
                'aggiorna lstM e cambia il .dat del relativo aulstMdata()
                aulstMdata(idselect).dat = IIf(aulstMdata(idselect).dat = "0", "1", "0")
								' In the toggle above, "0" becomes "1" and any other value becomes
								' "0". The list row is redrawn with the new value before it is
								' saved.
								lstM.ItemTriploModify(idselect, aulstMdata(idselect).dat, aulstMdata(idselect).itemtype, "")
                ' The setting is chosen from the row's stored IDFLAG, not from its position in the
                ' list.
                Dim flagId As IDFLAG = CInt(aulstMdata(idselect).intdat)

                Select Case flagId

                  Case IDFLAG.REPORTS

                    ' Reports and buzzer are stored in the gauIni table (entries 8 and 10) and
                    ' written back with app_IniWriteVal. Every other setting goes through
                    ' io_SetData and AC788lib_values.ini.
                    gauIni(8).Val = aulstMdata(idselect).dat
                    app_IniWriteVal(8)

                  Case IDFLAG.BUZZER

                    gauIni(LAY_SPUNTAX).Val = aulstMdata(idselect).dat
                    app_IniWriteVal(LAY_SPUNTAX)

                  Case IDFLAG.OIL

                    Dim sngValue As Single

                    ' The oil row is inverted: "1" means the manual tracer oil is off. In that
                    ' case value 1 goes to the three bNoLoadCell settings and gblnOilInEnable and
                    ' gblnDyeEnabled become False. Example: a row showing 0 toggled to 1 writes 1,
                    ' and 1 formatted with two decimals goes to the ini file.
                    If aulstMdata(idselect).dat = "1" Then 'Olio tracciante disabilitato
                      sngValue = 1
                      gblnOilInEnable = False
                      gblnDyeEnabled = False
                    Else
                      sngValue = 0
                      gblnOilInEnable = True
                      gblnDyeEnabled = True
                    End If
                    Dim iosetup As IOSETUPVAL
                    ' String.Format without a provider uses the current culture, so the decimal
                    ' separator written to the ini file follows it.
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'pistola Olio. Aggiorno la var globale ed elimino la calibrazione se ci fosse
                    iosetup = IOSETUPVAL.bNoLoadCellOilIn
                    ' Each setting is applied through io_SetData first and then saved under its
                    ' IOSETUPVAL name in AC788lib_values.ini.
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)
                    'pistola Olio. Aggiorno la var globale ed elimino la calibrazione se ci fosse
                    iosetup = IOSETUPVAL.bNoLoadCellOilOut
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)
                    'pistola Dye
                    iosetup = IOSETUPVAL.bNoLoadCellDye
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)

                  Case IDFLAG.PAGPOE

                    Dim sngValue As Single

                    ' Unlike the inverted oil row, gblnPoe and bEnablePagPoe follow the row value
                    ' directly.
                    If aulstMdata(idselect).dat = "1" Then 'Pag presente
                      sngValue = 1
                      gblnPoe = True
                    Else
                      sngValue = 0
                      gblnPoe = False
                    End If
                    Dim iosetup As IOSETUPVAL
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'PAG PoE
                    iosetup = IOSETUPVAL.bEnablePagPoe
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)

                  Case IDFLAG.STKIT

                    Dim sngValue As Single
                    Dim sngTara As Single
                    Dim idx As Integer

                    ' With the ST KIT present, fOilInTare is set to 55; otherwise it is set to 90.
                    ' These are the only two tare values this page writes.
                    If aulstMdata(idselect).dat = "1" Then 'STKIT presente
                      gblnStKit = True
                      sngValue = 55
                    Else
                      gblnStKit = False
                      sngValue = 90
                    End If
                    Dim iosetup As IOSETUPVAL
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'tara
                    iosetup = IOSETUPVAL.fOilInTare
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)
                    'rileggo la tara
                    io_GetData(io_GETDATA_TYPE.TARA_VALUE, 5, sngTara, idx)
                    gauTare(FREQ.OIL_IN).sngTara = sngTara
                    io_GetData(io_GETDATA_TYPE.TARA_VALUE, 6, sngTara, idx)
                    gauTare(FREQ.DYE).sngTara = sngTara
                    io_GetData(io_GETDATA_TYPE.TARA_VALUE, 7, sngTara, idx)
                    gauTare(FREQ.WI).sngTara = sngTara

                  Case IDFLAG.ASANETWORK

                    Dim sngValue As Single

                    ' Asanetwork, WiFi, CoRe and TecDoc follow the same pattern: row value 1 or 0
                    ' sets the global flag and the matching IOSETUPVAL entry.
                    If aulstMdata(idselect).dat = "1" Then 'Asanetwork presente
                      sngValue = 1
                      gblnAsanetwork = True
                    Else
                      sngValue = 0
                      gblnAsanetwork = False
                    End If
                    Dim iosetup As IOSETUPVAL
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'Asanetwork
                    iosetup = IOSETUPVAL.bAsanetFile
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)

                  Case IDFLAG.WIFI

                    Dim sngValue As Single

                    If aulstMdata(idselect).dat = "1" Then 'WIFI presente
                      sngValue = 1
                      gblnWIFIMenu = True
                    Else
                      sngValue = 0
                      gblnWIFIMenu = False
                    End If
                    Dim iosetup As IOSETUPVAL
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'WIFI
                    iosetup = IOSETUPVAL.bWIFIMenu
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)

                  Case IDFLAG.CORE

                    Dim sngValue As Single

                    If aulstMdata(idselect).dat = "1" Then 'CORE presente
                      sngValue = 1
                      gblnCOREMenu = True
                    Else
                      sngValue = 0
                      gblnCOREMenu = False
                    End If
                    Dim iosetup As IOSETUPVAL
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'CORE
                    iosetup = IOSETUPVAL.bCOREMenu
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)

                  Case IDFLAG.TECDOC

                    Dim sngValue As Single

                    If aulstMdata(idselect).dat = "1" Then 'TECDOC presente
                      sngValue = 1
                      gblnTecDoc = True
                    Else
                      sngValue = 0
                      gblnTecDoc = False
                    End If
                    Dim iosetup As IOSETUPVAL
                    Dim strSingle As String = String.Format("{0:F2}", sngValue)
                    'TECDOC
                    iosetup = IOSETUPVAL.bTecDoc
                    io_SetData(TYPEDATA.VALUE, iosetup, sngValue)
                    io_IniWriteValueString("AC788lib_values.ini", Nothing, iosetup.ToString, strSingle)

                End Select
              End Select
					End If

				Case STS.done

					'****************************************************************
					'STS: Esce dalla pagina
					'****************************************************************
          '---------------------------------------------------------------
          'tolgo i control del lstM
          '---------------------------------------------------------------
          fMain.Controls.Remove(lstM)
          ' The list is removed from fMain before disposal; CtlSetup creates a new one on the next
          ' visit.
          lstM.Dispose()

          blnExitLoop = False
          ' Closes any message box or progress bar still showing, so they do not carry over to the
          ' next page.
          If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO)
          If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP)
          ' -1 matches no step, so a call without mode 1 after leaving does nothing. intStsLast
          ' goes back to -2 so the next entry logs its first step.
          intSts = -1
					intStsLast = -2
          ' intPagpExit is the page chosen by app_GotoPag in the Esc branch of this same call.
          app_StartPag(gPag, -1, intPagpExit)

			End Select

			If blnExitLoop = False Then
				Exit Do
			Else
				' Clears the button before looping again, so the next step does not handle the
				' same press twice.
				intBtn = -1
			End If

		Loop

	End Sub

  '----------------------------------------------------------------
  '10/08/11  Reimplementata con lstM
  '----------------------------------------------------------------
  Private Function Setup_Abilitazioni(ByRef idselect As Integer) As Boolean

    ' Rebuilds lstM and aulstMdata with nine radio rows in IDFLAG order. Reports and buzzer take
    ' their value from gauIni entries 8 and 10, the oil row shows "1" when gblnOilInEnable is
    ' False, and the other rows mirror their global flag.
    lstM.ItemsClear()
    idselect = -1

    Dim idx As Integer
    Dim flagId As IDFLAG
    Dim blnFound As Boolean = True
    idx = 0

    '*********
    'Reports
    '*********
    ReDim aulstMdata(idx)
    ' ReDim without Preserve discards the rows from any earlier visit; each ReDim Preserve below
    ' then grows the array by one.
    flagId = IDFLAG.REPORTS
    aulstMdata(idx).des = lng_Gets(IDS.Reports)
    aulstMdata(idx).dat = gauIni(8).Val
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1
    '*********
    'BUZZER
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.BUZZER
    aulstMdata(idx).des = lng_Gets(IDS.Cicalino)
    aulstMdata(idx).dat = gauIni(LAY_SPUNTAX).Val
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1
    '*********
    'Pistola Olio
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.OIL
    aulstMdata(idx).des = lng_Gets(IDS.Olio_tracciante_manuale)
    ' Inverted to match the OK handler: enabled oil is shown as 0.
    aulstMdata(idx).dat = IIf(gblnOilInEnable = True, "0", "1")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1

    '*********
    'Pag PoE
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.PAGPOE
    aulstMdata(idx).des = lng_Gets(IDS.PAG_POE)
    aulstMdata(idx).dat = IIf(gblnPoe = True, "1", "0")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1

    '*********
    'PAG ST KIT
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.STKIT
    aulstMdata(idx).des = lng_Gets(IDS.Pag_ST_KIT)
    aulstMdata(idx).dat = IIf(gblnStKit = True, "1", "0")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1

    '*********
    'Asanetwork
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.ASANETWORK
    ' This row's caption is the enum name ASANETWORK itself rather than a string from lng_Gets.
    aulstMdata(idx).des = IDFLAG.ASANETWORK.ToString
    aulstMdata(idx).dat = IIf(gblnAsanetwork = True, "1", "0")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1

    '*********
    'Wifi
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.WIFI
    aulstMdata(idx).des = lng_Gets(IDS.WIFI_wifi_configurations)
    aulstMdata(idx).dat = IIf(gblnWIFIMenu = True, "1", "0")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1

    '*********
    'CoRe_Configuration
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.CORE
    aulstMdata(idx).des = lng_Gets(IDS.CoRe_Configuration)
    aulstMdata(idx).dat = IIf(gblnCOREMenu = True, "1", "0")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    aulstMdata(idx).intdat = flagId 'id dell'enum
    idx += 1

    '*********
    'Matching_TecDoc
    '*********
    ReDim Preserve aulstMdata(idx)
    flagId = IDFLAG.TECDOC
    aulstMdata(idx).des = lng_Gets(IDS.Matching_TecDoc)
    aulstMdata(idx).dat = IIf(gblnTecDoc = True, "1", "0")
    aulstMdata(idx).itemtype = LSTITEM.STANDARD_RADIO
    ' idx is not advanced after the last row, so it ends at 8, the upper bound of the nine-element
    ' array.
    aulstMdata(idx).intdat = flagId 'id dell'enum


    idselect = 0

    '---------------------------------------------------------------
    'Fill lstM_Setup() col 0
    '---------------------------------------------------------------
    lstM.ItemsAdd(aulstMdata)
    ' blnFound is never changed after its declaration, so the function returns True.
    Return blnFound

  End Function

End Module
