' Lets the user pick the unit of measure from the GMETRICA values, labelled with the IDS.kg and
' IDS.lb texts. The chosen unit is saved to the INIFILE.METRICA entry and kept in gidMetrica.
' uMetrica_Automa is a state machine that callers re-enter with a mode. init clears the form,
' LAYOUT builds the controls and list and preselects the current unit, USERINPUT reacts to Esc/Ok
' key codes, and done tears down and starts the next page. SetupPage must fill astrMetricaDes
' before GetMetrica copies it into the list rows.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing


Module uMetrica

    ''' <summary>
    ''' Page states; the current one lives in module-level intSts so it survives between calls to
    ''' uMetrica_Automa.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Indices into gCtl.Ctl; USERINPUT compares incoming key codes to these same values, so BTNESC
    ''' and BTNOK double as key identifiers. last is a count sentinel.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    Private intSts As STS
    Private astrMetricaDes(GMETRICA.EN) As String
    ''' <summary>
    ''' Rows shown in lstM: row index equals the list's SelectedIndex, intdat holds the GMETRICA
    ''' value the row stands for.
    ''' </summary>
    Dim aulstMdata() As UDT_LSTCOLITEM
    Private lstM As clsLstMobile

    ''' <summary>
    ''' Re-read on every use so the descriptions follow the current language.
    ''' </summary>
    Private Sub SetupPage()

        astrMetricaDes(GMETRICA.EU) = lng_Gets(IDS.kg)
        astrMetricaDes(GMETRICA.EN) = lng_Gets(IDS.lb)

    End Sub

    Private Function CtlSetup() As Integer

        ' Passes the highest control index (last - 1, here 2 for three controls).
        app_InitCtls(CTL.last - 1)


        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = lng_Gets(IDS.Selezionare_unita_di_misura)
            app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)
        End With


        With gCtl.Ctl(CTL.BTNESC)
            .Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , _
            BTNHORMAP.ESC)
        End With

        With gCtl.Ctl(CTL.BTNOK)
            .Text = lng_Gets(IDS.Ok)
            app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH, , , , , _
            BTNHORMAP.OK)

        End With

        '
        'LIST METRICA
        '------------------------------------------------------
        lstM = New clsLstMobile

        ' Built hidden; LAYOUT shows it only after GetMetrica succeeds.
        With lstM
            .Standard = True
            .StandardTextAlignHor = StringAlignment.Center
            .StandardTextAlignVer = StringAlignment.Center
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font("Arial", 16, FontStyle.Bold)
            .ForeColor = Color.Black
            .ColorBackSel = gColBackButton
            .Grid = True
            .HeightItem = 45
            .LeftTextItem = 1
            .Location = New Point(16, 80)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New System.Drawing.Size(293, 100)
            .Text = ""
            .TopTextItem = 0
            .Visible = False
        End With

        fMain.SuspendLayout()

        fMain.Controls.Add(lstM)

        ' Adds LBLTITLE, BTNESC and BTNOK, i.e. indices 0 to last - 1.
        For cnt As CTL = 0 To CTL.last - 1
            gCtl.Ctl(cnt).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(cnt).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function


    ''' <summary>
    ''' intMode decides how intParam is read: INIT restarts at init, SETSTS forces a state, KEY
    ''' delivers a key code; other modes just rerun the current state.
    ''' </summary>
    Sub uMetrica_Automa(Optional ByVal intMode As Integer = AUTOMA_MODE.OUT2IN_TRIGGER, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Used only to log state changes; reset in done so the next entry logs its first state
        ' again.
        Static intStsOld As Integer = AUTOMA_OLDSTS.excp
        Dim blnContinue As Boolean
        Dim blnFound As Boolean
        Dim intLine As Integer
        Dim intMsg As IOMSG
        Dim pagNext As PAG = PAG.init
        Dim intKey As Integer = -1
        Dim sel As Integer

        Dim idSelect As GMETRICA

        intMsg = -1
        intLine = -1
        '
        '--- Input from Pag
        If intMode = AUTOMA_MODE.OUT2IN_INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA_MODE.OUT2IN_SETSTS Then
            intSts = intParam
        End If
        If intMode = AUTOMA_MODE.OUT2IN_KEY Then
            intKey = intParam
        End If
        If intMode = AUTOMA_MODE.IO2APP_MSG Then
            intMsg = intParam
            intLine = intOption
        End If
' One state runs per pass; a state that sets blnContinue runs the next state in the same call,
' with intKey cleared so a key is not handled twice.
stp:
        blnContinue = False
        Application.DoEvents()

        If intSts <> intStsOld Then
            intStsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts

            Case STS.init
                app_TogliControlli(fMain)

                blnContinue = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT

                SetupPage()

                CtlSetup()

                gblnOnChangePag = False

                ' Builds the list and returns in idSelect the list row to preselect, not a
                ' GMETRICA value.
                blnFound = GetMetrica(idSelect)


                If blnFound = True Then
                    lstM.Visible = True
                    lstM.SelectedIndex = idSelect
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Focus()
                    intSts = STS.USERINPUT
                Else
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000)
                    blnContinue = True
                    intSts = STS.done
                    pagNext = app_GotoPag(gPagp)
                End If

            Case STS.USERINPUT

                If intKey > -1 Then

                    ' While a message box is shown, a key only dismisses it and the state stays
                    ' USERINPUT.
                    If gblnMsgBoxView = True Then
                        app_MsgBox()
                        Exit Sub
                    End If

                    Select Case intKey

                        Case CTL.BTNESC

                            blnContinue = True
                            intSts = STS.done
                            pagNext = app_GotoPag(gPagp)


                        Case CTL.BTNOK

                            ' The selected row is mapped back through intdat, so list order need
                            ' not match the enum values.
                            sel = lstM.SelectedIndex
                            idSelect = aulstMdata(sel).intdat
                            ' The enum's ToString text is what gets stored and then written to the
                            ' ini file.
                            gauIni(INIFILE.METRICA).Val = idSelect.ToString
                            app_IniWriteVal(INIFILE.METRICA)
                            gidMetrica = idSelect
                            ' Refreshes descriptions before the confirmation text indexes
                            ' astrMetricaDes by the chosen value.
                            SetupPage()
                            app_MsgBox(True, MSGBOXTYP.INFO, _
                            astrMetricaDes(idSelect) & vbLf & lng_Gets(IDS.impostata), 2500)

                            blnContinue = True
                            intSts = STS.done
                            pagNext = app_GotoPag(gPagp)

                    End Select

                End If

            ' lstM is recreated in every LAYOUT, so it is removed and disposed here before leaving
            ' the page.
            Case STS.done

                fMain.Controls.Remove(lstM)
                lstM.Dispose()

                blnContinue = False

                If gblnMsgBoxView = True Then
                    app_MsgBox()
                End If

                If gblnPrgBarView = True Then
                    app_ProgressBar(False, PROGRESSTYP.SETUP)
                End If

                intSts = AUTOMA_EXIT
                intStsOld = AUTOMA_OLDSTS.excp
                app_StartPag(gPag, , pagNext)

        End Select

        If blnContinue = True Then
            intKey = -1
            GoTo stp
        End If

    End Sub

    ''' <summary>
    ''' Clears the list, creates one row for each GMETRICA value from EU to EN and returns True once
    ''' rows exist. For example, with just EU and EN and gidMetrica matching EN, rows 0 and 1 are
    ''' built and idselect becomes 1.
    ''' </summary>
    Private Function GetMetrica(ByRef idselect As GMETRICA) As Boolean
        Dim cnt As Integer
        Dim blnFound As Boolean = False

        lstM.ItemsClear()
        ' Default taken from the ini entry when the current unit matches no row.
        idselect = gauIni(INIFILE.METRICA).IdDef
        ReDim aulstMdata(GMETRICA.EN)

        cnt = -1

        For val As GMETRICA = GMETRICA.EU To GMETRICA.EN
            cnt += 1
            blnFound = True
            aulstMdata(cnt).des = astrMetricaDes(val)
            aulstMdata(cnt).intdat = val

            ' Compares text forms, so it matches whatever type gidMetrica holds.
            If val.ToString = gidMetrica.ToString Then
                idselect = cnt
            End If
        Next

        lstM.ItemsAdd(aulstMdata)

        GetMetrica = blnFound


    End Function

End Module
