' Shows a form for editing six garage details and saves changed ones to the INI settings.
' uAnagrafica_Automa is a state machine that is called repeatedly with modes and parameters: init
' clears the form, LAYOUT builds the controls through CtlSetup and copies gastrGarage into
' astrGarageApp, and USERINPUT reacts to idle ticks and button parameters. OnChangeValues reads
' the text boxes into astrGarageApp. OK writes only the differing entries back to gastrGarage and
' gauIni. intSts persists between calls, so each call continues where the last one left off.
Option Strict Off
Option Explicit On

Module uAnagrafica

	''' <summary>
	''' States run in order init, LAYOUT, USERINPUT, then done, which leaves intSts at -1 until a
	''' gotosts call resets it to init.
	''' </summary>
	Private Enum STS
		init = 0
		LAYOUT
		USERINPUT
		done
	End Enum

	Private intSts As STS

	''' <summary>
	''' Labels are even and their text boxes are the next odd value, in row order. CtlSetup's layout
	''' loop depends on this pairing, and Param values from button events are compared against these
	''' indices.
	''' </summary>
	Private Enum CTL
        LBLGARAGEDES = 0
        TXTGARAGE
        LBLINDIRIZZODES
        TXTINDIRIZZO
        LBLCITTADES
        TXTCITTA
        LBLTELDES
        TXTTEL
        LBLFAXDES
        TXTFAX
        LBLWEBDES
        TXTWEB

        BTNESC
        BTNDB
        BTNOK

		last
	End Enum

	'--------------------------------------------------------------------------------
	'Layout costants
	Private Const LAY_YBASE As Integer = 45
	Private Const LAY_YBOTTOM As Integer = 205
    Private Const LAY_NUMxCOL As Integer = 6
	Private Const LAY_CTLDX As Integer = 3
	Private Const LAY_CTLX As Integer = 130

	'--------------------------------------------------------------------------------
	Private Function CtlSetup() As Integer
		Dim i As Integer

		Dim iDimY As Integer
		Dim iY As Integer
		Dim iIdx As Integer
		Dim iCol As Integer
		Dim iRow As Integer

		iY = LAY_YBASE
		' Six rows share the band from 45 to 205, so each row is (205-45)\6 = 26 units tall.
		iDimY = (LAY_YBOTTOM - iY) \ LAY_NUMxCOL

		' CTL.last - 1 equals BTNOK, the highest index used.
		Call app_InitCtls(CTL.last - 1)

		'Labels and edit controls
		i = CTL.TXTGARAGE: gCtl.Ctl(i).Text = modApp.gastrGarage(0)
        i = CTL.LBLGARAGEDES: gCtl.Ctl(i).Text = modLingue.lng_Gets(IDS.Officina)

        i = CTL.TXTINDIRIZZO: gCtl.Ctl(i).Text = modApp.gastrGarage(1)
        i = CTL.LBLINDIRIZZODES: gCtl.Ctl(i).Text = modLingue.lng_Gets(IDS.Indirizzo)

        i = CTL.TXTCITTA: gCtl.Ctl(i).Text = modApp.gastrGarage(2)
        i = CTL.LBLCITTADES: gCtl.Ctl(i).Text = modLingue.lng_Gets(IDS.Citta)

        i = CTL.TXTTEL: gCtl.Ctl(i).Text = modApp.gastrGarage(3)
        i = CTL.LBLTELDES: gCtl.Ctl(i).Text = modLingue.lng_Gets(IDS.Tel)

        i = CTL.TXTFAX: gCtl.Ctl(i).Text = modApp.gastrGarage(4)
        i = CTL.LBLFAXDES: gCtl.Ctl(i).Text = modLingue.lng_Gets(IDS.Fax)

        i = CTL.TXTWEB: gCtl.Ctl(i).Text = modApp.gastrGarage(5)
        i = CTL.LBLWEBDES: gCtl.Ctl(i).Text = modLingue.lng_Gets(IDS.E_Mail)

		'Labels and edit controls
		For i = 0 To CTL.TXTWEB

			' For example, i = 5 (TXTCITTA) gives row 5\2 = 2 and column 1, so its text box is
			' placed at x 130, y 45 + 2*26 = 97.
			iRow = ((i \ 2) Mod LAY_NUMxCOL)

			iY = LAY_YBASE + (iRow * iDimY)

			iCol = i Mod 2
			Select Case iCol
			Case 0
				'Label description
				app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, iY, LAY_CTLX - 10, -1, BTNHORMAP.last, CODCOLOR.BLACK)
			Case 1
				'Edit label
                app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, iY, 170, 13, BTNHORMAP.last, CODCOLOR.BLACK)
			End Select
		Next

		i = CTL.BTNOK
		gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

		i = CTL.BTNDB
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1, CODCOLOR.BLACK)
        gCtl.Ctl(CTL.BTNDB).ctl.Font = New Font("Arial", 10, FontStyle.Bold)
        gCtl.Ctl(CTL.BTNDB).ctl.Text = lng_Gets(IDS.Db_PRN)
        gCtl.Ctl(CTL.BTNDB).ctl.Width += 2

		i = CTL.BTNESC
		gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)

		fMain.SuspendLayout()

		'Show / Add all controls
		For i = 0 To CTL.BTNOK
			gCtl.Ctl(i).ctl.Visible = True
			fMain.Controls.Add(gCtl.Ctl(i).ctl)
		Next

		' Every control is made visible while being added, then OK is hidden until OnChangeValues
		' finds an edit.
		gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

		fMain.ResumeLayout(False)

		CtlSetup = 0
	End Function

	'-------------------------------------------------------------------------------
	Public Sub uAnagrafica_Automa( _
	Optional ByVal intMode As Integer = Enuappstsmode.idle, _
	Optional ByVal intParam As Integer = -1, _
	Optional ByVal intOption As Integer = -1)

		' Remembers the last state that was printed, so the debug line appears only when the state
		' changes.
		Static intStsOld As Integer = -2
		Dim blnChged As Boolean
		Dim blnExitLoop As Boolean
		Dim C As Integer
		Dim IDX As Integer
		Dim message As modIo.IOMSG
		Dim Param As Integer
		Dim option_Renamed As Integer
		Dim iPagGoto As PAG

		iPagGoto = PAG.init

		Param = -1
		message = -1
		option_Renamed = -1
		' gotosts restarts the screen, gotosts_ret jumps to a given state, gotosts_message passes
		' a button index in Param, and gotosts_evento passes an IO message with its option.
		If intMode = Enuappstsmode.gotosts Then intSts = STS.init
		If intMode = Enuappstsmode.gotosts_ret Then intSts = intParam
		If intMode = Enuappstsmode.gotosts_message Then Param = intParam
		If intMode = Enuappstsmode.gotosts_evento Then message = intParam : option_Renamed = intOption
		' The loop repeats only while blnExitLoop is True, so init falls straight through to
		' LAYOUT within the same call, while the other states run once per call.
		Do 
			'-------------------------------------------------------------------------------
			'Automa
			blnExitLoop = False
            Application.DoEvents()
			'print state
			If intSts <> intStsOld Then intStsOld = intSts : io_DebugString("   #app STS: " & intSts.ToString, False)
			Select Case intSts
			Case STS.init
                Call app_TogliControlli(fMain)
				blnExitLoop = True
				intSts = STS.LAYOUT
			Case STS.LAYOUT
				CtlSetup()

				gblnOnChangePag = False

				' The working copy starts equal to the stored values, so nothing counts as changed
				' until the user edits a field.
				For IDX = 0 To modApp.gastrGarage.Length - 1
					astrGarageApp(IDX) = modApp.gastrGarage(IDX)
				Next

				gMultiEdit = True

				gCtl.Ctl(CTL.TXTGARAGE).ctl.Focus()
				intSts = STS.USERINPUT
				' Starts the idle procedure whose IDLE messages drive the change check in
				' USERINPUT.
				io_GoProcedure(modIo.IOPROC.IDLE, 1000)
			Case STS.USERINPUT
				' On each idle tick the fields are re-read, and OK is shown once any trimmed field
				' differs from the stored value.
				If message = modIo.IOMSG.IDLE Then
					blnChged = OnChangeValues()
					If blnChged Then gCtl.Ctl(CTL.BTNOK).ctl.Visible = True : gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
				End If
				If Param > -1 Then
					Select Case Param
					Case CTL.BTNESC
						If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
							blnExitLoop = True
							intSts = STS.done
                            iPagGoto = app_GotoPag(gPagp)
						End If
					' Param 117 is handled the same as BTNDB. All three buttons are disabled while
					' printing so that no second action can start, then re-enabled afterwards.
					Case 117, CTL.BTNDB
                        If gCtl.Ctl(CTL.BTNDB).ctl.Enabled Then

                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Stampa), 2500, False, "")

                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                            gCtl.Ctl(CTL.BTNDB).ctl.Enabled = False

                            ' Lets the disabled buttons repaint before the print call takes
                            ' control.
                            Application.DoEvents()

                            Stampa()

                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
							gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                            gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True

                            Application.DoEvents()

						End If
					Case CTL.BTNOK
						If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
							' Only entries that differ are written. Each array index maps to its
							' INI key, for example index 3 to GARAGETEL.
							For IDX = 0 To (astrGarageApp.Length - 1)
                                If Not astrGarageApp(IDX) = modApp.gastrGarage(IDX) Then
                                    modApp.gastrGarage(IDX) = astrGarageApp(IDX)
                                    Select Case IDX
                                    Case 0 : C = INI.GARAGENAME
                                    Case 1 : C = INI.GARAGEADDR
                                    Case 2 : C = INI.GARAGECITTA
                                    Case 3 : C = INI.GARAGETEL
                                    Case 4 : C = INI.GARAGEFAX
                                    Case 5 : C = INI.GARAGEWEB
                                    End Select
									gauIni(C).Val = modApp.gastrGarage(IDX)
									app_IniWriteVal(C)
								End If
							Next

							app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valori_memorizzati), 2500, False, "")
							gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
						End If
					End Select
				End If
			Case STS.done
				blnExitLoop = False

				If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
				If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP,,)

				'force new STS
				intSts = -1 : intStsOld = -2
				io_GoProcedure(IOPROC.IDLE)
                app_StartPag(gPag, -1, iPagGoto)
			End Select
			If blnExitLoop = False Then Exit Do
			' Clears the button parameter so that a repeated pass of the loop does not handle the
			' same button again.
			Param = -1
		Loop 
	End Sub

	''' <summary>
	''' Refreshes astrGarageApp from the six text boxes and returns True as soon as one entry
	''' differs from gastrGarage.
	''' </summary>
	Private Function OnChangeValues() As Boolean
		Dim IDX As Integer

		OnChangeValues = False

		' Trailing spaces are removed, so padding a field with spaces at the end is not counted as
		' a change.
		astrGarageApp(0) = gCtl.Ctl(CTL.TXTGARAGE).ctl.Text.TrimEnd(" "c)
		astrGarageApp(1) = gCtl.Ctl(CTL.TXTINDIRIZZO).ctl.Text.TrimEnd(" "c)
		astrGarageApp(2) = gCtl.Ctl(CTL.TXTCITTA).ctl.Text.TrimEnd(" "c)
		astrGarageApp(3) = gCtl.Ctl(CTL.TXTTEL).ctl.Text.TrimEnd(" "c)
		astrGarageApp(4) = gCtl.Ctl(CTL.TXTFAX).ctl.Text.TrimEnd(" "c)
		astrGarageApp(5) = gCtl.Ctl(CTL.TXTWEB).ctl.Text.TrimEnd(" "c)

		For IDX = 0 To (astrGarageApp.Length - 1)
            If Not astrGarageApp(IDX) = modApp.gastrGarage(IDX) Then OnChangeValues = True : Exit For
        Next
	End Function

	''' <summary>
	''' Calls prn_Intestazione, prn_PiePagina and prn_Print in that order. The calling code disables
	''' the buttons for the duration.
	''' </summary>
	Private Sub Stampa()

		prn_Intestazione(True)

        prn_PiePagina(False, False)


        prn_Print()

	End Sub

	''' <summary>
	''' Working copy of the six garage fields, indices 0 to 5, in the same order as gastrGarage and
	''' the INI key mapping.
	''' </summary>
	Dim astrGarageApp(5) As String

End Module
