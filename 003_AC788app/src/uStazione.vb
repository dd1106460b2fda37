' Shows the station's service data and prints it on request: the refrigerant, two run-time
' counters formatted as whole:remainder, and four calibration values read from ini keys.
' uStazione_Automa is a state machine that callers drive one step at a time; its state in intSts
' lasts between calls. Mode 1 restarts it at init, which removes the form's controls, then LAYOUT
' builds the page once through CtlSetup. USERINPUT then waits for button events: OK runs Stampa on
' the labels' current text, and ESC goes to done, which hides overlays and starts the stored page.
Option Explicit On

Imports AC788app.modAppLayout

Module uStazione

  ''' <summary>
  ''' Top of the label area; LAY_YBOTTOM is the lower limit, and the rows share the space between
  ''' the two.
  ''' </summary>
  Private Const LAY_YBASE As Integer = 60
  Private Const LAY_YBOTTOM As Integer = 210

  Private Const LAY_CTLDX As Integer = 3
  Private Const LAY_CTLX As Integer = 180
  Private Const LAY_CTLUX As Integer = 280

  Private Enum STS                ' stato Automa
    init
    LAYOUT
    USERINPUT
    done
  End Enum
  ''' <summary>
  ''' Kept across calls, so each call resumes the automaton where the last one stopped.
  ''' </summary>
  Private intSts As STS
  ''' <summary>
  ''' sng and intApp receive io_GetData output; only sng is used, and strTempo holds its formatted
  ''' text.
  ''' </summary>
  Private sng As Single
  Private intApp As Integer
  Private strTempo As String

#Region "controlli"
  ''' <summary>
  ''' Indices into gCtl.Ctl. Each value label is even and is followed by its description, and
  ''' CtlSetup relies on this order through i \ 2 and i Mod 2.
  ''' </summary>
  Private Enum CTL
    LBL0
    LBL0DES
    LBL1
    LBL1DES
    LBL2
    LBL2DES
    LBL3
    LBL3DES
    LBL4
    LBL4DES
    LBL5
    LBL5DES
    LBL6
    LBL6DES

    LBLTITLE

    BTNOK
    BTNESC

    last
  End Enum

  Private Function CtlSetup() As Integer

    Dim i As Integer
    Dim intLbl As Integer

    Dim x As Integer
    Dim dy As Integer
    Dim y As Integer
    Dim MINI As Integer

    Dim intRow As Integer
    Dim intTot As Integer
    Dim intRigheLabel As Integer

    ' CTL.last - 1 is 16, the index of BTNESC, the highest control index used here.
    app_InitCtls(CTL.last - 1)

    ' Fixed at 7, so only Case 7 below applies: MINI becomes 18, and intRow and intTot stay at 60
    ' and 210.
    intRigheLabel = 7

    ' layout setup
    intRow = LAY_YBASE ' space sopra
    intTot = LAY_YBOTTOM ' space sotto

    MINI = -1
    Select Case intRigheLabel
      Case 1
        intRow += LAY_YBASE
        intTot -= LAY_YBASE
      Case 2
        intRow += 36
        intTot -= 36
      Case 3
        intRow += 20
        intTot -= 20
      Case 4
        intRow += 5
        intTot -= 5
      Case 5
      Case 6
        MINI = 22
      Case 7
        MINI = 18
      Case Else
    End Select

    y = intRow

    ' With 7 rows, (210 - 60) \ 7 = 21 pixels per row.
    dy = (intTot - y) \ intRigheLabel

    For i = 0 To CTL.LBL6DES
      ' Integer division binds tighter than Mod, so the row is i \ 2. For example, i = 5 (LBL2DES)
      ' is row 2, so x = 60 + 2 * 21 = 102; Mod 7 leaves rows 0 to 6 unchanged.
      x = y + (i \ 2 Mod intRigheLabel) * dy
      intLbl = i Mod 2
      Select Case intLbl
        Case 0 ' valori
          app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 200, x, 110, MINI, BTNHORMAP.last, CODCOLOR.BLACK)
        Case 1 ' descrizioni
          ' The descriptions after LBL2DES are the four calibration rows; they are moved 5 down
          ' and given a smaller bold font.
          If i > CTL.LBL2DES Then x += 5
          app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, LAY_CTLDX, x, 190, 18, BTNHORMAP.last, CODCOLOR.BLACK)
          If i > CTL.LBL2DES Then gCtl.Ctl(i).ctl.Font = New Font("Arial", 8, FontStyle.Bold)
          CType(gCtl.Ctl(i).ctl, Label).TextAlign = ContentAlignment.TopRight

      End Select
    Next i

    ' Label Marka ----------
    i = CTL.LBLTITLE
    gCtl.Ctl(i).Text = lng_Gets(IDS.Dati_di_servizio)
    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, -1, BTNHORMAP.last, CODCOLOR.BLUE)

    ' REFRIGERANTE ------------------
    i = CTL.LBL0DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Refrigerante)

    i = CTL.LBL0
    ' The refrigerant is fixed text, not read from any data source.
    gCtl.Ctl(i).ctl.Text = "R134a"
    gCtl.Ctl(i).ctl.BackColor = Color.Blue


    ' Counter 0 feeds the compressor row; its value is split into sng \ 60 and a two-digit
    ' remainder, so 125 gives "2:05".
    io_GetData(TYPEDATA.cnt, 0, sng, intApp)
    strTempo = CStr(CInt(Fix(sng / 60))) & ":" & CStr(CInt(sng Mod 60)).PadLeft(2, "0"c)

    i = CTL.LBL1DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Tempo_vita_compressore)
    i = CTL.LBL1
    gCtl.Ctl(i).ctl.Text = strTempo

    ' Counter 1 is formatted the same way for the pump row.
    io_GetData(TYPEDATA.cnt, 1, sng, intApp)
    strTempo = CStr(CInt(Fix(sng / 60))) & ":" & CStr(CInt(sng Mod 60)).PadLeft(2, "0"c)

    i = CTL.LBL2DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Tempo_vita_pompa)
    i = CTL.LBL2
    gCtl.Ctl(i).ctl.Text = strTempo

    ' app_IniGetVal must load the key before gauIni(...).Val is read; the same pattern repeats for
    ' the three keys below.
    app_IniGetVal(GINIKEY.TANK)
    i = CTL.LBL3DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Data_calibrazione) & " " & lng_Gets(IDS.Bombola)
    i = CTL.LBL3
    gCtl.Ctl(i).ctl.Text = gauIni(GINIKEY.TANK).Val

    app_IniGetVal(GINIKEY.INOIL)
    i = CTL.LBL4DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Data_calibrazione) & " " & lng_Gets(IDS.Ingresso_Olio)
    i = CTL.LBL4
    gCtl.Ctl(i).ctl.Text = gauIni(GINIKEY.INOIL).Val

    app_IniGetVal(GINIKEY.OUTOIL)
    i = CTL.LBL5DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Data_calibrazione) & " " & lng_Gets(IDS.Uscita_Olio)
    i = CTL.LBL5
    gCtl.Ctl(i).ctl.Text = gauIni(GINIKEY.OUTOIL).Val

    app_IniGetVal(GINIKEY.DYE)
    i = CTL.LBL6DES
    gCtl.Ctl(i).ctl.Text = lng_Gets(IDS.Data_calibrazione) & " " & lng_Gets(IDS.Tracciante)
    i = CTL.LBL6
    gCtl.Ctl(i).ctl.Text = gauIni(GINIKEY.DYE).Val

    ' ----------------------------------------
    ' btn Startover
    ' ----------------------------------------
    i = CTL.BTNOK
    gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
    ' The bottom message is set here, made visible after the controls are added, and hidden again
    ' in the done state.
    fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)

    i = CTL.BTNESC
    gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)

    ' All controls from LBL0 through BTNESC are added in one batch; ResumeLayout(False) does not
    ' force an immediate layout pass.
    fMain.SuspendLayout()
    For i = CTL.LBL0 To CTL.BTNESC
      gCtl.Ctl(i).ctl.Visible = True
      fMain.Controls.Add(gCtl.Ctl(i).ctl)
    Next i

    fMain.lblMsgBottom.Visible = True

    fMain.ResumeLayout(False)

  End Function
#End Region

  ''' <summary>
  ''' intMode 0 runs the current state, 1 resets to init, 2 forces the state in intParam, 3 passes a
  ''' pressed control in intParam, and 4 passes an IO message with its option. The loop repeats
  ''' while a state asks for a change, so init, LAYOUT and USERINPUT all run within a single mode-1
  ''' call.
  ''' </summary>
  Public Sub uStazione_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

    ' Used only to log state changes; done resets it to -2 so the next entry into a state is
    ' logged again.
    Static _StsOld As Integer = -2

    ' dipende da stato ( e comandi )
    Dim blnChangeState As Boolean

    ' pagina
    Dim intPagOld As PAG

    Dim intCtl As Integer
    Dim ioMessage As IOMSG
    Dim intOpt As Integer

    intPagOld = PAG.init
    intCtl = -1
    ioMessage = CType(-1, IOMSG)
    intOpt = -1

    ' imposta lo stato richiesto UNA VOLTA
    If intMode = 1 Then intSts = CType(STS.init, STS)
    If intMode = 2 Then intSts = CType(intParam, STS)                             ' forza lo stato voluto

    ' se è richiesto evento utente controlla se deve andare in errore
    If intMode = 3 Then intCtl = CType(intParam, CTL)

    If intMode = 4 Then
      ioMessage = CType(intParam, IOMSG)
      intOpt = intOption
    End If

    ' DEBUG
    If ioMessage > -1 Then
      io_DebugString("     !app MSG: " & ioMessage.ToString, False)
    End If

    Do
      blnChangeState = False

      ' --------------------------------------
      ' gestione interfaccia
      ' --------------------------------------
      Application.DoEvents()

      ' ----------------------------------
      ' DEBUG
      ' ----------------------------------
      If intSts <> _StsOld Then
        _StsOld = CInt(intSts)
        io_DebugString("   #app STS: " & intSts.ToString, False)
      End If

      Select Case intSts
        ' init: inizia le applicazioni, autosizing i bope, etc
        Case STS.init                ' Init
          app_TogliControlli(fMain, False)
          blnChangeState = True
          intSts = STS.LAYOUT

        Case STS.LAYOUT
          CtlSetup()
          gblnOnChangePag = False
          blnChangeState = True
          intSts = STS.USERINPUT

        Case STS.USERINPUT
          ' GESTIONE PULSANTI
          If intCtl > -1 Then                   ' del servizio
            Select Case intCtl
              Case CTL.BTNESC
                ' ESC is ignored while it is disabled, which is the case while printing runs.
                If gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled Then
                  ' chiudi e vai al done
                  blnChangeState = True
                  intSts = STS.done
                  ' The page returned here is kept in intPagOld and passed to app_StartPag when
                  ' done runs in the next loop pass.
                  intPagOld = app_GotoPag(gPagp)
                  gblnAbortUser = True
                End If

              Case CTL.BTNOK
                If gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled Then
                  ' Both buttons are disabled, and DoEvents lets the form repaint them before
                  ' Stampa runs. They are re-enabled afterwards, so OK can print again.
                  gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = False
                  gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = False
                  Application.DoEvents()
                  Stampa()
                  gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = True
                  gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = True
                  Application.DoEvents()
                End If
            End Select
          End If ' evento ctl

        Case STS.done
          blnChangeState = False

          If fMain.lblMsgBottom.Visible Then
            fMain.lblMsgBottom.Visible = False
          End If

          If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
          If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

          ' qui dentro lo stato viene sempre forzato, lo stato di uscita è degradante 
          ' di livello rispetto a quello entrante perchè il primo è "atomico". 
          intSts = CType(-1, STS)
          ' With intSts set to -1, no Case matches, so later calls do nothing until mode 1 or 2
          ' sets a state again.
          _StsOld = CInt(-2)

          ' <<<<<<<<<<<<<<<<
          app_StartPag(gPag, -1, intPagOld)
          ' >>>>>>>>>>>>>>>>>>


      End Select ' Select Case intSts

      ' intCtl is cleared before the next pass, so a button event is handled only in the state
      ' that received it.
      If Not blnChangeState Then Exit Do

      ' ripulisce i dati utente
      intCtl = -1

    Loop

  End Sub

  ''' <summary>
  ''' Builds the printout from the labels' current text, so CtlSetup must have run first. It writes
  ''' the header, the title, the serial number and then the seven description/value pairs, each
  ''' padded to 42 with dots, followed by the footer, and then prints.
  ''' </summary>
  Private Sub Stampa()

    Dim strValore As String

    prn_Intestazione()
    prn_AddLine(128, "1")
    prn_AddLine(9, gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text)
    prn_AddLine(128, "1")

    ' sn 
    strValore = prn_FormattaDes_Dat_pad(42, lng_Gets(IDS.Numero_di_serie), gstrSerialNumber_display, ".")
    prn_AddLine(32, strValore)
    prn_AddLine(128, "1")

    ' refrigerante
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL0DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL0)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    ' ore compressore o. motore
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL1DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL1)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    ' ore pompa
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL2DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL2)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    ' calibrazione tank
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL3DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL3)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    ' calibrazione ingresso olio
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL4DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL4)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    ' calibrazione uscita olio
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL5DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL5)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    ' calibrazione tracciante
    strValore = prn_FormattaDes_Dat_pad(42, gCtl.Ctl(CInt(CTL.LBL6DES)).ctl.Text, gCtl.Ctl(CInt(CTL.LBL6)).ctl.Text, ".")
    prn_AddLine(32, strValore)

    prn_PiePagina()
    prn_Print()

  End Sub

End Module
