''' <summary>
''' Shows the refrigerant counters from fRefrigerant_Recovered through fRefrigerant_Replenished in a
''' scrolling list, and lets the user zero them after entering a password. The caller invokes
''' uGestioneRefrigerante_Automa once per event: mode 1 restarts at init, mode 2 forces a state,
''' mode 3 passes the index of the pressed control and mode 4 passes a message-box result. Within
''' one call, states chain only while a state sets blnExitState; otherwise the call returns and
''' waits for the next event. SetupPage fills auCountersRefrigerant through io_GetData, then
''' GetCountersRefrigerant turns those entries into aulstMdata rows for lstM. Both walk the same
''' enum range in the same order, so entry k always matches row k.
''' </summary>
Module uGestioneRefrigerante
    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        PWDINPUT
        done
    End Enum

    ''' <summary>
    ''' Kept at module level so the state survives between calls; done sets it to -1, which matches
    ''' no case, so only a mode 1 or mode 2 call makes the page run again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Created afresh in CtlSetup on each LAYOUT pass and removed and disposed in done.
    ''' </summary>
    Private lstM As clsLstMobile
    Private aulstMdata() As UDT_LSTCOLITEM

    ''' <summary>
    ''' des receives the enum name of the counter, and val receives the Single read by io_GetData,
    ''' converted implicitly to text.
    ''' </summary>
    Private Structure UDT_COUNTERS
        Public des As String
        Public val As String
    End Structure
    ''' <summary>
    ''' Holds four entries (indices 0 to 3), so the range from fRefrigerant_Recovered to
    ''' fRefrigerant_Replenished must not span more than four values.
    ''' </summary>
    Dim auCountersRefrigerant(3) As UDT_COUNTERS

#Region "Gestione Layout / impostazione pagina maschera visualizzazione contatori"
    ''' <summary>
    ''' These values index gCtl.Ctl and are also compared with intReqUser, so the control number
    ''' sent with mode 3 must equal these values; last is the count of real controls (0 to 2).
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNOK = 1
        BTNESC = 2
        last = 3
    End Enum


    ''' <summary>
    ''' Reads every counter from fRefrigerant_Recovered to fRefrigerant_Replenished in enum order, so index k
    ''' matches the same counter used when building the list.
    ''' </summary>
    Private Sub SetupPage()

        Dim iIOSETUPVAL As IOSETUPVAL = IOSETUPVAL.fRefrigerant_Recovered
        Dim fic As Single
        Dim succ As Integer
        Dim k As Integer = 0

        Do
            auCountersRefrigerant(k).des = iIOSETUPVAL.ToString()
            ' The value io_GetData leaves in fic is what gets stored; succ is read back but not
            ' consulted.
            io_GetData(TYPEDATA.VALUE, iIOSETUPVAL, fic, succ)
            auCountersRefrigerant(k).val = fic
            k += 1
            ' Stepping the enum by one assumes the counters are contiguous values between the two
            ' bounds.
            iIOSETUPVAL += 1
        Loop While (iIOSETUPVAL <= IOSETUPVAL.fRefrigerant_Replenished)

    End Sub
    ''' <summary>
    ''' Lays out the title and the OK and ESC buttons, builds lstM hidden, and adds everything to
    ''' fMain inside SuspendLayout/ResumeLayout so that layout happens once; the caller ignores the
    ''' return value.
    ''' </summary>
    Private Function CtlSetup() As Integer

        app_InitCtls(CTL.last - 1)
        Dim iIOSETUPVAL As Integer
        Dim e As Integer

        e = CTL.LBLTITLE
        gCtl.Ctl(e).Text = lng_Gets(IDS.Gestione_refrigerante)
        app_LayoutAndSetCtl(e, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE)

        e = CTL.BTNOK
        gCtl.Ctl(e).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(e, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

        e = CTL.BTNESC
        gCtl.Ctl(e).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(e, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)

        lstM = New clsLstMobile
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font("Arial", 12, FontStyle.Bold)
        lstM.FontMini = New Font("Courier New", 9, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Green
        lstM.ColorBackSel = gColBackButton
        lstM.Grid = True
        lstM.HeightItem = 30
        lstM.LeftTextItem = 1
        lstM.Location = New Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 120)
        lstM.Text = ""
        lstM.TopTextItem = 0
        ' Stays hidden until GetCountersRefrigerant has filled it in the LAYOUT state.
        lstM.Visible = False

        fMain.SuspendLayout()

        fMain.Controls.Add(lstM)

        For e = 0 To CTL.last - 1
            gCtl.Ctl(e).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(e).ctl)
        Next

        ' Passing False resumes layout without forcing an immediate layout pass.
        fMain.ResumeLayout(False)

        Return iIOSETUPVAL

    End Function

