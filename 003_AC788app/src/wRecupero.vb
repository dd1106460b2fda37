' Drives the refrigerant recovery page as a state machine that the application calls over and over
' through wRecupero_Automa, each call carrying a mode: start, jump to a state, a key press, or a
' message from the IO procedure layer. CtlSetup builds the page's controls once, hidden, and the
' phase messages then show the ones each phase needs. Messages are handled in a fixed order: phase
' starts, timing, errors and warnings, then procedure completion. After that an inner loop runs
' the current state, and it runs again in the same call whenever a state asks for another pass.
' Module fields carry state between calls: the current and saved state, the filter request kind,
' and the recovered total. A call with INIT must come first; after the done state the page waits
' for a new INIT.
Option Strict Off
Option Explicit On
Imports System.Math
Imports System.Threading.Thread

''' <summary>
''' Module-level fields keep their values between calls, so the state machine resumes where the
''' previous call left it.
''' </summary>
Module wRecupero
    ' The warnings this page reads and the user's answers it sends (AD_USER_*) under these names.
    Private Enum ERRWARNMSG
        USER_OK = AD_USER_OK
        USER_ESCAPE = AD_USER_ESC
        USER_VACCUM = AD_USER_VUOTO
        ''' <summary>
        ''' ESAURIMENTO_DB and PAUSA_RECUPERO are compared with the low 16 bits of a warning value,
        ''' after the flag bits have been masked off.
        ''' </summary>
        ESAURIMENTO_DB = EWID.DRAINOIL_OUTOIL
        PAUSA_RECUPERO = EWID.PAUSE
    End Enum

    ''' <summary>
    ''' Reset to 0 when each run starts, then updated from gauDat(0).s on DATVALUECHANGED during the
    ''' recovery, vacuum and final clearing phases.
    ''' </summary>
    Public gsngRefrigeranteRecuperato As Single = 0

    ''' <summary>
    ''' Set by INIT, by GOTOSTS, by each FASE_START message and by the state handlers. It becomes -1
    ''' after done, which matches no state case until the next INIT.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Holds the phase to return to after a pause warning is answered. Because STS.init is 0, a
    ''' value above 0 means a phase has been saved.
    ''' </summary>
    Private intOldSts As STS

    Private sngRecuperabile As Single
    Private sngDaRecuperare As Single
    ''' <summary>
    ''' Records whether the filter request came as an error or as a warning. This picks the dialog
    ''' type and decides whether Esc leaves the page.
    ''' </summary>
    Private iomReplaceFilter As IOMSG
    ''' <summary>
    ''' Filled by Io_GetData(TYPEDATA.VF, 3, ...) and printed at the start of the filter dialog
    ''' text.
    ''' </summary>
    Private sngRefFiltered As Single
    Dim sng As Single
    Dim sng1 As Single
    ''' <summary>
    ''' Shared scratch text for message boxes and for the page sign of an unknown phase.
    ''' </summary>
    Dim str As String

    ''' <summary>
    ''' Chooses the second argument, 1 or 0, that STARTPROCEDURE passes to Io_GoProcedure.
    ''' </summary>
    Dim blnModeRecupero As Boolean

    ''' <summary>
    ''' Indexes into gCtl.Ctl. Because last follows the final control, it equals the control count
    ''' (11), so loops run from 0 to last - 1.
    ''' </summary>
    Private Enum CTL As Integer
        LBLRF = 0               '0
        LBLRFDES                '1
        LBLRFUDM                '2
        LBLOLIO                 '3
        LBLOLIOUDM              '4
        LBLTIMEDES              '5
        LBLMSG0                 '6
        LBLMSG1                 '7
        BTNESC                  '8
        BTNOK                   '9
        BTVACUUM                '10
        last
    End Enum

    ''' <summary>
    ''' Sets up text and position for every control on the page, adds them to the form hidden, and
    ''' adds the logo when gblnPelveBexProcedurePDF is set.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim lblH As Integer

        ' The highest control index is passed, which is 10 here.
        app_InitCtls(CTL.last - 1)

        ' Each block sets the control text first, then places it with a layout type and position
        ' arguments through app_LayoutAndSetCtl.
        i = CTL.LBLMSG0
        gCtl.Ctl(i).Text = lng_Gets(IDS.Quantita_max_recuperabile)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42)

        i = CTL.LBLOLIO
        gCtl.Ctl(i).Text = "..."
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 170, 70)

        i = CTL.LBLOLIOUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 77)

        i = CTL.LBLTIMEDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 90, 140, 110)

        i = CTL.LBLMSG1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Collegare_i_tubi_alla_bombola_e_inserire_il_valore_da_recuperare)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 110, -1, 48)

        i = CTL.LBLRF
        ' Starts empty. It later shows the recovered weight during recovery and final clearing,
        ' and the elapsed time in the vacuum phase.
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 40, 140)

        i = CTL.LBLRFUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 140, 147)

        i = CTL.LBLRFDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.recuperato)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 180, 140, 110)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        ' Buttons are placed by a slot in the horizontal button map, so the position arguments are
        ' left out.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' //----------------- seconda cella
        i = CTL.BTVACUUM
        gCtl.Ctl(i).Text = lng_Gets(IDS.Vuoto)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H1)

        ' Layout is suspended while the controls are added. Each one is added hidden, and later
        ' phase handling shows only the controls it needs.
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' The logo is not part of gCtl, so it is added already visible and the show and hide code
        ' below never touches it.
        If gblnPelveBexProcedurePDF = True Then
            Dim p As New PictureBox
            p.Width = 24
            p.Height = 24
            p.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            p.Left = 30
            p.Top = 10
            p.SizeMode = PictureBoxSizeMode.StretchImage
            p.Visible = True
            fMain.Controls.Add(p)
        End If


        ' Passing False resumes layout without forcing an immediate layout pass.
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' init must stay 0, because the restore test in ERRORS_MSGBOX_WAITUSER treats any value above
    ''' 0 as a saved phase.
    ''' </summary>
    Private Enum STS As Integer
        init = 0

        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE

        CHECKFILTER_PHASE
        CHECKFILTER_MSGBOX
        CHECKFILTER_MSGBOX_WAITUSER

        CHECKPRESSIONI_PHASE
        CHECKPRESSIONI_MSGBOX_WAITUSER

        CLEARING_PHASE
        RECOVERY_PHASE
        VUOTO_PHASE
        PULIZIA_FINALE_PHASE

        RUN_AIRPURGE

        ERRORS_MSGBOX_WAITUSER

        LAYOUTFINALE
        WAITFINALE
        done
    End Enum


    ''' <summary>
    ''' intMode decides how intParam and intOption are read: INIT resets the state, GOTOSTS jumps to
    ''' state intParam, KEYPC passes the index of the pressed control, and IOMESSAGE passes a
    ''' message id in intParam and its value in intOption.
    ''' </summary>
    Public Sub wRecupero_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Remembers the last state that was logged, so each state change is written to the debug
        ' log only once. -2 differs from every state and from the -1 set by done.
        Static io As Integer = -2

        Dim blnInterno As Boolean
        ' The page chosen here is handed to app_StartPag when the done state runs.
        Dim pagp As PAG = PAG.init
        Dim intKeyPc As Integer = -1
        ' -1 means the call carries no message. The same holds for intKeyPc and val.
        Dim msg As IOMSG = -1
        Dim val As Integer = -1
        Dim valOption As Integer = -1

        Dim i As Integer
        Dim s() As String
        Dim s0 As String
        Dim f As Single

        If intMode = AUTOMA.INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA.GOTOSTS Then
            intSts = intParam
        End If
        If intMode = AUTOMA.KEYPC Then
            intKeyPc = intParam
        End If
        If intMode = AUTOMA.IOMESSAGE Then
            ' Messages are dropped before the page is laid out and while the final answer is
            ' awaited, so in WAITFINALE only key presses act.
            If intSts = STS.init Or intSts = STS.WAITFINALE Then Exit Sub
            msg = intParam
            val = intOption
        End If

        ' Each call refreshes the three debug labels from their ADC channels, whatever the mode.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)

        If msg > -1 Then
            ' Every message except the one-second tick is written to the debug log.
            If msg <> IOMSG.ORARIO1SEC Then Io_DebugString("     !app MSG: " & msg.ToString())
        End If

        ' val carries the phase id. The handler closes any progress bar and clears the debug
        ' labels, then sets the page sign, state and visible controls for that phase.
        If msg = IOMSG.FASE_START Then
            Dim fase As FSID = val
            If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP, , 100)
            Io_DebugString("       *app PHA: " & fase.ToString())
            Io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = "..."
            fMain.lblCount.Text = "..."
            fMain.lblDbg1.Text = "..."
            fMain.lblDbg2.Text = "..."
            Select Case fase
                Case FSID.RECUPERO_CHKFILTER
                    app_PageSign("R01")
                    intSts = STS.CHECKFILTER_PHASE
                Case FSID.RECUPERO_CHKPRESSURE
                    app_PageSign("R02")
                    intSts = STS.CHECKPRESSIONI_PHASE
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

                Case FSID.RECUPERO_CLEARING
                    app_PageSign("R03")
                    intSts = STS.CLEARING_PHASE
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Autopulizia)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    If gblnMsgBoxView Then app_MsgBox(False)
                    ' Ok and Esc stay hidden while the clearing phase runs.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False '//----- solo per provare!
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False '//----- solo per provare!

                Case FSID.RECUPERO
                    app_PageSign("R04")
                    intSts = STS.RECOVERY_PHASE
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = True
                    If gblnMsgBoxView Then app_MsgBox(False)
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False '//----- solo per provare!
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False '//----- solo per provare!

                Case FSID.RECUPERO_VUOTO
                    app_PageSign("R05")
                    intSts = STS.VUOTO_PHASE
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                Case FSID.RECUPERO_FINAL_CLEARING
                    app_PageSign("R06")
                    intSts = STS.PULIZIA_FINALE_PHASE
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Pulizia)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRF).ctl.Text = "..."
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                ' Sets the vacuum request flag and moves straight to done. The state loop below
                ' then runs done in this same call and hands pagp to app_StartPag.
                Case FSID.RECUPERO_CALL_VACUUM
                    gblnRequestVacumm = True
                    intSts = STS.done
                    pagp = app_GotoPag(gPagp)
                    blnInterno = True

                Case Else
                    ' An unknown phase is signed "?" followed by its number padded to three
                    ' characters with '?'. For example, phase 7 gives "?7??".
                    str = "?" & CStr(CInt(fase)).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = fase.ToString()
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

            End Select

        End If

        ' val is the total time for the phase. It is kept in gstrTTime for the per-second display
        ' and used to set up the progress bar.
        If msg = IOMSG.INTERVALTIME Then
            gstrTTime = val
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, , val)
        End If

        If msg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView = True Then
                ' Shows elapsed over total, for example "30/120". This only happens while the
                ' progress bar is on screen.
                fMain.lblDbg2.Text = val & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, val, 100)
            End If
        End If

        Dim hh As Integer
        Dim M As Integer
        ' Errors and warnings pack button flags in the high 16 bits and the code in the low 16.
        ' For example, &H30005 gives M = &H30000 and val = 5, and both Esc (&H20000) and Ok
        ' (&H10000) are shown.
        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Then
            M = val And &HFFFF0000
            val = val And &HFFFF&
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (M And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (M And &H10000) <> 0
        End If

        ' This handling runs in any state before the state loop. It can therefore replace the
        ' current phase state, and the loop acts on the new state in this same call.
        Select Case msg
            Case IOMSG._ERROR
                Select Case val
                    ' Only a full cylinder is handled here. Other error codes are left to the
                    ' state handlers, such as the filter check.
                    Case ERRORS.ERROR_RFFULL

                        str = lng_Gets(IDS.Errore_Bombola_Piena)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                End Select

            Case IOMSG._WARNING
                Select Case val

                    Case ERRWARNMSG.PAUSA_RECUPERO
                        str = lng_Gets(IDS.Pausa_Recupero)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        ' The current phase is saved so that answering the pause returns to it
                        ' instead of to WAITPHASE.
                        intOldSts = intSts
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case ERRWARNMSG.ESAURIMENTO_DB

                        ' Builds a three-line message by joining the texts, each line ended with a
                        ' line feed except the last. Both buttons are then forced visible whatever
                        ' the flag bits said.
                        s = New String() {
                          lng_Gets(IDS.Controllo_olio_boccetto) & vbLf,
                          lng_Gets(IDS.Olio_usato) & vbLf,
                          lng_Gets(IDS.Premere_OK_per_continuare)
                          }
                        str = String.Concat(s)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)

                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                        ' No phase is saved here, so after the answer the page waits in WAITPHASE
                        ' for the next phase start.
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                End Select

        End Select


        ' val is the end code. Abort codes are recorded, and gblnAbortProc is set only when the
        ' user did not abort. Every completion leads to the final layout.
        If msg = IOMSG.PROCEDURECOMPLETE Then
            If val = ERRORS.ERROR_ABORT_USER Or val = ERRORS.ERROR_ABORT_ASANET Then
                gblnAbortProcId = val
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            ' A refrigerant loss ending flags a vacuum request for the next page.
            If val = ERRORS.ERROR_RFLOSS Then gblnRequestVacuumFromAbortRecovery = True 'per richiedere vuoto ma senza valore dei vuoto

            intSts = STS.LAYOUTFINALE
        End If

        ' Each pass runs one state. A state that sets blnInterno asks for another pass in the same
        ' call. For example, an INIT call runs init, then LAYOUT, then STARTPROCEDURE, and returns
        ' after the procedure is started. msg and val keep their values across passes.
        Do
            blnInterno = False
            ' Lets the form process pending events between passes.
            Application.DoEvents()
            If intSts <> io Then
                io = intSts
                Io_DebugString("   #app STS: " & intSts.ToString())
            End If

            Select Case intSts

                Case STS.init
                    ' Called on the main form before the layout state builds this page's controls.
                    app_TogliControlli(fMain)
                    blnInterno = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE

                Case STS.STARTPROCEDURE
                    ' Totals and request flags are cleared at the start of each run so that values
                    ' from an earlier run do not carry over.
                    gsngRefrigeranteRecuperato = 0
                    wScaricoOlio.gsngOlioRecuperato = 0
                    gblnChangeFilterRequest = False
                    gblnRequestVacuumFromAbortRecovery = False
                    intSts = STS.RUNPROCEDURE
                    blnModeRecupero = False 'solo controlli unità - motori - no recupero
                    ' The flag is cleared just before this test, so Io_GoProcedure receives 0
                    ' here.
                    If blnModeRecupero = True Then
                        Io_GoProcedure(IOPROC.RECUPERO, 1)
                    Else
                        Io_GoProcedure(IOPROC.RECUPERO, 0)
                    End If

                Case STS.RUNPROCEDURE
                    ' Waits for the procedure's start acknowledgement. Phases then arrive as
                    ' FASE_START messages, which set the state directly.
                    If msg = IOMSG.PROCEDURESTART Then intSts = STS.WAITPHASE

                ' Idle. The next state comes from the message handling above this loop.
                Case STS.WAITPHASE

                ' No code in this module sets this state, so only GOTOSTS reaches it. It leaves
                ' for the AIR page.
                Case STS.RUN_AIRPURGE '//------------ 1.5.5
                    intSts = STS.done
                    pagp = app_GotoPag(PAG.AIR)

                Case STS.CHECKFILTER_PHASE
                    Select Case msg
                        Case IOMSG._ERROR
                            If val = 1 Then 'filtro  da cambiare
                                iomReplaceFilter = IOMSG._ERROR
                                ' Reads the filtered quantity for the dialog, then runs the dialog
                                ' state in this same call.
                                Io_GetData(TYPEDATA.VF, 3, sngRefFiltered, i)
                                blnInterno = True
                                intSts = STS.CHECKFILTER_MSGBOX
                            End If

                        Case IOMSG._WARNING
                            If val = 1 Then 'filtro  da cambiare
                                iomReplaceFilter = IOMSG._WARNING
                                Io_GetData(TYPEDATA.VF, 3, sngRefFiltered, i)
                                blnInterno = True
                                intSts = STS.CHECKFILTER_MSGBOX
                            End If

                            ' Code 54 is handled like the generic pause warning: it shows the same
                            ' pause text and saves the phase to return to.
                            If val = 54 Then
                                str = lng_Gets(IDS.Pausa_Recupero)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intOldSts = intSts
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If

                    End Select

                ' An error shows a confirmation box saying a filter change is needed. A warning
                ' shows a notice asking whether to change it. The first line is the filtered
                ' amount, for example "12.5 <unit> ..." built with CStr.
                Case STS.CHECKFILTER_MSGBOX
                    If iomReplaceFilter = IOMSG._ERROR Then
                        i = MSGBOXTYP.CONFERMA
                        s = New String() {
                        CStr(sngRefFiltered) & " " & app_GetsUdm(DIMENSION.PESOK) & " " & lng_Gets(IDS.Filtrato) & vbLf,
                        lng_Gets(IDS.Cambio_filtro) & " " & lng_Gets(IDS.necessario)
                        }
                        str = String.Concat(s)

                    Else
                        i = MSGBOXTYP.AVVISO
                        s = New String() {
                          CStr(sngRefFiltered) & " " & app_GetsUdm(DIMENSION.PESOK) & " " & lng_Gets(IDS.Filtrato) & vbLf,
                          lng_Gets(IDS.Cambiare_il_filtro) & "?"
                          }
                        str = String.Concat(s)
                    End If

                    app_MsgBox(True, i, str)
                    intSts = STS.CHECKFILTER_MSGBOX_WAITUSER


                Case STS.CHECKFILTER_MSGBOX_WAITUSER
                    ' A key counts only if it indexes a control of this page and that control is
                    ' visible. This guards the array access and ignores hidden buttons.
                    If intKeyPc > -1 And intKeyPc < CTL.last Then
                        If gCtl.Ctl(intKeyPc).ctl.Visible = True Then

                            If gblnMsgBoxView Then app_MsgBox(False)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intKeyPc
                                Case CTL.BTNESC
                                    ' Esc leaves the page only for a filter error. For a warning,
                                    ' the state stays here and only the escape answer is sent.
                                    If iomReplaceFilter = IOMSG._ERROR Then
                                        intSts = STS.done
                                        pagp = app_GotoPag(gPagp)
                                        blnInterno = True
                                    End If

                                    Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_ESCAPE)
                                Case CTL.BTNOK
                                    ' Ok sets the filter change request and leaves the page,
                                    ' whether the request came as an error or a warning.
                                    gblnChangeFilterRequest = True 'solo se da warning richiesta di cambiare!
                                    pagp = app_GotoPag(gPagp)
                                    intSts = STS.done
                                    blnInterno = True
                                    Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_OK)
                            End Select
                        End If
                    End If

                Case STS.CHECKPRESSIONI_PHASE
                    Select Case msg
                        Case IOMSG._WARNING

                            ' Code 2 asks whether to recover anyway after the connection text, and
                            ' waits for the user's answer.
                            If val = 2 Then
                                s = New String() {
                                lng_Gets(IDS.Impianto_scarico) & vbLf,
                                lng_Gets(IDS.Controllare_le_connessioni) & vbLf,
                                lng_Gets(IDS.Recuperare_ugualmente) & "?"
                                }
                                str = String.Concat(s)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If

                            If val = 54 Then
                                str = lng_Gets(IDS.Pausa_Recupero)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intOldSts = intSts
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If

                    End Select

                Case STS.ERRORS_MSGBOX_WAITUSER
                    ' Key code 113 is remapped to the vacuum button index. That button must still
                    ' be visible for the key to count.
                    If intKeyPc = 113 Then intKeyPc = CTL.BTVACUUM '//-----------DEBUG
                    If intKeyPc > -1 And intKeyPc < CTL.last Then
                        If gCtl.Ctl(intKeyPc).ctl.Visible = True Then

                            If gblnMsgBoxView Then app_MsgBox(False)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            gCtl.Ctl(CTL.BTVACUUM).ctl.Visible = False

                            ' Each answer returns to WAITPHASE and sends the matching user code to
                            ' the procedure.
                            Select Case intKeyPc
                                Case CTL.BTNESC
                                    intSts = STS.WAITPHASE
                                    Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_ESCAPE)

                                Case CTL.BTNOK
                                    intSts = STS.WAITPHASE
                                    Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_OK)

                                Case CTL.BTVACUUM
                                    intSts = STS.WAITPHASE
                                    Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_VACCUM)

                            End Select

                            ' After a pause, the saved phase replaces WAITPHASE. The saved value
                            ' is then cleared and gblnAbortUser is reset.
                            If intOldSts > 0 Then
                                intSts = intOldSts
                                intOldSts = STS.init
                                gblnAbortUser = False
                            End If
                        End If
                    End If

                ' Nothing to do here; the page waits for the next phase start.
                Case STS.CLEARING_PHASE

                Case STS.RECOVERY_PHASE
                    If msg > -1 Then
                        Select Case msg
                            ' Here intOption selects the data channel. The total is taken from
                            ' channel 0 on every change, and only channel 0 writes the label.
                            ' Errors are logged and ignored.
                            Case IOMSG.DATVALUECHANGED
                                gsngRefrigeranteRecuperato = gauDat(0).s
                                s0 = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato, False)
                                Try
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = s0
                                    End Select
                                Catch ex As Exception
                                    Io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](a)")
                                End Try
                        End Select
                    End If

                Case STS.VUOTO_PHASE
                    ' Esc only sends the escape answer, and the state stays the same. This state
                    ' checks neither the key's range nor whether the button is visible.
                    If intKeyPc > -1 Then
                        Select Case intKeyPc
                            Case CTL.BTNESC

                                Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_ESCAPE)
                        End Select
                    End If

                    If msg > -1 Then
                        Select Case msg
                            Case IOMSG.DATVALUECHANGED
                                Try
                                    Select Case intOption
                                        Case 0
                                            ' Channel 0 updates the total but does not write the
                                            ' label in this phase.
                                            gsngRefrigeranteRecuperato = gauDat(0).s
                                            s0 = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato, False)
                                        Case 1
                                            ' Channel 1 is elapsed seconds, shown as minutes and
                                            ' two-digit seconds. For example, 125 gives
                                            ' Floor(125/60) = 2 and 125 Mod 60 = 5, so the label
                                            ' reads "2:05".
                                            f = gauDat(1).s
                                            i = Floor(f / 60)
                                            s0 = i & ":" & String.Format("{0,0:d2}", CInt(f Mod 60))
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = s0
                                    End Select
                                Catch ex As Exception
                                    Io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](b)")
                                End Try
                        End Select
                    End If

                Case STS.PULIZIA_FINALE_PHASE
                    ' As in the vacuum phase, Esc sends the escape answer without changing state.
                    If intKeyPc > -1 Then
                        Select Case intKeyPc
                            Case CTL.BTNESC

                                Io_SetValue(IOTODLL.AD_USER, ERRWARNMSG.USER_ESCAPE)
                        End Select
                    End If

                    If msg > -1 Then
                        Select Case msg
                            Case IOMSG.DATVALUECHANGED
                                ' Same update as the recovery phase: the total is taken from
                                ' channel 0, and only option 0 writes the label.
                                gsngRefrigeranteRecuperato = gauDat(0).s
                                s0 = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato, False)
                                Try
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = s0
                                    End Select
                                Catch ex As Exception
                                    Io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](c)")
                                End Try
                        End Select
                    End If

                Case STS.LAYOUTFINALE

                    ' Ok is offered only when gblnDbAutoSelected or gblnDbPersonalSelected is set.
                    ' Esc is always offered.
                    intSts = STS.WAITFINALE

                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    End If
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    ' For an abort with the ASANET id, a high pressure alarm is shown. Otherwise,
                    ' when a selection is active outside an ASANET procedure, the message says who
                    ' aborted and asks whether to clear the data (Esc = No, Ok = Yes). In every
                    ' other case it only says who aborted. A normal end goes straight to done.
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortProcId = ERRORS.ERROR_ABORT_ASANET Then
                            str = lng_Gets(IDS.Recupero_annullato) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        Else
                            If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                                str = lng_Gets(IDS.Recupero_annullato) & vbLf &
                                      "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")" & vbLf &
                                      lng_Gets(IDS.Cancellare_dati_veicolo) &
                                      "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                            Else
                                str = lng_Gets(IDS.Recupero_annullato) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                            End If
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        End If
                    Else
                        blnInterno = True
                        intSts = STS.done
                        pagp = app_GotoPag(gPagp)
                    End If

                Case STS.WAITFINALE
                    ' Any visible button closes the final message. Ok clears both selection flags
                    ' only in the case where the question was asked; Esc keeps them.
                    If intKeyPc > -1 And intKeyPc < CTL.last Then
                        If gCtl.Ctl(intKeyPc).ctl.Visible = True Then

                            If gblnMsgBoxView Then app_MsgBox(False)
                            If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure And gblnAbortProcId <> ERRORS.ERROR_ABORT_ASANET Then
                                Select Case intKeyPc
                                    Case CTL.BTNOK
                                        gblnDbAutoSelected = False
                                        gblnDbPersonalSelected = False

                                End Select
                            End If

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            blnInterno = True
                            intSts = STS.done
                            pagp = app_GotoPag(gPagp)

                        End If
                    End If

                Case STS.done
                    If blnInterno Then Io_DebugString("Aiuto: blnInterno settato!!")
                    blnInterno = False

                    ' Hides the debug labels, message box, buttons and progress bar, and returns
                    ' the IO layer to IDLE. It then sets intSts to -1 so no state runs until the
                    ' next INIT, resets io so that state is logged again, and starts the chosen
                    ' page.
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False)
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP, , 100)
                    Io_GoProcedure(IOPROC.IDLE)
                    intSts = -1
                    io = -2
                    app_StartPag(gPag, , pagp)

            End Select
            ' The loop stops unless the state just run asked for another pass.
            If blnInterno = False Then Exit Do

            ' The key is cleared so that a later pass in the same call does not act on the same
            ' press again.
            intKeyPc = -1

        Loop

    End Sub

End Module
