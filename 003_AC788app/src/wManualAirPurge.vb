' Runs the manual air purge page as a state machine. The entry routine is called with a mode that
' resets it, forces a state, reports a pressed control or delivers an I/O message. It then steps
' through states until one has to wait for the next call. The page shows pressure, temperature and
' target pressure rows with units, plus Esc and Ok buttons. While the service procedure runs, Ok
' toggles an I/O utility output and a one-second message refreshes the readings. Esc leads to
' teardown, which sets the I/O side to idle and starts the next page.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Module wManualAirPurge
    ''' <summary>
    ''' States in the order the automa walks them; only a few of them wait for outside input.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Current state; set to -1 after teardown so later calls match no case until mode 1 or 2 sets
    ''' it again.
    ''' </summary>
    Dim intSts As STS
    ''' <summary>
    ''' Order matters: the first nine members form value, description and unit triplets that the
    ''' layout loop places by index, and last is the control count.
    ''' </summary>
    Private Enum CTL
        LBLPB
        LBLPBDES
        LBLPBUDM
        LBLTB
        LBLTBDES
        LBLTBUDM
        LBLPC
        LBLPCDES
        LBLPCUDM
        LBLMSG0
        BTNESC
        BTNOK
        last

    End Enum
#Region "custom"
#End Region
    ''' <summary>
    ''' Handles a unit-change event. param2 picks the label (0 for current pressure, 1 for target
    ''' pressure) and param1 is passed to app_GetsUdm for the new text; other param2 values are
    ''' ignored.
    ''' </summary>
    Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)

        Select Case code

            Case EVNT.UDMPRESSIONI

                Select Case param2

                    Case 0

                        gCtl.Ctl(CTL.LBLPBUDM).ctl.Text = app_GetsUdm(param1)

                    Case 1

                        gCtl.Ctl(CTL.LBLPCUDM).ctl.Text = app_GetsUdm(param1)

                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Creates every control, fills in its text from the current readings and language strings, and
    ''' places it on fMain. It runs once per page entry from the LAYOUT state, after init has
    ''' removed the previous page's controls.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim y As Integer
        Dim riga As Integer, colonna As Integer
        Dim passo As Integer

        'init
        app_InitCtls(CTL.last - 1)
        With fMain
            '3 labels make 1 riga
            'space + label + udm
            y = CTL.LBLMSG0
            gCtl.Ctl(y).Text = lng_Gets(IDS.spurgo_aria) + vbNewLine + lng_Gets(IDS.Attendere_prego)
            app_LayoutAndSetCtl(y, CTLLAYOUTTYPE.TITLE, 10, 42)

            y = CTL.LBLPB
            gCtl.Ctl(y).Text = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P3_BOMBOLA).s) 'press bombola (cassetto)
            y = CTL.LBLPBDES
            gCtl.Ctl(y).Text = lng_Gets(IDS.Pressione_attuale)

            y = CTL.LBLPBUDM
            gCtl.Ctl(y).Text = app_GetsUdm(DIMENSION.PRESSIONE)

            y = CTL.LBLTB
            gCtl.Ctl(y).Text = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(ADCVAL.T3_BOMBOLA).s)
            y = CTL.LBLTBDES
            gCtl.Ctl(y).Text = lng_Gets(IDS.T3_Bombola)
            y = CTL.LBLTBUDM
            gCtl.Ctl(y).Text = app_GetsUdm(DIMENSION.TEMPERATURA)

            y = CTL.LBLPC
            gCtl.Ctl(y).Text = "..."
            y = CTL.LBLPCDES
            gCtl.Ctl(y).Text = lng_Gets(IDS.Pressione_obbiettivo)
            y = CTL.LBLPCUDM
            gCtl.Ctl(y).Text = app_GetsUdm(DIMENSION.PRESSIONE)

            Dim rigaIniziale As Integer = 80
            ' With a first row of 80 this gives a step of (180 - 80) \ 4 = 25, so the three rows
            ' sit at 80, 105 and 130.
            passo = (180 - rigaIniziale) \ 4
            For y = 0 To 0 + 3 * 3 - 1
                ' Integer division runs before Mod, so y 0..2 maps to row 0, 3..5 to row 1 and
                ' 6..8 to row 2; colonna then picks value, description or unit.
                riga = rigaIniziale + (y \ 3 Mod 4) * passo
                colonna = y Mod 3
                Select Case colonna
                    Case 0
                        app_LayoutAndSetCtl(y, CTLLAYOUTTYPE.VAL, 187, riga)

                    Case 1
                        app_LayoutAndSetCtl(y, CTLLAYOUTTYPE.DES, 3, riga, 180)
                    Case 2
                        ' Units are drawn 7 pixels lower than their row.
                        app_LayoutAndSetCtl(y, CTLLAYOUTTYPE.UDM, 284, riga + 7)

                End Select
            Next y


            y = CTL.BTNESC
            gCtl.Ctl(y).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(y, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

            y = CTL.BTNOK
            gCtl.Ctl(y).Text = lng_Gets(IDS.Ok) & "=ON"
            app_LayoutAndSetCtl(y, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

            'show
            .SuspendLayout()
            For y = 0 To CTL.last - 1
                gCtl.Ctl(y).ctl.Visible = True

                .Controls.Add(gCtl.Ctl(y).ctl)
            Next y
            .ResumeLayout(False)
            ' Unit events are subscribed only in the EN metric, and the done state unsubscribes
            ' under the same test.
            If gidMetrica = GMETRICA.EN Then
                app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
            End If
        End With
    End Function
    ''' <summary>
    ''' Output state toggled by Ok; it is cleared in RUNPROCEDURE so each run starts with the output
    ''' off.
    ''' </summary>
    Dim blnOnOff As Boolean = False
    ''' <summary>
    ''' Modes: 1 resets to init, 2 forces the state in intParam, 3 reports control intParam, 4
    ''' delivers I/O message intParam with option intOption. States that set blnKo chain straight
    ''' into the next one inside the same call.
    ''' </summary>
    Sub wManualAirPurge_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Holds the last logged state so a state is logged only when it changes; -2 never equals a
        ' real state.
        Static stsPrev As Integer = -2
        Dim blnKo As Boolean
        Dim intCtl As Integer
        Static sng As Single
        Static str As String
        Dim nextPag As PAG = PAG.init
        Dim intMsg As modIo.IOMSG = -1
        Dim ioMsgOption As Integer = -1

        intCtl = -1
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            intCtl = intParam
        End If
        If intMode = 4 Then
            intMsg = intParam
            ioMsgOption = intOption
        End If
        If intMsg > -1 Then
            ' The one-second tick is left out of the log so it does not flood it.
            If intMsg <> modIo.IOMSG.ORARIO1SEC Then
                io_DebugString("     !app MSG: " & intMsg.ToString)
            End If
        End If
        Do
            blnKo = False
            Application.DoEvents()
            If intSts <> stsPrev Then
                stsPrev = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                Case STS.init
                    'LOAD PAG
                    app_TogliControlli(fMain)
                    ' Chains on to LAYOUT in the same call.
                    blnKo = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    'LOAD PAG
                    CtlSetup()
                    gblnOnChangePag = False
                    blnKo = True
                    intSts = STS.STARTPROCEDURE
                Case STS.STARTPROCEDURE
                    ' The state moves on before the procedure starts, so a PROCEDURESTART message
                    ' arriving on a later call is handled in RUNPROCEDURE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.SERVICE, 3)

                Case STS.RUNPROCEDURE
                    If intMsg = modIo.IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If
                    blnOnOff = False
                Case STS.WAITPHASE
                    ' A control index is acted on only if it is in range and the control is
                    ' visible.
                    If intCtl > -1 And intCtl < CTL.last Then
                        If gCtl.Ctl(intCtl).ctl.Visible = True Then
                            Select Case intCtl
                                Case CTL.BTNOK
                                    ' The button text names the action of the next press: after
                                    ' switching the output on (value 1) it reads =OFF.
                                    If blnOnOff = False Then

                                        io_IoUtility(modIo.IOUTILITY.HOLES, "", 14, 1)
                                        gCtl.Ctl(intCtl).ctl.Text = lng_Gets(IDS.Ok) & "=OFF"
                                    Else
                                        io_IoUtility(modIo.IOUTILITY.HOLES, "", 14, 0)
                                        gCtl.Ctl(intCtl).ctl.Text = lng_Gets(IDS.Ok) & "=ON"
                                    End If
                                    blnOnOff = Not blnOnOff
                                Case CTL.BTNESC
                                    blnKo = True
                                    intSts = STS.LAYOUTFINALE
                            End Select

                        End If
                    End If
                    ' Each one-second tick re-reads the readings and the calculated pressure into
                    ' the value labels.
                    If intMsg = modIo.IOMSG.ORARIO1SEC Then
                        Dim strT As String
                        'press bombola (cassetto)
                        strT = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P3_BOMBOLA).s)
                        gCtl.Ctl(CTL.LBLPB).ctl.Text = strT
                        'temperatura 
                        strT = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(ADCVAL.T3_BOMBOLA).s)
                        gCtl.Ctl(CTL.LBLTB).ctl.Text = strT
                        'pr CALCOLATA
                        strT = app_ValVideo(DIMENSION.PRESSIONE, gauDat(DATVAL.PRESSIONE_CALCOLATA_LEGGE).s, , , 1)
                        gCtl.Ctl(CTL.LBLPC).ctl.Text = strT
                    End If
                Case STS.LAYOUTFINALE
                    blnKo = True
                    intSts = STS.WAITFINALE
                Case STS.WAITFINALE
                    blnKo = True
                    intSts = STS.done
                    ' nextPag is a local, and done uses it in this same call only because
                    ' WAITFINALE sets blnKo; on a later call it would be back to PAG.init.
                    nextPag = app_GotoPag(gPagp)
                Case STS.done
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If


                    blnKo = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView = True Then app_MsgBox(False)
                    If gblnPrgBarView = True Then app_ProgressBar(False)

                    io_GoProcedure(IOPROC.IDLE)
                    ' With intSts at -1 no case matches, so later calls do nothing until a reset.
                    ' Resetting stsPrev makes the next entry log its first state.
                    intSts = -1
                    stsPrev = -2
                    app_StartPag(gPag, , nextPag)

            End Select

            ' The loop stops when a state needs to wait for the next call. Otherwise intCtl is
            ' cleared, so a button press is handled in only one pass, while intMsg stays set for
            ' the chained states.
            If blnKo = False Then Exit Do
            'fare in caso ritorna al giro dopo
            intCtl = -1

        Loop
    End Sub
End Module