#End Region

    Public Sub uGestioneRefrigerante_Automa(Optional ByVal intMode As Integer = 0, _
                                Optional ByVal intParam As Integer = -1, _
                                Optional ByVal intOption As Integer = -1)

        'errori di programmazione
        'mode=2 no param
        'mode=4 no param no optparam

        Const PWD As String = "8635"

        ' Starting at -2, and being reset to -2 in done, makes the first pass of every entry log
        ' its state.
        Static intStsOld As Integer = -2
        Dim blnExitState As Boolean

        Dim blnRet As Boolean
        Dim intIndexPagNext As PAG = modApp.PAG.init
        Dim intReqUser As Integer = -1
        Dim iIoMsgBoxReturn As IOMSG = -1
        Dim iIoMsgBoxOption As Integer = -1
        Dim strDescRequest As String = Nothing
        Dim iIOSETUPVAL As IOSETUPVAL

        '**************************************************************************
        If (intMode = 1) Then intSts = STS.init
        If (intMode = 2) Then intSts = intParam
        ' With mode 3, intParam is the index of the pressed control and is checked against the CTL
        ' values.
        If (intMode = 3) Then intReqUser = intParam
        If (intMode = 4) Then
            iIoMsgBoxReturn = intParam
            iIoMsgBoxOption = intOption
        End If

        Do

            blnExitState = False
            ' Lets the form process pending messages between chained states within the same call.
            Application.DoEvents()

            If (intSts <> intStsOld) Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain)
                    blnExitState = True
                    ' blnExitState is True, so LAYOUT runs in this same call, with no extra event
                    ' needed.
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False
                    'get dei valori
                    SetupPage()
                    blnRet = GetCountersRefrigerant(iIOSETUPVAL)
                    If (blnRet) Then
                        lstM.Visible = True
                        intSts = STS.USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000)
                        blnExitState = True
                        intSts = STS.done
                        ' app_GotoPag returns the page stored in intIndexPagNext, which done later
                        ' hands to app_StartPag.
                        intIndexPagNext = modApp.app_GotoPag(gPagp)
                    End If


                Case STS.USERINPUT

                    ' -1 means no button was pressed; the state leaves blnExitState False, so the
                    ' call returns and waits.
                    If (intReqUser > -1) Then
                        ' If a message box is showing, the press only closes it and returns; since
                        ' intReqUser is local, that press is not handled as OK or ESC.
                        If (gblnMsgBoxView) Then
                            'alla prossima uscita dal programma faccio qui il cleanup della msgbox
                            app_MsgBox(False, MSGBOXTYP.INFO, "")
                            Exit Sub
                        End If
                        Select Case intReqUser
                            Case CTL.BTNOK
                                ' OK is hidden while the password box is open, so only ESC can
                                ' cancel; the box's input length is capped at the password length.
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                strDescRequest = lng_Gets(IDS.Inserire_password)
                                app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, strDescRequest, PWD.Length, True)   'faccia VERA della password
                                intSts = STS.PWDINPUT
                            Case CTL.BTNESC
                                blnExitState = True
                                intSts = STS.done
                                intIndexPagNext = modApp.app_GotoPag(gPagp)
                        End Select
                    End If

                Case STS.PWDINPUT

                    ' Any value other than BTNESC, including -1 from a plain mode 0 call, leads to
                    ' a check of txtMobInput.Text.
                    Select Case intReqUser
                        Case CTL.BTNESC
                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            intSts = STS.USERINPUT
                            ' Re-entering USERINPUT with intReqUser reset to -1 does nothing, so
                            ' the call then returns.
                            blnExitState = True
                        Case Else

                            'password digitata
                            Dim intPwdLgt As Integer = PWD.Length
                            Dim strPwd As String = PWD
                            Dim pwdInput As String = txtMobInput.Text
                            Dim k As Integer

                            ' Input of a different length leaves the box open and the state in
                            ' PWDINPUT; input of equal length closes the box, and a mismatch then
                            ' returns silently to USERINPUT.
                            If (pwdInput.Length = intPwdLgt) Then
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "")
                                If (pwdInput = strPwd) Then
                                    'reset valori a zero

                                    Dim af As Single = 0
                                    Dim rets As String
                                    ' Each counter in the range is zeroed in memory by io_SetData
                                    ' and written to AC788lib_values.ini under its enum name,
                                    ' formatted with two decimals (0 becomes 0.00, with the
                                    ' culture's decimal separator).
                                    iIOSETUPVAL = IOSETUPVAL.fRefrigerant_Recovered

                                    Do

                                        'SETS
                                        io_SetData(TYPEDATA.VALUE, iIOSETUPVAL, af, -1)
                                        'File
                                        rets = String.Format("{0:F2}", af)
                                        io_IniWriteValueString("AC788lib_values.ini", Nothing, iIOSETUPVAL.ToString, rets)

                                        iIOSETUPVAL += 1
                                    Loop While (iIOSETUPVAL <= IOSETUPVAL.fRefrigerant_Replenished)

                                    ' The counters are re-read and the list is rebuilt, so the
                                    ' zeros appear; GetCountersRefrigerant clears the list first.
                                    SetupPage()
                                    GetCountersRefrigerant(iIOSETUPVAL)
                                    ' k is never assigned, so it is 0 and the message appends the
                                    ' description of the first row.
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valori_memorizzati) & vbLf & _
                                               aulstMdata(k).des, 2000)

                                    intSts = STS.USERINPUT
                                Else
                                    intSts = STS.USERINPUT
                                End If

                                ' Both buttons are shown again after any full-length attempt,
                                ' right or wrong.
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If
                    End Select

                    '*****************************************************************************
                Case STS.done

                    ' The list is taken off the form before it is disposed.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    'uscita con valore passato
                    blnExitState = False
                    If (gblnMsgBoxView) Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                    End If
                    If (gblnPrgBarView) Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' -1 matches no case, so later calls without mode 1 or 2 fall straight out of
                    ' the loop.
                    intSts = -1
                    intStsOld = -2
                    modApp.app_StartPag(gPag, -1, intIndexPagNext)

            End Select

            ' The loop continues only when a state chained; intReqUser is then cleared so a button
            ' is acted on once.
            If (Not blnExitState) Then Exit Do

            intReqUser = -1
        Loop

    End Sub

    ''' <summary>
    ''' Builds one row per counter; a description that starts with a lowercase letter loses that
    ''' letter and gets a space before each capital, then underscores are removed, e.g.
    ''' fRefrigerant_Recovered becomes Refrigerant_ Recovered and then Refrigerant Recovered.
    ''' </summary>
    Private Function GetCountersRefrigerant(ByRef idselect As LNGG) As Boolean

        'aggiornamento dei dati collegati al'ARRAY della LISTBOX

        GetCountersRefrigerant = False

        'init
        lstM.ItemsClear()

        ' Starts at -1 so that the first increment gives index 0.
        Dim intColLast As Integer = -1
        Dim strTMP As String
        Dim strTMP2 As String
        Dim n As Integer
        Dim sVal As Single
        Dim strVAL As String

        Dim iIOSETUPVAL As IOSETUPVAL = IOSETUPVAL.fRefrigerant_Recovered
        Dim cInitial As Char

        Do
            intColLast += 1
            ' On a later call the first pass shrinks the array to one element, so the final size
            ' always equals the number of counters.
            ReDim Preserve aulstMdata(intColLast)

            'Descrizione
            strTMP = auCountersRefrigerant(intColLast).des
            cInitial = strTMP(0)
            If (Char.IsLower(strTMP(0))) Then
                strTMP = strTMP.Remove(0, 1)
                strTMP2 = strTMP(0)
                For n = 1 To strTMP.Length - 1
                    If (Char.IsUpper(strTMP(n))) Then
                        strTMP2 &= " "
                    End If
                    strTMP2 &= strTMP(n)
                Next
                strTMP = strTMP2
            End If
            strTMP = strTMP.Replace("_", "")

            'Imposto dato
            sVal = auCountersRefrigerant(intColLast).val

            ' The value is formatted as a DIMENSION.PESOK quantity, and the unit from app_GetsUdm
            ' is appended below.
            strVAL = app_ValVideo(DIMENSION.PESOK, sVal, False, -1, 0)

            'carico dati nella struttura locale del listview
            aulstMdata(intColLast).des = strTMP
            aulstMdata(intColLast).dat = strVAL & " " & app_GetsUdm(DIMENSION.PESOK)
            ' Each row keeps the enum value of its counter, so a row can be traced back to its
            ' setting.
            aulstMdata(intColLast).intdat = iIOSETUPVAL

            iIOSETUPVAL += 1
        Loop While (iIOSETUPVAL <= IOSETUPVAL.fRefrigerant_Replenished)

        'linko i dati all'array dell'OGGETTO
        lstM.ItemsAdd(aulstMdata)

        GetCountersRefrigerant = True

    End Function

End Module
