' Runs the date and time setup screen as a state machine, keeping its state in module fields
' between calls. Each call first applies intMode (1 restarts, 2 forces a state, 3 delivers a
' command, 4 stores an io message), then loops through states while a step asks for another pass.
' Arrow commands shift the pending time dtApp by hours or minutes and redraw its label through
' DammiDataOra. OK writes dtApp to the system clock and RESET writes dtRtc; both zero the stored
' hour and minute offsets before returning to page gPagp.
Partial Module uDataOra

    Private intSts As STS
    Private Enum CTL
        LBLTITLE = 0
        LBLMSG
        LBLDATAORARTCDES
        LBLDATAORARTC
        LBLDATAORAAPPDES
        LBLDATAORAAPP
        BTNESC
        BTNOK
        last
    End Enum
    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum
    Private Const LAY_YBASE As Integer = 110
    Private Const LAY_CTLDX As Integer = 10
    Private Const LAY_CTLX As Integer = 150
    Private i, j As Integer
    Private v As Integer
    Private str As String
    Private bln As Boolean
    Private blnDataOk As Boolean
    Private strData, strOra As String
    Private strDataRtc, strOraRtc As String
    ''' <summary>
    ''' dtRtc is the value RESET writes back to the system clock, while dtApp is the pending time
    ''' moved by the arrows and applied by OK.
    ''' </summary>
    Private dtRtc As DateTime
    Private dtApp As DateTime
    ''' <summary>
    ''' These count the arrow steps already applied to dtApp and bound the edit to plus or minus 48
    ''' hours and 0 to 59 minutes, independently of dtApp itself.
    ''' </summary>
    Private intHHspan, intMMspan As Integer

    Public Sub uDataOra_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Static so the last logged state survives between calls; -2 matches no state, so the
        ' first pass after entry always logs.
        Static intPrevSts As Integer = -2
        Dim blnAgain As Boolean
        Dim intScreenDone As PAG
        Dim ioMessage As IOMSG
        Dim intCmd As Integer
        Dim intOpt As Integer

        '
        '--------------------------------------------------- GESTIONE MODALITA' RICHIAMO AUTOMA OVVERO STATO E COMANDO IN ARRIVO
        '
        '====================================================================================================
        '--------------------------------------------------- INIZIALIZZAZIONI LOCALI ( NO GOTO reenter ) ( NO RESET stato )
        intScreenDone = PAG.init
        ' -1 means no command; only mode 3 supplies one, and the loop clears it after the first
        ' pass so each command is handled once.
        intCmd = -1
        ioMessage = -1
        intOpt = -1

        ' Mode 0 leaves intSts unchanged, so a plain call resumes the current state; mode 2 stores
        ' intParam into the state without checking it.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intCmd = intParam
        If intMode = 4 Then ioMessage = intParam : intOpt = intOption


        '--------------------------------------------------- GESTIONE AUTOMA
        '
        Do
            blnAgain = False : Application.DoEvents()
            If intSts <> intPrevSts Then intPrevSts = intSts : io_DebugString("   #app STS: " & intSts.ToString(), False)
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    ' blnAgain makes the loop run LAYOUT within this same call.
                    blnAgain = True : intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    ' blnAgain stays False, so the call returns and the screen waits for a mode 3
                    ' call carrying a button command.
                    intSts = STS.USERINPUT

                Case STS.USERINPUT
                    If intCmd > -1 Then
                        Select Case intCmd
                            Case IOMSG.btn_4_RESET
                                'here reset
                                gOreSpan = 0 : gMinutiSpan = 0
                                ' DateTimeOffset applies the local offset when dtRtc is not UTC,
                                ' so ToUnixTimeSeconds yields UTC seconds; the array passes those
                                ' seconds with a zero second field, and the null pointer passes no
                                ' time zone.
                                settimeofday({New DateTimeOffset(dtRtc).ToUnixTimeSeconds(), 0}, IntPtr.Zero)
                                ' Entry 5 stores the offsets as hours colon minutes, here "0:0",
                                ' and app_IniWriteVal persists that entry.
                                gauIni(5).Val = gOreSpan & ":" & gMinutiSpan : app_IniWriteVal(5)
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Data_Ora) + " Reset", 3000)
                                blnAgain = True : intSts = STS.done : intScreenDone = app_GotoPag(gPagp)

                            Case IOMSG.btn_10_ARROW_UP
                                ' Each press moves dtApp by one hour; from 0, forty-eight UP
                                ' presses reach +48 and the next one is ignored.
                                If intHHspan < 48 Then
                                    intHHspan += 1 : dtApp = dtApp.AddHours(1) : DammiDataOra()
                                    gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData + " " + strOra
                                End If
                            Case IOMSG.btn_14_ARROW_DOWN
                                If intHHspan > -48 Then
                                    intHHspan -= 1 : dtApp = dtApp.AddHours(-1) : DammiDataOra()
                                    gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData + " " + strOra
                                End If
                            Case IOMSG.btn_13_ARROW_LEFT
                                ' The minute counter only falls while above 0, so LEFT only undoes
                                ' earlier RIGHT presses: three RIGHT then four LEFT return dtApp
                                ' to its starting minute, with the fourth LEFT ignored.
                                If intMMspan > 0 Then
                                    intMMspan -= 1 : dtApp = dtApp.AddMinutes(-1) : DammiDataOra()
                                    gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData + " " + strOra
                                End If
                            Case IOMSG.btn_11_ARROW_RIGHT
                                If intMMspan < 59 Then
                                    intMMspan += 1 : dtApp = dtApp.AddMinutes(+1) : DammiDataOra()
                                    gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData + " " + strOra
                                End If
                            Case IOMSG.btn_6_ESC
                                ' ESC leaves the clock and the stored offsets untouched.
                                blnAgain = True : intSts = STS.done : intScreenDone = app_GotoPag(gPagp)

                            Case IOMSG.btn_7_OK
                                Dim dtNew As DateTime = dtApp
                                ' {0:00} pads to at least two digits without truncating, so 5
                                ' March 2024 14:07 gives "05-03-2024" and "14:07", the same layout
                                ' DammiDataOra produces.
                                strData = String.Format("{0:00}-{1:00}-{2:00}", dtNew.Day, dtNew.Month, dtNew.Year)
                                strOra = String.Format("{0:00}:{1:00}", dtNew.Hour, dtNew.Minute)
                                ' impostazione data ora   sul tablet
                                settimeofday({New DateTimeOffset(dtNew).ToUnixTimeSeconds(), 0}, IntPtr.Zero)
                                ' The offsets are zeroed because the clock itself now holds the
                                ' chosen time.
                                gOreSpan = 0 : gMinutiSpan = 0
                                gauIni(5).Val = gOreSpan & ":" & gMinutiSpan : app_IniWriteVal(5)

                                str = lng_Gets(IDS.Data_Ora) + " " + lng_Gets(IDS.impostata) + vbLf + strData + vbLf + strOra
                                app_MsgBox(True, MSGBOXTYP.INFO, str, 3000)
                                blnAgain = True : intSts = STS.done : intScreenDone = app_GotoPag(gPagp)

                        End Select

                    End If


                Case STS.done
                    blnAgain = False
                    If gblnMSGBOXview = True Then : app_MsgBox(False, MSGBOXTYP.INFO, "") : End If
                    If gblnPRGBARview = True Then : app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100) : End If
                    ' -1 matches no case, so later calls do nothing until mode 1 or 2 sets a state
                    ' again.
                    intSts = CType(-1, STS)
                    ' Reset so that the first state of the next entry is always logged.
                    intPrevSts = -2 '  npl capire se mnnc
                    app_StartPag(gPag, , intScreenDone)

            End Select
            If blnAgain = False Then Exit Do
            intCmd = -1
        Loop
    End Sub

    ''' <summary>
    ''' Rebuilds the shared strData and strOra from dtApp; the arrow handlers then copy them into
    ''' the LBLDATAORAAPP label.
    ''' </summary>
    Private Sub DammiDataOra()
        Dim dtVal As DateTime
        dtVal = dtApp
        strData = String.Format("{0:00}-{1:00}-{2:00}", dtVal.Day, dtVal.Month, dtVal.Year)
        strOra = String.Format("{0:00}:{1:00}", dtVal.Hour, dtVal.Minute)
    End Sub

End Module
