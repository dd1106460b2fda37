' Runs the vacuum-oil-change screen as a state machine that is re-entered once per event. Mode 1
' resets it, mode 2 forces a state, mode 3 passes the index of a clicked control, and mode 4
' passes a library message with its data in intOption. Each call first applies the message and
' then runs the state loop until a state stops asking to loop. Startup builds the controls and
' starts the CHANGEVACUUMOIL procedure in the library. After that it follows the phase messages
' and sends the user's OK or ESC back; on completion it shows the result, returns the library to
' IDLE and switches page.
Imports AC788app.modApp
Imports AC788app.modAppLayout
Imports AC788app.modIo

Module wChangeVacuumOil
   ' The user's answers sent to the library (AD_USER_*).
   Private Enum IOUSERCMD
       OK = AD_USER_OK
       ESC = AD_USER_ESC
   End Enum


   ''' <summary>
   ''' Current state, kept between calls; done sets it to -1, so later calls match no state until
   ''' mode 1 or 2 sets one.
   ''' </summary>
   Private intSts As STS
   Private str As String
   ''' <summary>
   ''' i and sng are scratch values for formatting the running-time label.
   ''' </summary>
   Private i As Integer
   Private sngLimRef As Single
   Private sng As Single

   ''' <summary>
   ''' Indices into gCtl.Ctl; last is a count rather than a control, so loops run from 0 to last -
   ''' 1.
   ''' </summary>
   Private Enum CTL As Integer
      LBLTITLE
      LBLMSGVAL
      LBLTIME
      BTNESC
      BTNOK
      last
   End Enum
   Private Enum STS As Integer
      init = 0
      LAYOUT
      STARTPROCEDURE
      RUNPROCEDURE
      WAITPHASE
      WAITUSER
      WAITUSER_TOGGLE
      CHANGEVACUUMOIL_START
      LAYOUTFINALE
      WAITFINALE
      done
   End Enum
   ''' <summary>
   ''' Lays out every control and adds it to fMain hidden, then shows only the title; phase messages
   ''' reveal the rest. Layout is suspended while adding so the form relayouts once.
   ''' </summary>
   Private Function CtlSetup() As Integer
      app_InitCtls(CTL.last - 1)
      Dim idx As Integer
      idx = CTL.LBLTITLE
      gCtl.Ctl(idx).Text = lng_Gets(IDS.Cambio_olio)
      app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.black, -1)
      idx = CTL.LBLMSGVAL
      gCtl.Ctl(idx).Text = ""
      app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.MSG, 10, 80, -1, -1, BTNHORMAP.last, CODCOLOR.black, -1)
      idx = CTL.LBLTIME
      gCtl.Ctl(idx).Text = ""
      app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last, CODCOLOR.black, -1)
      idx = CTL.BTNESC
      gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
      app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.esc, CODCOLOR.black, -1)
      idx = CTL.BTNOK
      gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
      app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ok, CODCOLOR.black, -1)
      fMain.SuspendLayout()
      For idx = 0 To CTL.last - 1
         gCtl.Ctl(idx).ctl.Visible = False
         fMain.Controls.Add(gCtl.Ctl(idx).ctl)
      Next
      gCtl.Ctl(0).ctl.Visible = True
      fMain.ResumeLayout(False)
   End Function
   ''' <summary>
   ''' True only while the oil-life question awaits an answer; an ESC at that point is recorded as a
   ''' user abort. It is cleared by OK, by ESC and by LAYOUT.
   ''' </summary>
   Private fPrcStsChangeoil As Boolean = False
   Public Sub wChangeVacuumOil_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
      Static intLastSts As Integer = -2
      Dim pag As PAG = PAG.init
      Dim intIdx As Integer = -1
      Dim im As IOMSG = -1
      Dim intData01 As Integer = -1
      Dim intData02 As Integer = -1
      Dim myFSID As FSID
      Dim wOraDay As Single
      Dim intVal As Integer
      If intMode = 1 Then
         intSts = STS.init
      End If
      If intMode = 2 Then
         intSts = intParam
      End If
      If intMode = 3 Then
         intIdx = intParam
      End If
      If intMode = 4 Then
         im = intParam
         intData01 = intOption
      End If

      ' These three ADC readings are refreshed on every call, whatever the mode.
      fMain.lblDbg.Text = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
      fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP, -999999, False)
      fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)
      If (im > -1 AndAlso im <> IOMSG.ORARIO1SEC) Then
      End If

      ' Phase data packs button flags in the upper 16 bits and the phase id in the lower 16. For
      ' example, &H30004 shows both buttons (&H20000 ESC, &H10000 OK) with id 4.
      If im = IOMSG.FASE_START Then
         intData02 = intData01 And &HFFFF0000
         intData01 = intData01 And &HFFFF
         gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intData02 And &H20000) <> 0
         gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intData02 And &H10000) <> 0
      End If
      If im = IOMSG.FASE_START Then
         myFSID = intData01
         ' Closes any progress bar left from the previous phase.
         If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

         io_DebugString("       *app PHA: " & myFSID.ToString, False)
         ' Fetches the library's text for the debug label; the value labels show "..." until the
         ' next call refreshes them.
         io_GetString(0, gstrMsgFromDll)
         fMain.lblDbgString.Text = gstrMsgFromDll
         fMain.lblDbg.Text = "..."
         fMain.lblCount.Text = "..."
         fMain.lblDbg1.Text = "..." : fMain.lblDbg2.Text = "..."

         Select Case myFSID
            Case FSID.CHANGEVACUUMOIL_TIME
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False
               gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
               ' wOraDay is split with \ and Mod by 60; for example, 125 gives 2 hours and 5 min.
               io_GetData(TYPEDATA.i, 2, wOraDay, intVal)
               str = lng_Gets(IDS.Tempo_di_vita_olio) & vbLf & (wOraDay \ 60) & " " & lng_Gets(IDS.ore) & " " & CInt(wOraDay Mod 60) & " " & lng_Gets(IDS.min) & vbLf & lng_Gets(IDS.Sostituire_l_olio) & "?" & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
               app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
               ' Marks this prompt as the one where ESC means abort.
               fPrcStsChangeoil = True
               intSts = STS.WAITUSER
            Case FSID.CHANGEVACUUMOIL_START
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Attendere)
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
               gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
               gCtl.Ctl(CTL.LBLTIME).ctl.Text = "..."
               ' Shows the time label, which DATVALUECHANGED updates while in this state.
               intSts = STS.CHANGEVACUUMOIL_START
            ' The state does not change here, so the screen keeps waiting for the next phase.
            Case FSID.CHANGEVACUUMOIL_CLEARING
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia_unita) & vbLf & lng_Gets(IDS.Attendere) & "..."
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Height = 80
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
               gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
            Case FSID.CHANGEVACUUMOIL_DRAIN
               ' The amount of new oil comes from gauDat(1) and is shown in capacity units.
               Dim wPump As Single = gauDat(1).s
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Togliere_dalla_pompa_l_olio_usato) & vbCrLf & lng_Gets(IDS.al_termine_aggiungere_circa) & " " & app_ValVideo(DIMENSION.CAPACITA, wPump, False, -1, 0) & app_GetsUdm(DIMENSION.CAPACITA) & " " & lng_Gets(IDS.di_olio_nuovo) & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
               gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
               intSts = STS.WAITUSER
            Case FSID.CHANGEVACUUMOIL_FILLPUMP
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Aggiungere_olio_nella_pompa_fino_al_livello_corretto) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
               gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
               gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
               intSts = STS.WAITUSER
            Case Else
         End Select
      End If

      ' The total is kept in gstrTTime for the "elapsed/total" debug text and is used as the
      ' progress bar maximum.
      If im = IOMSG.INTERVALTIME Then
         gstrTTime = CInt(intData01)
         fMain.lblDbg2.Text = gstrTTime
         app_ProgressBar(True, PROGRESSTYP.SETUP, 0, CInt(intData01))
      End If
      ' Ticks are only drawn while the progress bar is shown.
      If im = IOMSG.ORARIO1SEC Then
         If gblnPrgBarView Then
            fMain.lblDbg2.Text = CInt(intData01) & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, CInt(intData01), 100)
         End If
      End If
      If im = IOMSG.DATVALUECHANGED Then
      End If
      If im = IOMSG.PROCEDURECOMPLETE Then
         ' In this single-line If, both assignments belong to the inner If. Codes 2 and 3 become a
         ' program abort only when the user has not already aborted, so a user abort wins in the
         ' final message.
         If intData01 = 2 Or intData01 = 3 Then If gblnAbortUser = False Then gblnAbortProc = True : gblnAbortProcId = intData01
         intSts = STS.LAYOUTFINALE
      End If
      ' Uses the same flag packing as phase start.
      If im = IOMSG._ERROR Or im = IOMSG._WARNING Then
         intData02 = intData01 And &HFFFF0000
         intData01 = intData01 And &HFFFF
         gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intData02 And &H20000) <> 0
         gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intData02 And &H10000) <> 0
      End If

      Select Case im
         Case IOMSG._ERROR
         Case IOMSG._ERROR_HISTORY
         Case IOMSG._WARNING
         Case Else
      End Select

      ' Each pass runs one state. A state that sets fLoop runs the next state at once; otherwise
      ' the call returns and waits for the next event. intIdx is reset after the first pass, so a
      ' click is consumed only once.
      Do
         Dim fLoop As Boolean = False
         Application.DoEvents()
         If intSts <> intLastSts Then
            intLastSts = intSts
         End If
         Select Case intSts
            Case STS.init
               app_TogliControlli(fMain, False)
               fLoop = True
               intSts = STS.LAYOUT
               '---------------------------------------------------------------------------
            Case STS.LAYOUT
               CtlSetup()
               fPrcStsChangeoil = False
               gblnOnChangePag = False : fLoop = True : intSts = STS.STARTPROCEDURE
               '---------------------------------------------------------------------------
            Case STS.STARTPROCEDURE
               ' The state is advanced before the start call, so the PROCEDURESTART message
               ' arriving on a later call is handled in RUNPROCEDURE.
               intSts = STS.RUNPROCEDURE
               io_GoProcedure(IOPROC.CHANGEVACUUMOIL, 0)

            Case STS.RUNPROCEDURE
               If im = IOMSG.PROCEDURESTART Then
                  intSts = STS.WAITPHASE
               End If
               '---------------------------------------------------------------------------
            Case STS.WAITPHASE
            ' Nothing happens here; the phase-start handling above moves the state on.
            Case STS.WAITUSER
               ' Only a click on a visible control counts, so hidden buttons are ignored. The
               ' message box and buttons are hidden until the next phase message shows them again.
               If intIdx > -1 And intIdx < CTL.last Then
                  If gCtl.Ctl(intIdx).ctl.Visible Then
                     If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = 0 : gCtl.Ctl(CTL.BTNESC).ctl.Visible = 0
                     End If
                     Select Case intIdx
                        Case CTL.BTNOK
                           io_SetValue(IOTODLL.AD_USER, IOUSERCMD.OK)
                           fPrcStsChangeoil = 0
                        Case CTL.BTNESC
                           io_SetValue(IOTODLL.AD_USER, IOUSERCMD.ESC)
                           ' ESC becomes a user abort only during the oil-life question; in other
                           ' phases it is just passed to the library.
                           If fPrcStsChangeoil Then gblnAbortUser = True : fPrcStsChangeoil = 0
                     End Select
                     intSts = STS.WAITPHASE
                  End If
               End If
            Case STS.CHANGEVACUUMOIL_START
               If (im > -1) Then
                  Select Case im
                     Case IOMSG.DATVALUECHANGED
                        ' For example, 125 gives "2:05": Int floors the quotient and d2 pads the
                        ' remainder. The label changes only when the message data in intOption is
                        ' 0, and a failure is only logged.
                        sng = gauDat(0).s
                        sng = sng
                        i = Int(sng / 60)
                        Dim s As String = i & ":" & String.Format("{0,0:d2}", CInt(sng Mod 60))
                        Try
                           Select Case intOption
                              Case 0 : gCtl.Ctl(CTL.LBLTIME).ctl.Text = s
                           End Select
                        Catch ex As Exception
                           io_DebugString("------- " & "IOMSG.DATVALUECHANGED" & " [wChangeVacuumOil_Automa()](b)", False)
                        End Try
                  End Select
               End If
               '---------------------------------------------------------------------------
            Case STS.LAYOUTFINALE
               intSts = STS.WAITFINALE
               ' Shows OK so the user can dismiss the result.
               gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
               If (gblnAbortUser Or gblnAbortProc) Then
                  ' Code 3 gets its own high-pressure alarm. Other aborts name who cancelled, and
                  ' the user takes precedence over the program.
                  If gblnAbortProcId = 3 Then
                     str = lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
                     app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                  Else
                     str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.utente), lng_Gets(IDS.programma)) & ")"
                     app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                  End If
               Else
                  str = lng_Gets(IDS.Procedura_completata) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
                  app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
               End If
            Case STS.WAITFINALE
               ' Any click on a visible control ends the screen. The page from app_GotoPag(gPagP)
               ' is opened by done in the same pass, because fLoop is set.
               If intIdx > -1 And intIdx < CTL.last Then
                  If gCtl.Ctl(intIdx).ctl.Visible Then
                     If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                     gCtl.Ctl(CTL.BTNOK).ctl.Visible = 0 : gCtl.Ctl(CTL.BTNESC).ctl.Visible = 0

                     fLoop = True : intSts = STS.done
                     pag = app_GotoPag(gPagP)
                  End If
               End If
            Case STS.done
               fLoop = False
               fMain.lblDbg.Visible = False
               fMain.lblCount.Visible = False
               fMain.lblDbg1.Visible = False
               fMain.lblDbg2.Visible = False
               If (gblnMsgBoxView) Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
               If (gblnPrgBarView) Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
               ' The library goes back to IDLE, and the state values are parked so that no state
               ' acts until the screen is started again.
               io_GoProcedure(IOPROC.IDLE, 0)
               intSts = -1
               intLastSts = -2

               app_StartPag(gPag, -1, pag)

         End Select
         If fLoop = False Then Exit Do
         intIdx = -1
      Loop
   End Sub

End Module
