' Shows a page where the user checks and edits customer, make, model, plate, km and VIN, then
' passes the values on to the next page. wIntroproc_Automa is a state machine driven by repeated
' calls: INIT or GOTOSTS set the state, KEYPC passes a key, and inside one call the loop keeps
' stepping while a state asks to run again. The LAYOUT state calls CtlSetup, which prefills the
' fields from one of three sources (the Asanet service, the PelveBex vehicle data or the shared
' gastrCliente array) and places labels, inputs and three buttons on fMain. On Ok or Db the edited
' fields go back into gastrCliente, and in PelveBex mode also into gvehicleData with patch flags,
' before app_StartPag opens the page chosen by app_GotoPag.
Option Strict Off
Option Explicit On

Friend Module wIntroproc
    ' The codes the KEYPC automa gets here: the buttons' ids as app_OnKey maps Esc/Enter and the H1
    ' button, F2 (the key under H1) and F8 (STOP).
    Private Enum KEY
        CTLESC = CTL.BTNESC
        CTLOK = CTL.BTNOK
        CTLDB = CTL.BTNDB
        ''' <summary>
        ''' With Windows Forms key values F2 is 113 and F8 is 119, so they cannot collide with the
        ''' button ids 12 to 14 taken from CTL.
        ''' </summary>
        CTLH1 = Keys.F2
        CTLPWR = Keys.F8
    End Enum


    '|||||||||||||||||||
    '||||||||| CTL
    '|||||||||||||||||||
    ' local constants
    Private Const LAY_YBASE As Integer = 45     'Base Y
    ''' <summary>
    ''' With LAY_YBASE 45 and six rows per column, the row step is (205 - 45) \ 6 = 26 pixels.
    ''' </summary>
    Private Const LAY_YBOTTOM As Integer = 205  'Bottom Y
    Private Const LAY_NUMxCOL As Integer = 6   'Numero di controlli per colonna
    Private Const LAY_CTLDX As Integer = 3        'offset x controllo dati da label
    Private Const LAY_CTLX As Integer = 130        'Start X controllo
    ''' <summary>
    ''' Order matters: each even value is a label and the odd value after it is its input, which the
    ''' layout loop pairs by index; the buttons follow TXTVIN and last is the control count, 15.
    ''' </summary>
    Private Enum CTL
        LBLCLIENTEDES
        TXTCLIENTE
        LBLMARCADES
        TXTMARCA
        LBLMODELLODES
        TXTMODELLO
        LBLTARGADES
        TXTTARGA
        LBLKMDES
        TXTKM
        LBLVINDES
        TXTVIN
        BTNESC
        BTNDB
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Builds and shows every control of the page; the three prefill branches are exclusive, Asanet
    ''' taking precedence over PelveBex, and the result is always 0.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim lngRow As Integer
        Dim lngStep As Integer
        Dim lngCtl As Integer
        Dim i As Integer
        Dim k As Integer

        lngRow = LAY_YBASE
        lngStep = (LAY_YBOTTOM - lngRow) \ LAY_NUMxCOL

        ' Passes the highest index, 14, matching the 0 To CTL.last - 1 loop that later adds the
        ' controls to the form.
        app_InitCtls(CTL.last - 1)

        If gblnAsanetProcedure Then

            Dim marca As String = AsanetRunningService.marca
            ' The service's make string holds make and model separated by a line feed; with fewer
            ' than two parts both fields are left empty.
            Dim sps() As String = marca.Split(vbLf)
            If sps.Length > 1 Then
                lngCtl = CTL.TXTMARCA
                gCtl.Ctl(lngCtl).Text = sps(0)
                lngCtl = CTL.TXTMODELLO
                gCtl.Ctl(lngCtl).Text = sps(1)
            Else
                lngCtl = CTL.TXTMARCA
                gCtl.Ctl(lngCtl).Text = ""
                lngCtl = CTL.TXTMODELLO
                gCtl.Ctl(lngCtl).Text = ""
            End If
            lngCtl = CTL.TXTTARGA
            gCtl.Ctl(lngCtl).Text = AsanetRunningService.targa
            lngCtl = CTL.TXTKM
            gCtl.Ctl(lngCtl).Text = AsanetRunningService.km
            Dim op As String = AsanetRunningService.other_data
            ' other_data must hold at least three semicolon-separated fields, since indexes 1 and
            ' 2 are read in both branches; "A;B;C" gives "A B C", while ";B;C" gives "B C" with no
            ' leading space.
            sps = op.Split(";")
            If sps(0) <> "" Then
                lngCtl = CTL.TXTCLIENTE
                gCtl.Ctl(lngCtl).Text = sps(0) & " " & sps(1) & " " & sps(2)
            Else
                lngCtl = CTL.TXTCLIENTE
                gCtl.Ctl(lngCtl).Text = sps(1) & " " & sps(2)
            End If

        ElseIf gblnPelveBexIntroProc Then

            ' Null strings become empty so the text boxes get a value and the Ok handler compares
            ' edited text against a real string.
            If gvehicleData.name Is Nothing Then gvehicleData.name = ""
            If gvehicleData.surname Is Nothing Then gvehicleData.surname = ""
            If gvehicleData.make Is Nothing Then gvehicleData.make = ""
            If gvehicleData.model Is Nothing Then gvehicleData.model = ""
            If gvehicleData.plate Is Nothing Then gvehicleData.plate = ""
            ' A task is created when none is selected, so the user read here and in the Ok handler
            ' always has an object behind it.
            If gPelveBexSelectedTask Is Nothing Then
                gPelveBexSelectedTask = New PelveBexTask
                gPelveBexSelectedTask.user = ""
            ElseIf gPelveBexSelectedTask.user Is Nothing Then
                gPelveBexSelectedTask.user = ""
            End If

            lngCtl = CTL.TXTMARCA
            gCtl.Ctl(lngCtl).Text = gvehicleData.make
            lngCtl = CTL.TXTMODELLO
            gCtl.Ctl(lngCtl).Text = gvehicleData.model
            lngCtl = CTL.TXTTARGA
            gCtl.Ctl(lngCtl).Text = gvehicleData.plate
            lngCtl = CTL.TXTKM
            gCtl.Ctl(lngCtl).Text = gvehicleData.km
            lngCtl = CTL.TXTCLIENTE
            gCtl.Ctl(lngCtl).Text = gPelveBexSelectedTask.user

        Else

            lngCtl = CTL.TXTMARCA
            ' gastrCliente is indexed 0 customer, 1 make, 2 model, 3 plate, 4 km, 5 VIN; make,
            ' model and customer are shown for either database selection, plate and km only for
            ' the auto database.
            gCtl.Ctl(lngCtl).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(1), "")
            lngCtl = CTL.TXTMODELLO
            gCtl.Ctl(lngCtl).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(2), "")
            lngCtl = CTL.TXTTARGA
            gCtl.Ctl(lngCtl).Text = IIf(gblnDbAutoSelected, gastrCliente(3), "")
            lngCtl = CTL.TXTKM
            gCtl.Ctl(lngCtl).Text = IIf(gblnDbAutoSelected, gastrCliente(4), "")
            lngCtl = CTL.TXTCLIENTE
            gCtl.Ctl(lngCtl).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(0), "")

        End If

        lngCtl = CTL.LBLMARCADES
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Marca)
        lngCtl = CTL.LBLMODELLODES
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Modello)
        lngCtl = CTL.LBLTARGADES
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Targa)
        lngCtl = CTL.LBLKMDES
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Km)

        ' In PelveBex mode the customer field holds the operator, so its label changes, and the
        ' VIN comes from the vehicle data instead of gastrCliente.
        If gblnPelveBexIntroProc Then
            lngCtl = CTL.LBLCLIENTEDES
            gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Operator_)
            If gvehicleData.vin Is Nothing Then gvehicleData.vin = ""
            gCtl.Ctl(CTL.TXTVIN).Text = gvehicleData.vin
        Else
            lngCtl = CTL.TXTVIN
            gCtl.Ctl(lngCtl).Text = IIf(gblnDbAutoSelected, gastrCliente(5), "")
            lngCtl = CTL.LBLCLIENTEDES
            gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Cliente)
        End If

        lngCtl = CTL.LBLVINDES
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.VIN)

        For lngCtl = 0 To CTL.TXTVIN
            ' \ binds tighter than Mod, so each label and input pair shares a row: controls 0 and
            ' 1 sit at Y 45, 2 and 3 at 71, up to 10 and 11 at 45 + 5 * 26 = 175.
            lngRow = LAY_YBASE + (lngCtl \ 2 Mod LAY_NUMxCOL) * lngStep
            k = lngCtl Mod 2
            Select Case k
                Case 0 '0,3
                    app_LayoutAndSetCtl(lngCtl, CTLLAYOUTTYPE.DES, LAY_CTLDX, lngRow, 122)
                Case 1 '1.4
                    app_LayoutAndSetCtl(lngCtl, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, lngRow, 170)
            End Select
        Next
        CType(gCtl.Ctl(CTL.TXTKM).ctl, clsTxtMobile).IsNumeric = True

        lngCtl = CTL.BTNOK
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(lngCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        lngCtl = CTL.BTNDB
        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Db)
        app_LayoutAndSetCtl(lngCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H1)

        lngCtl = CTL.BTNESC

        gCtl.Ctl(lngCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(lngCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ' Layout is suspended while all fifteen controls are added, and ResumeLayout(False)
        ' resumes it without forcing an immediate layout pass.
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

        ' Only in PelveBex mode are the button states set here; Db is enabled when database
        ' analysis is on or no TecDoc type was found.
        If gblnPelveBexIntroProc Then
            gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
            If gblnPelveBexAnalisiDb Or Not gblnTecDocTypeFound Then
                gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True
            Else
                gCtl.Ctl(CTL.BTNDB).ctl.Enabled = False
            End If
        End If

        Return 0

    End Function
    '|||||||||||||||||||
    '||||||||| Page process
    '|||||||||||||||||||
    Private Enum STS
        init
        LAYOUT
        INPUTUSER
        done
    End Enum
    ''' <summary>
    ''' Current state, kept between calls so each call resumes where the last one stopped; -1 after
    ''' done matches no case, so calls do nothing until INIT or GOTOSTS.
    ''' </summary>
    Private intSts As STS
    Private strMsg As String
    Private bln As Boolean

    ''' <summary>
    ''' intParam is the target state for GOTOSTS, the key code for KEYPC and the message for
    ''' IOMESSAGE, with intOption as the message parameter.
    ''' </summary>
    Public Sub wIntroproc_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, _
                                    Optional ByVal intParam As Int32 = -1, _
                                    Optional ByVal intOption As Int32 = -1)

        Dim blnAgain As Boolean
        Dim nextPag As PAG = PAG.init
        Dim keyCode As Int32 = -1
        Dim msg As IOMSG = -1
        Dim prm As Int32 = -1
        ' Starting at -2, which no state equals, makes the first state of each visit appear in the
        ' debug log.
        Static stsold As Int32 = -2

        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = CType(intParam, STS)
        If intMode = AUTOMA.KEYPC Then keyCode = intParam
        If intMode = AUTOMA.IOMESSAGE Then msg = CType(intParam, IOMSG) : prm = intOption
        If msg > -1 Then io_DebugString("   !app wIntroproc MSG: " & msg.ToString, False)

        Do

            blnAgain = False
            If intSts <> stsold Then
                stsold = intSts
                io_DebugString("   #app wIntroproc STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                Case STS.init

                    ' Existing controls are removed before CtlSetup adds this page's, so leftovers
                    ' from the previous page do not remain.
                    app_TogliControlli(fMain)
                    blnAgain = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    CtlSetup()
                    gblnOnChangePag = False
                    gMultiEdit = True
                    gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus() 'focus on clienti ctrl
                    blnAgain = True

                    ' Receives the current texts of the six input controls.
                    If gblnIXTEVIOTask Then
                        app_GetTaskIXTEVIODetails(gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text, _
                                              gCtl.Ctl(CTL.TXTMARCA).ctl.Text, _
                                              gCtl.Ctl(CTL.TXTMODELLO).ctl.Text, _
                                              gCtl.Ctl(CTL.TXTTARGA).ctl.Text, _
                                              gCtl.Ctl(CTL.TXTKM).ctl.Text, _
                                              gCtl.Ctl(CTL.TXTVIN).ctl.Text)
                    End If

                    intSts = STS.INPUTUSER

                Case STS.INPUTUSER

                    ' Without a key this state just returns, keeping the page waiting for the next
                    ' KEYPC call.
                    If keyCode > -1 Then

                        ' Static, so the counter survives calls and visits: the first key signs
                        ' "I01", the tenth "I10", and the hundredth "I100" since PadLeft never
                        ' truncates.
                        Static lngStep As Int32 = 1
                        app_PageSign("I" & CStr(lngStep).PadLeft(2, "0"))
                        lngStep += 1
                        Select Case keyCode

                            Case KEY.CTLESC
                                ' Esc does nothing while its button is disabled; otherwise all six
                                ' shared fields are cleared and the leave is flagged as a user
                                ' abort.
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True Then
                                    gastrCliente(0) = ""
                                    gastrCliente(0) = ""
                                    gastrCliente(1) = ""
                                    gastrCliente(2) = ""
                                    gastrCliente(3) = ""
                                    gastrCliente(4) = ""
                                    gastrCliente(5) = ""
                                    blnAgain = True
                                    intSts = STS.done
                                    nextPag = app_GotoPag(gPagp)
                                    gblnAbortUser = True
                                End If

                            Case KEY.CTLOK
                                bln = True
                                If gPagp = PAG.DIAGNOSI Then
                                    ' For diagnosis a vehicle from the auto database is required,
                                    ' and a database file named exactly dbtruck.db is refused too;
                                    ' Exit Sub keeps the state at INPUTUSER so the user can retry.
                                    If Not gblnDbAutoSelected Or System.IO.Path.GetFileName(gstrNfDb) = "dbtruck.db" Then
                                        strMsg = lng_Gets(IDS.Selezionare_veicolo)
                                        app_MsgBox(True, MSGBOXTYP.INFO, strMsg, 2000, False, "")
                                        Exit Sub
                                    End If
                                End If
                                If bln Then
                                    blnAgain = True
                                    intSts = STS.done
                                    nextPag = app_GotoPag(gPagp)
                                    If gblnPelveBexIntroProc Then
                                        gvehicleData.operator_ = gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text.TrimEnd(" ")
                                        ' The operator patch is flagged only when the trimmed
                                        ' edited name differs from the task's user.
                                        gPelvebex.FlagSendPatchOperator = IIf(gPelveBexSelectedTask.user <> gvehicleData.operator_, True, False)
                                        gPelvebex.FlagSendPatchVehicle = False
                                        ' Each vehicle field is compared after trimming trailing
                                        ' spaces; any change sets the vehicle patch flag and
                                        ' stores the new value.
                                        Dim line As String = gCtl.Ctl(CTL.TXTMARCA).ctl.Text.TrimEnd(" ")
                                        If gvehicleData.make <> line Then
                                            gPelvebex.FlagSendPatchVehicle = True
                                            gvehicleData.make = line
                                        End If

                                        line = gCtl.Ctl(CTL.TXTMODELLO).ctl.Text.TrimEnd(" ")
                                        If gvehicleData.model <> line Then
                                            gPelvebex.FlagSendPatchVehicle = True
                                            gvehicleData.model = line
                                        End If

                                        line = gCtl.Ctl(CTL.TXTTARGA).ctl.Text.TrimEnd(" ")
                                        If gvehicleData.plate <> line Then
                                            gPelvebex.FlagSendPatchVehicle = True
                                            gvehicleData.plate = line
                                        End If

                                        line = gCtl.Ctl(CTL.TXTVIN).ctl.Text.TrimEnd(" ")
                                        If gvehicleData.vin <> line Then
                                            gPelvebex.FlagSendPatchVehicle = True
                                            gvehicleData.vin = line
                                        End If
                                        ' The text is parsed to Integer here, and text that does
                                        ' not parse keeps the stored km. The km field is set
                                        ' numeric during setup for this conversion.
                                        Dim mileage As Integer
                                        If Not Integer.TryParse(gCtl.Ctl(CTL.TXTKM).ctl.Text.TrimEnd(" "), mileage) Then mileage = gvehicleData.km
                                        ' A stored km of 1200 with "1500" typed flags a mileage
                                        ' patch and stores 1500, while "abc" keeps 1200 and leaves
                                        ' the flag off.
                                        gPelvebex.FlagSendPatchMileage = IIf(mileage <> gvehicleData.km, True, False)
                                        gvehicleData.km = mileage

                                    End If
                                    ' All six edited values are copied in every mode, so the next
                                    ' page reads them from gastrCliente.
                                    gastrCliente(0) = gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text.TrimEnd(" ")
                                    gastrCliente(1) = gCtl.Ctl(CTL.TXTMARCA).ctl.Text.TrimEnd(" ")
                                    gastrCliente(2) = gCtl.Ctl(CTL.TXTMODELLO).ctl.Text.TrimEnd(" ")
                                    gastrCliente(3) = gCtl.Ctl(CTL.TXTTARGA).ctl.Text.TrimEnd(" ")
                                    gastrCliente(4) = gCtl.Ctl(CTL.TXTKM).ctl.Text.TrimEnd(" ")
                                    gastrCliente(5) = gCtl.Ctl(CTL.TXTVIN).ctl.Text.TrimEnd(" ")
                                End If


                            ' The Db button and F2 both open the database browser; only customer,
                            ' plate, km and VIN are copied, so make and model keep their previous
                            ' values in gastrCliente.
                            Case KEY.CTLDB, KEY.CTLH1
                                If gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True Then
                                    gastrCliente(0) = gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text.TrimEnd(" ")
                                    gastrCliente(3) = gCtl.Ctl(CTL.TXTTARGA).ctl.Text.TrimEnd(" ")
                                    gastrCliente(4) = gCtl.Ctl(CTL.TXTKM).ctl.Text.TrimEnd(" ")
                                    gastrCliente(5) = gCtl.Ctl(CTL.TXTVIN).ctl.Text.TrimEnd(" ")
                                    gblnBrowseDbRequest = True
                                    blnAgain = True
                                    intSts = STS.done
                                    nextPag = app_GotoPag(gPagp)
                                End If

                            Case KEY.CTLPWR
                                ' STOP only clears the abort flag and stays on this page, as
                                ' blnAgain remains false.
                                gblnAbortUser = False

                        End Select

                    End If

                ' Any message box or progress bar still on screen is removed before the next page
                ' starts.
                Case STS.done
                    blnAgain = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP) 'remove progress bar from screen
                    End If

                    intSts = -1
                    ' Resetting stsold makes the next visit log its first state again.
                    stsold = -2
                    app_StartPag(gPag,, nextPag)

            End Select

            If Not blnAgain Then Exit Do

            ' The key is cleared after the first pass, so a state entered by looping cannot handle
            ' the same key twice.
            keyCode = -1

        Loop

    End Sub

End Module
