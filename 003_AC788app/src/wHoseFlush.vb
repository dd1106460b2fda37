''' <summary>
''' Runs the hose flush page as a state machine that the main cycle calls through wHoseFlush_Automa.
''' Each call passes a mode that resets the state, forces a state, delivers a key index, or delivers
''' a procedure message with its value. A call first turns any message into screen changes (phase
''' layouts, progress bar, value labels, warning and error boxes) and may set the next state. It
''' then runs the state Select, looping within the same call while a state sets blnRedo. The entry
''' states build the controls with CtlSetup, start the procedure and wait; message boxes lead to
''' waiting states where a visible OK or Esc sends 1 or 2 back through io_SetValue.
''' PROCEDURECOMPLETE leads to the final layout, and a key there goes back to the previous page and
''' returns the procedure to idle.
''' </summary>
Module wHoseFlush
    ' The button flags of a message's high word, and the warning/error codes and the result this page
    ' reads under these names.
    Private Enum BUTTONS
        ESC = EWIDButton.EWID_BUTTON_ESC
        OK = EWIDButton.EWID_BUTTON_OK
    End Enum
    ''' <summary>
    ''' Low-word codes of warning and error messages, matched against iomsgval; Error_High_pressure
    ''' is instead compared with gblnAbortProcId on the final page.
    ''' </summary>
    Private Enum MSG
        Sostituire_filtro = EWID.RECUPERO_REPLACE_FILTER
        Impianto_scarico = EWID.RECUPERO_LOW_PRESSURE
        Controllo_olio = EWID.DRAINOIL_OUTOIL
        Error_cyl_max_weight = EWID.TANKFULL
        Pausa = EWID.PAUSE
        Connect_both_service_hoses = EWID.HOSEFLUSH_CONNECT_HOSES
        No_Refrigerant_flow = EWID.HOSEFLUSH_SEP_PRESSURE_ERROR
        Disconnect_both_service_hoses_from_storage_ports = EWID.HOSEFLUSH_OK
        Connect_both_service_hoses_to_vehicle = EWID.HOSEFLUSH_CONNECT_HS_LS_TO_VEHICLE
        Error_High_pressure = PCID.ABORT_HP
    End Enum

    ''' <summary>
    ''' Indexes into gCtl.Ctl that also serve as the key codes of mode 3. A key is accepted only if
    ''' it is below last (10) and its control is visible.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE = 0
        LBLMSGVAL = 1
        BTNESC = 2
        BTNOK = 3
        LBLTIMEDES = 4
        LBLTIME = 5
        LBLTIMEUDM = 6
        LBLVAL = 7
        LBLVALDES = 8
        LBLVALUDM = 9
        last = 10
    End Enum
    ''' <summary>
    ''' Current state, kept between calls; incoming messages change it as well as the state Select.
    ''' </summary>
    Dim intSts As STS
    Dim intNumVoci As Integer
    ''' <summary>
    ''' Set on a phase start; tells DATVALUECHANGED which gauDat slot to read, how to format it and
    ''' which label to write.
    ''' </summary>
    Dim intStsValue As STSVALUE
    Dim str As String
    Dim i As Integer
    Dim sngLimRef As Single
    Dim sng As Single
    ''' <summary>
    ''' Records whether the filter check came as an error or a warning, which decides the box type
    ''' and what Esc does.
    ''' </summary>
    Dim iomReplaceFilter As IOMSG
    ''' <summary>
    ''' Amount read with io_GetData when the filter check fires, shown at the start of the filter
    ''' box text.
    ''' </summary>
    Dim sngRefFiltered As Single
    Dim bExitMsg As Boolean
    ''' <summary>
    ''' States in run order up to WAITPHASE; the WAITUSER and CHECKFILTER states are entered from
    ''' messages. done ends the page by setting the state to -1, which no case handles, so later
    ''' calls only process messages until mode 1 or 2 sets a state again.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_PAUSA
        LAYOUTFINALE
        WAITFINALE
        CHECKFILTER_PHASE
        CHECKFILTER_MSGBOX
        CHECKFILTER_MSGBOX_WAITUSER
        done
    End Enum
    Private Enum STSVALUE As Integer
        DATA_CHANGE_GAS = 0
        DATA_CHANGE_RECOVER_GAS_TIME
        DATA_TIME
    End Enum


    ''' <summary>
    ''' Builds the ten page controls: texts come from lng_Gets and positions from
    ''' app_LayoutAndSetCtl, while the buttons pass -1 for every coordinate and a BTNHORMAP slot
    ''' instead. All controls are then added to fMain hidden except the title, so the phase handlers
    ''' in the automa decide what shows.
    ''' </summary>
    Private Function CtlSetup() As Integer
        ' Passes the highest index, 9, since CTL.last is the count of controls.
        app_InitCtls(CInt(CTL.last) - 1)
        Dim i As Integer
        i = CInt(CTL.LBLTITLE)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Hose_Flush)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, _
               BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.LBLMSGVAL)
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 70, _
               BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.BTNESC)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, _
               BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        i = CInt(CTL.BTNOK)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, _
               BTNHORMAP.OK, CODCOLOR.BLACK, -1)
        'tempo
        i = CInt(CTL.LBLTIMEDES)
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 160, 110, -1, _
              BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.LBLTIME)
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 160, -1, -1, _
             BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.LBLTIMEUDM)
        gCtl.Ctl(i).Text = lng_Gets(IDS.min)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 167, -1, -1, _
             BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.LBLVAL)
        ' Placeholder shown until the first DATVALUECHANGED writes the charged value.
        gCtl.Ctl(i).Text = "..."
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, _
             BTNHORMAP.last, CODCOLOR.BLACK, -1)

        i = CInt(CTL.LBLVALDES)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, _
              BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CInt(CTL.LBLVALUDM)
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 147, -1, -1, _
             BTNHORMAP.last, CODCOLOR.BLACK, -1)

        ' Layout is suspended while the controls are added, and ResumeLayout(False) resumes it
        ' without forcing an immediate layout pass.
        fMain.SuspendLayout()
        For i = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
        fMain.ResumeLayout(False)
    End Function
    ' _____________________________________________________________________
    '
    ' wHoseFlush_Automa()
    '
    ' Funzione "automa":
    ' . chiamata ogni ciclo principale (vedi modApp.app_GO())
    ' . gestione degli input (tasti e messaggi delle precedenti funzioni)
    ' . gestione dello stato della macchina
    ' _____________________________________________________________________
    Dim blnViewSeparatorOn As Boolean = False

    ''' <summary>
    ''' Mode 1 restarts from init, mode 2 forces state intParam, mode 3 passes key index intParam,
    ''' and mode 4 passes message intParam with value intOption; any other mode just runs the
    ''' current state. Messages are handled before the state Select, so a state they set runs in
    ''' this same call.
    ''' </summary>
    Public Sub wHoseFlush_Automa(Optional ByVal intMode As Integer = 0, _
                            Optional ByVal intParam As Integer = -1, _
                            Optional ByVal intOption As Integer = -1)
        Dim pOld As PAG = PAG.init
        ' Kept across calls and reset to -2 in done, so a new run always counts as a state change.
        Static intStsOld As Integer = -2
        Dim intKey As Integer = -1
        ' Stays -1 unless mode 4 supplies a message.
        Dim curMsg As IOMSG = CType(-1, IOMSG)
        Dim iomsgval As Integer = -1, iomsgextra As Integer = -1
        ' Static so the phase started by the last FASE_START is still known when INTERVALTIME
        ' arrives in a later call.
        Static curPhase As FSID
        Static strImgSign As String = ""
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then ' EVENTI TASTIERA
            intKey = intParam
        End If
        If intMode = 4 Then
            curMsg = CType(intParam, IOMSG)
            iomsgval = intOption
        End If
        ' The debug labels show the three ADC readings on every call; a phase start replaces them
        ' with "...".
        fMain.lblDbg.Text = "Sep=" + Io_strConvert(ADCVAL.P2_SEPARATORE, -999999.0F, False)
        fMain.lblCount.Text = "Lp=" + Io_strConvert(ADCVAL.P1_LP, -999999.0F, False)
        fMain.lblDbg1.Text = "Pb=" + Io_strConvert(ADCVAL.P3_BOMBOLA, -999999.0F, False)

        'selezione finestra messaggi errori e/o warning
        'in base ad enumerazione in ingresso
        If curMsg = IOMSG._ERROR Or _
            curMsg = IOMSG._WARNING Or _
            curMsg = IOMSG.FASE_START Then

            ' The high 16 bits carry button flags and the low 16 bits carry the code: for
            ' &H00020007, iomsgextra becomes &H20000 and iomsgval becomes 7. &HFFFF0000 is the
            ' Integer -65536, so the And keeps only the high word.
            iomsgextra = iomsgval And &HFFFF0000
            iomsgval = iomsgval And &HFFFF
            ' A nonzero And result converts to True, so each button shows only when its flag is
            ' set in the high word.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = iomsgextra And BUTTONS.ESC
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = iomsgextra And BUTTONS.OK

        End If

        ' Each phase start closes any progress bar and clears the program-abort flag, storing the
        ' phase id in gblnAbortProcId until PROCEDURECOMPLETE replaces it.
        If curMsg = IOMSG.FASE_START Then

            curPhase = CType(iomsgval, FSID)
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            gblnAbortProcId = iomsgval
            gblnAbortProc = False
            Io_DebugString("       *app PHA: " & curPhase.ToString, False)

            ' Reads string 0 into gstrMsgFromDll and shows it on lblDbgString.
            Io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."
            ' Each case sets the picture sign, the title and the visible labels for its phase. The
            ' RECUPERO cases first hide every control, so buttons just shown from the flags are
            ' hidden again.
            Select Case curPhase
                Case FSID.HOSEFLUSH_FLUSHING_HOSES
                    strImgSign = "HO1"
                    app_PageSign(strImgSign)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Flushing_Hoses)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITPHASE
                ' Shows the time row; DATVALUECHANGED then writes minutes:seconds to LBLTIME from
                ' gauDat(0).
                Case FSID.HOSEFLUSH_FLUSHING_HOSES_TIME
                    strImgSign = "HO2"
                    app_PageSign(strImgSign)
                    intStsValue = STSVALUE.DATA_TIME
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    intSts = STS.WAITPHASE
                ' Only this phase enters CHECKFILTER_PHASE, where a following error or warning
                ' with code 1 opens the filter box.
                Case FSID.RECUPERO_CHKFILTER
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    strImgSign = "R01"
                    app_PageSign(strImgSign)
                    intSts = STS.CHECKFILTER_PHASE
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_filtri)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.RECUPERO_CHKPRESSURE
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    strImgSign = "R02"
                    app_PageSign(strImgSign)
                    intSts = STS.WAITPHASE
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case FSID.RECUPERO_CLEARING
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    strImgSign = "R03"
                    app_PageSign(strImgSign)
                    intSts = STS.WAITPHASE
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Autopulizia)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    strImgSign = "R04"
                    app_PageSign(strImgSign)
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Switches DATVALUECHANGED to writing minutes:seconds from gauDat(1) into LBLTIME.
                Case FSID.RECUPERO_VUOTO
                    strImgSign = "R05"
                    app_PageSign(strImgSign)

                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_FINAL_CLEARING
                    strImgSign = "R06"
                    app_PageSign(strImgSign)
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


            End Select
        End If

        ' The value is the total time. It is kept as text for the debug label and, outside the two
        ' flushing phases, becomes the progress bar's maximum.
        If curMsg = IOMSG.INTERVALTIME Then
            gstrTTime = CType(iomsgval, String)
            fMain.lblDbg2.Text = gstrTTime
            If Not (curPhase = FSID.HOSEFLUSH_FLUSHING_HOSES) And _
                      Not (curPhase = FSID.HOSEFLUSH_FLUSHING_HOSES_TIME) Then
                'hose flush usa solo tempo
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, iomsgval)
            End If


        End If

        ' Each one-second value moves the bar only while a bar is on screen.
        If curMsg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CType(iomsgval, String) & "/" & gstrTTime

                app_ProgressBar(True, PROGRESSTYP.VALUE, iomsgval, 100)
            End If
        End If


        ' The value is not masked here; intStsValue alone decides which field is read.
        If curMsg = IOMSG.DATVALUECHANGED Then
            Dim str As String
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_GAS
                    ' Stored in gsngRefrigeranteCaricato and formatted by app_ValVideo; a failure
                    ' to set the label is only logged.
                    gsngRefrigeranteCaricato = gauDat(0).s
                    str = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato, False, CType(-1, ADCVAL), 0)

                    Try
                        gCtl.Ctl(CTL.LBLVAL).ctl.Text = str
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()]", False)
                    End Try

                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    sng = gauDat(1).s

                    ' Splits seconds into minutes and seconds: sng = 125 gives i = 2 and 125 Mod
                    ' 60 = 5, shown as 2:05 through the d2 format. CType to Integer rounds, so
                    ' 125.7 shows as 2:06.
                    i = Math.Floor(sng / 60)

                    str = CType(i, String) & ":" & _
                    String.Format("{0,0:d2}", CType(sng Mod 60, Integer))

                    Try
                        gCtl.Ctl(CTL.LBLTIME).ctl.Text = str
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)", False)
                    End Try

                Case STSVALUE.DATA_TIME
                    sng = gauDat(0).s

                    i = Math.Floor(sng / 60)

                    str = CType(i, String) & ":" & _
                    String.Format("{0,0:d2}", CType(sng Mod 60, Integer))

                    Try
                        ' intOption holds the raw message value, so the label is written only when
                        ' that value is 0.
                        Select Case intOption
                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = str
                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wHoseFlush_Automa()](b)", False)
                    End Try
            End Select
        End If

        ' A value of 2 or more marks the end as an abort with that id, and it counts as a program
        ' abort only if the user has not already aborted. Any value moves to LAYOUTFINALE, which
        ' then runs later in this same call.
        If curMsg = IOMSG.PROCEDURECOMPLETE Then
            If iomsgval >= 2 Then
                gblnAbortProcId = iomsgval
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' Each warning or error opens a message box and waits in a user state; the buttons shown
        ' come from the high-word flags unless the case sets them itself.
        Select Case curMsg
            Case IOMSG._WARNING
                Select Case iomsgval
                    Case MSG.Connect_both_service_hoses
                        str = vbLf & lng_Gets(IDS.Connect_both_service_hoses)
                        str += vbLf & lng_Gets(IDS.to_storage_ports)
                        str += vbLf & lng_Gets(IDS.and_open_both_coupler_valves)
                        str += vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case MSG.No_Refrigerant_flow
                        str = lng_Gets(IDS.No_refrigerant_flow)
                        str += vbLf & lng_Gets(IDS.Controllare_collegamenti)
                        str += vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case MSG.Disconnect_both_service_hoses_from_storage_ports
                        str = vbLf & lng_Gets(IDS.Hose_Flush) & " OK"
                        str += vbLf & lng_Gets(IDS.Disconnect_both_service_hoses_from_storage_ports)
                        str += vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
                        str += vbLf
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER


                    ' A pause uses its own waiting state and clears the user-abort flag.
                    Case MSG.Pausa
                        str = vbLf & lng_Gets(IDS.Pausa_Hose_Flush)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITUSER_PAUSA
                        gblnAbortUser = False


                    Case MSG.Sostituire_filtro
                        str = lng_Gets(IDS.Sostituire_filtro) & "!"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER


                    Case MSG.Impianto_scarico
                        str = lng_Gets(IDS.Impianto_scarico) & vbLf & _
                              lng_Gets(IDS.Controllare_le_connessioni) & vbLf & _
                              lng_Gets(IDS.Recuperare_ugualmente) & "?"
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                        intSts = STS.WAITUSER

                    Case MSG.Connect_both_service_hoses_to_vehicle
                        str = vbLf & lng_Gets(IDS.Connect_both_service_hoses)
                        str += vbLf & lng_Gets(IDS.to_vehicle)
                        str += vbLf & lng_Gets(IDS.and_open_both_coupler_valves)
                        str += vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
                        str += vbLf
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    ' Unlike the other warnings, this case forces both buttons visible whatever
                    ' the flags say.
                    Case MSG.Controllo_olio
                        str = "" & lng_Gets(IDS.Controllo_olio_boccetto)
                        str += vbLf & lng_Gets(IDS.Olio_usato)
                        str += vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                        intSts = STS.WAITUSER

                End Select

            Case IOMSG._ERROR
                Select Case iomsgval
                    Case MSG.Error_cyl_max_weight
                        str = lng_Gets(IDS.Errore_Bombola_Piena)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case MSG.Sostituire_filtro
                        str = lng_Gets(IDS.Sostituire_filtro) & "!"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER


                End Select
        End Select
        ' Runs the state Select once, or again while a state sets blnRedo, so chains such as init,
        ' LAYOUT, STARTPROCEDURE finish in one call. The key is cleared after the first pass so
        ' that it is handled only once.
        Do While (True)
            Dim blnRedo As Boolean = False
            ' Lets pending form events run before each pass.
            Application.DoEvents()
            ' Check cambiamento di stato
            If intSts <> intStsOld Then
                intStsOld = intSts
            End If
            ' La macchina di stato
            ' lo stato rappresento il "predicato"
            ' se resta uguale per piu' cicli macchina
            ' significa che siamo ancora in attesa di qualche evento
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnRedo = True
                    bExitMsg = False
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False
                    blnRedo = True
                    intSts = STS.STARTPROCEDURE
                Case STS.STARTPROCEDURE
                    ' The state is set before the procedure starts; with no redo, RUNPROCEDURE
                    ' checks for PROCEDURESTART on a later call.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.HOSEFLUSH, 0)
                Case STS.RUNPROCEDURE
                    If (curMsg = IOMSG.PROCEDURESTART) Then
                        intSts = STS.WAITPHASE
                    End If

                ' Does nothing itself: messages handled above move the state out of here.
                Case STS.WAITPHASE

                Case STS.CHECKFILTER_PHASE
                    Select Case curMsg
                        Case IOMSG._ERROR
                            ' Code 1 is the filter-check result here. io_GetData fills
                            ' sngRefFiltered, and the redo shows the box in this same call.
                            If iomsgval = 1 Then
                                iomReplaceFilter = IOMSG._ERROR


                                io_GetData(TYPEDATA.INT, 3, sngRefFiltered, i)

                                blnRedo = True
                                intSts = STS.CHECKFILTER_MSGBOX
                            End If
                        Case IOMSG._WARNING
                            If iomsgval = 1 Then
                                iomReplaceFilter = IOMSG._WARNING


                                io_GetData(TYPEDATA.INT, 3, sngRefFiltered, i)

                                blnRedo = True
                                intSts = STS.CHECKFILTER_MSGBOX
                            End If
                    End Select

                ' An error makes the change required and uses an alarm box; a warning asks whether
                ' to change and uses an info box. Both texts begin with the amount and the
                ' DIMENSION.PESOK unit.
                Case STS.CHECKFILTER_MSGBOX
                    If iomReplaceFilter = IOMSG._ERROR Then
                        i = MSGBOXTYP.ALARM
                        str = CType(sngRefFiltered, String) & " " & app_GetsUdm(DIMENSION.PESOK) & " " & lng_Gets(IDS.Filtrato) & vbLf & _
                        lng_Gets(IDS.Cambio_filtro) & " " & lng_Gets(IDS.necessario)
                    Else
                        i = MSGBOXTYP.INFO
                        str = CType(sngRefFiltered, String) & " " & app_GetsUdm(DIMENSION.PESOK) & " " & lng_Gets(IDS.Filtrato) & vbLf & _
                               lng_Gets(IDS.Cambiare_il_filtro) & "?"
                    End If

                    app_MsgBox(True, i, str, -1, False, "")
                    intSts = STS.CHECKFILTER_MSGBOX_WAITUSER


                Case STS.CHECKFILTER_MSGBOX_WAITUSER
                    ' Keys count only for a visible control in range, so a hidden button cannot be
                    ' used.
                    If (intKey > -1 And intKey < CTL.last) Then
                        If gCtl.Ctl(intKey).ctl.Visible Then
                            If gblnMsgBoxView Then

                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case intKey
                                ' With an error, Esc also leaves the page; with a warning it only
                                ' reports 2 to the procedure, and the state stays here.
                                Case CTL.BTNESC ' tasto esc premuto (meno fili o in due su 2, o stop)
                                    If iomReplaceFilter = IOMSG._ERROR Then
                                        intSts = STS.done
                                        pOld = app_GotoPag(gPagp)
                                        blnRedo = True
                                    End If
                                    io_SetValue(IOTODLL.AD_USER, 2)

                                ' OK sets gblnChangeFilterRequest, goes back to gPagp and reports
                                ' 1. pOld is kept for app_StartPag in done.
                                Case CTL.BTNOK ' tasto ok premuto
                                    gblnChangeFilterRequest = True
                                    pOld = app_GotoPag(gPagp)
                                    intSts = STS.done
                                    blnRedo = True
                                    io_SetValue(IOTODLL.AD_USER, 1)

                            End Select
                        End If
                    End If
                Case STS.WAITUSER_PAUSA
                    If (intKey > -1 And intKey < CTL.last) Then
                        If gCtl.Ctl(intKey).ctl.Visible Then
                            If gblnMsgBoxView Then

                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            ' Any other visible control closes the box and returns to WAITPHASE
                            ' without reporting a value.
                            Select Case intKey
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser = True Then
                                        gblnAbortUser = False
                                    End If

                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)

                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' Same handling as WAITUSER_PAUSA: OK reports 1 and clears a pending user abort,
                ' Esc reports 2, and either returns to WAITPHASE.
                Case STS.WAITUSER
                    If (intKey > -1 And intKey < CTL.last) Then
                        If gCtl.Ctl(intKey).ctl.Visible Then
                            If gblnMsgBoxView Then

                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            Select Case intKey
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)

                                    If gblnAbortUser = True Then
                                        gblnAbortUser = False
                                    End If

                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)

                            End Select

                            intSts = STS.WAITPHASE

                        End If
                    End If
                ' Runs once. OK is always shown, and Esc is shown only when vehicle data is
                ' selected, since the abort text can then offer Esc = No for clearing it. No redo
                ' is set, so keys are handled from the next call.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    If (gblnDbAutoSelected Or gblnDbPersonalSelected) Then
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    End If


                    ' The abort text is chosen in order: a high-pressure abort first, then the
                    ' question about clearing vehicle data when a database entry is selected and
                    ' gblnAsanetProcedure is False, else only who aborted.
                    If (gblnAbortUser Or gblnAbortProc) Then
                        If gblnAbortProcId = MSG.Error_High_pressure Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                            lng_Gets(IDS.Errore_Alta_Pressione)

                        ElseIf (gblnDbAutoSelected Or gblnDbPersonalSelected) _
                        And (Not gblnAsanetProcedure) Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                  "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & _
                                  vbLf & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & _
                                  lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & _
                                  lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                            "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                        End If

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    End If


                ' Any visible key ends the page in the same way, whether it is OK or Esc.
                Case STS.WAITFINALE
                    If (intKey > -1 And intKey < CTL.last) Then
                        io_DebugString("       *app MSG: intKey -> " + intKey.ToString, False)
                        If gCtl.Ctl(intKey).ctl.Visible Then
                            If gblnMsgBoxView Then

                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            blnRedo = True
                            intSts = STS.done
                            pOld = app_GotoPag(gPagp)
                        End If
                    End If

                ' Tidies up: hides the debug labels, closes any box or bar, returns the procedure
                ' to idle, parks the state at -1 and starts page gPag with pOld. blnRedo False
                ' makes this the last pass.
                Case STS.done
                    blnRedo = False

                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False


                    If gblnMsgBoxView Then

                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    io_GoProcedure(IOPROC.IDLE, 0)
                    intSts = CType(-1, STS)

                    intStsOld = -2

                    app_StartPag(gPag, -1, pOld)


            End Select
            If blnRedo = False Then Exit Do
            intKey = -1
        Loop

    End Sub


End Module
