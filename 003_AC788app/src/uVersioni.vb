' Builds and runs a page that lists version information for the product, hardware, OS, framework,
' application, libraries, database, an optional installer and the language DLLs. uVersioni_Automa
' is a state machine driven by repeated calls. On layout it creates the controls with CtlSetup,
' fills the label and file-path table with SetupPage, then reads the values with GetVersions and
' shows them in a list. Module rows of auVersioni come first in MODULI order, and language rows
' follow from intModuliTot, so SetupPage must run before GetVersions. Pressing OK, or a failed
' read, removes the list and returns to the previous page.
Option Explicit On

Module uVersioni

#Region "Enum"
    ''' <summary>
    ''' States of the page automaton, stepped in this order; init chains straight into LAYOUT within
    ''' one call.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Indexes into gCtl.Ctl; last serves as the control count when allocating and adding them.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Each value is the row index of that module in auVersioni and fixes display order; INSTALLER
    ''' is the one optional row and must sit just before last, because intModuliTot is derived from
    ''' its position.
    ''' </summary>
    Private Enum MODULI
        PRODUCT
        HW
        OS
        OS_TIMESTAMP
        FRAMEWORK
        APPLICAZIONE
        LIBRERIA
        GPIO
        ADCIO
        PRNIO
        PLAYER
        DB
        INSTALLER
        last
    End Enum
#End Region

#Region "Structure"
    ''' <summary>
    ''' des is the shown label, nf the file whose version is read (empty when the value comes from
    ''' elsewhere), val the shown value.
    ''' </summary>
    Private Structure UDT_VERSION
        Dim des As String
        Dim val As String
        Dim nf As String
    End Structure
#End Region


#Region "Declare"
    ''' <summary>
    ''' Set to INT_NULL by done; a call with intMode 1 restarts the page at init.
    ''' </summary>
    Private intSts As STS
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Sized for every module plus every language; SetupPage shrinks it by one when the installer
    ''' is absent.
    ''' </summary>
    Private auVersioni(MODULI.last + LNGG.last - 1) As UDT_VERSION
    ''' <summary>
    ''' Rows handed to lstM, rebuilt from index 0 on every GetVersions call.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Number of module rows (13 with the installer, 12 without) and the index of the first
    ''' language row.
    ''' </summary>
    Private intModuliTot As Integer
#End Region

#Region "SetupPage"
    ''' <summary>
    ''' Any val set here is overwritten, because GetVersions first marks every module row with an
    ''' asterisk.
    ''' </summary>
    Private Sub SetupPage()
        Dim mod_ As MODULI
        Dim lngIdx As LNGG

        mod_ = MODULI.PRODUCT
        auVersioni(CInt(mod_)).des = (mod_).ToString & " Version"
        auVersioni(CInt(mod_)).nf = ""
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.HW
        auVersioni(CInt(mod_)).des = (mod_).ToString & " Version"
        auVersioni(CInt(mod_)).nf = ""
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.OS
        auVersioni(CInt(mod_)).des = lng_Gets(IDS.OS) & " " & App.strPlatform
        auVersioni(CInt(mod_)).nf = ""
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.OS_TIMESTAMP
        auVersioni(CInt(mod_)).des = "OS TS"
        auVersioni(CInt(mod_)).nf = ""
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.FRAMEWORK
        auVersioni(CInt(mod_)).des = "Framework"
        auVersioni(CInt(mod_)).nf = ""
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.APPLICAZIONE
        auVersioni(CInt(mod_)).des = lng_Gets(IDS.Applicazione)
        auVersioni(CInt(mod_)).nf = App.strPath & App.strName & ".exe"
        auVersioni(CInt(mod_)).val = App.strVersion

        mod_ = MODULI.LIBRERIA
        auVersioni(CInt(mod_)).des = lng_Gets(IDS.Libreria)
        auVersioni(CInt(mod_)).nf = App.strPath & "AC788lib.dll"
        auVersioni(CInt(mod_)).val = gstrRelDll

        mod_ = MODULI.GPIO
        auVersioni(CInt(mod_)).des = lng_Gets(IDS.Libreria) & " GPIO"
        auVersioni(CInt(mod_)).nf = App.strPath & "AC788pro_io.dll"
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.ADCIO
        auVersioni(CInt(mod_)).des = lng_Gets(IDS.Libreria) & " ADC"
        auVersioni(CInt(mod_)).nf = App.strPath & "AC788pro_adc.dll"
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.PRNIO
        auVersioni(CInt(mod_)).des = lng_Gets(IDS.Libreria) & " PRN"
        auVersioni(CInt(mod_)).nf = App.strPath & "AC788pro_MiniPlus.dll"
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.PLAYER
        auVersioni(CInt(mod_)).des = "Player"
        auVersioni(CInt(mod_)).nf = App.strPath & "player.exe"
        auVersioni(CInt(mod_)).val = ""

        mod_ = MODULI.DB
        auVersioni(CInt(mod_)).des = "European DB"
        auVersioni(CInt(mod_)).nf = ""
        auVersioni(CInt(mod_)).val = ""

        ' Without the installer file mod_ still holds DB, so the count stops after DB at 12 rows.
        If System.IO.File.Exists("\SDMemory\updAC788.exe") Then
            mod_ = MODULI.INSTALLER
            auVersioni(CInt(mod_)).des = "Installer"
            auVersioni(CInt(mod_)).nf = "\SDMemory\updAC788.exe"
            auVersioni(CInt(mod_)).val = ""
            intModuliTot = CInt(mod_) + 1
        Else
            intModuliTot = CInt(mod_) + 1
        End If

        ' The upper bound is intModuliTot + LNGG.last - 1, so with the installer the size is
        ' unchanged, and without it the last slot is dropped and language rows start right after
        ' DB.
        ReDim Preserve auVersioni(CInt(intModuliTot + LNGG.last - 1))

        uLingue.SetupPageLngg()
        ' SetupPageLngg must fill gastrLnggDes first; each nf is the DLL named after the
        ' lowercased language enum name.
        For lngIdx = LNGG.IT To LNGG.last - 1
            auVersioni(CInt(intModuliTot + lngIdx)).des = uLingue.gastrLnggDes(lngIdx)
            auVersioni(CInt(intModuliTot + lngIdx)).nf = App.strPath & (lngIdx).ToString.ToLower & ".dll"
            auVersioni(CInt(intModuliTot + lngIdx)).val = gstrRelDll
        Next
    End Sub
#End Region

#Region "Controls Setup & Update"
    ''' <summary>
    ''' Places the title and OK controls and creates the list hidden; LAYOUT shows it only after
    ''' GetVersions succeeds.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        app_InitCtls(CInt(CTL.last) - 1)

        i = CInt(CTL.LBLTITLE)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Versioni)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        i = CInt(CTL.BTNOK)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)

        lstM = New clsLstMobile()
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font("Arial", 12, FontStyle.Bold)
        lstM.FontMini = New Font("Courier New", 9, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Green
        lstM.ColorBackSel = gColBackButton
        lstM.Grid = True
        lstM.HeightItem = 20
        lstM.LeftTextItem = 1
        lstM.Location = New Point(5, 63)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False

        ' Layout is suspended while the list and every CTL control are added, then resumed without
        ' forcing a pass.
        fMain.SuspendLayout()
        ' add
        fMain.Controls.Add(lstM)

        For i = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function
#End Region

#Region "AUTOMA"
    ''' <summary>
    ''' intMode 1 restarts at init, 2 forces the state in intParam, 3 passes a pressed control
    ''' index, 4 an IO event code. The loop repeats while a state sets lblocked; otherwise the call
    ''' returns and the next call continues from intSts.
    ''' </summary>
    Sub uVersioni_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = INT_NULL, Optional ByVal intOption As Integer = INT_NULL)
        ' Last logged state; -2 matches no state, so the first pass always logs, and done resets
        ' it.
        Static intSubSts As Integer = -2

        Dim iRet As Integer
        Dim lRet As Integer
        Dim EvCode As IOMSG
        Dim mod_ As MODULI
        Dim lblocked As Boolean
        Dim pagelast As PAG

        pagelast = PAG.init

        iRet = INT_NULL
        EvCode = INT_NULL
        lRet = INT_NULL

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            iRet = intParam
        End If
        If intMode = 4 Then
            EvCode = CType(intParam, IOMSG)
            lRet = intOption

        End If

        Do
            lblocked = False

            System.Windows.Forms.Application.DoEvents()

            If intSts <> intSubSts Then
                intSubSts = CInt(intSts)
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain, False)
                    lblocked = True

                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False

                    SetupPage()

                    If GetVersions(mod_) Then
                        lstM.Visible = True

                        ' GetVersions never writes its ByRef parameter, so mod_ keeps its default
                        ' of zero, and the first row is selected and scrolled into view.
                        lstM.SelectedIndex = CInt(mod_)
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.USERINPUT

                    Else
                        ' On failure the page goes to done in the same call and then back to
                        ' gPagp.
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati), 2000, False, "")
                        lblocked = True
                        intSts = STS.done
                        pagelast = app_GotoPag(gPagp)

                    End If

                Case STS.USERINPUT
                    If iRet > INT_NULL Then
                        ' While a message box is open, a press only closes the box and is not
                        ' acted on.
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Sub
                        End If

                        Select Case iRet

                            Case CTL.BTNOK
                                lblocked = True
                                intSts = STS.done
                                pagelast = app_GotoPag(gPagp)

                        End Select

                    End If
                Case STS.done
                    ' CtlSetup creates a new list each time, so this one is removed and disposed
                    ' before the next page starts.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    lblocked = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    ' With both states cleared, the next start with intMode 1 logs its first state
                    ' again.
                    intSts = INT_NULL
                    intSubSts = -2

                    app_StartPag(CInt(gPag), -1, CInt(pagelast))

            End Select

            If Not lblocked Then Exit Do

            ' Clearing iRet means a control index is handled once, not again after a chained step.
            iRet = INT_NULL

        Loop

    End Sub

    ''' <summary>
    ''' Reads each module row, then each language row whose DLL exists, and loads them into lstM in
    ''' table order. Returns True once the first module row is reached. Any exception is swallowed
    ''' and skips loading the list, and the result is False only if the exception came before that
    ''' row.
    ''' </summary>
    Private Function GetVersions(ByRef idselect As LNGG) As Boolean
        Dim app_major As Integer
        Dim app_minor As Integer
        Dim iRet As Integer
        Dim mod_ As MODULI
        Dim lngIdx As LNGG
        Dim fn_ret As Boolean
        Dim n As Integer
        Dim msg As String
        Dim ver As System.Version = Nothing
        Dim vstr() As String
        Dim col() As String
        Dim dbversion As String
        Dim strRelDb As String
        Try

            fn_ret = False

            lstM.ItemsClear()

            n = -1

            For mod_ = 0 To intModuliTot - 1

                fn_ret = True
                ' Cleared per row, so only rows that set it here (OS and file versions) are
                ' formatted below.
                ver = Nothing

                ' The asterisk remains when a source yields nothing, e.g. OS TS with no osversion
                ' file.
                auVersioni(CInt(mod_)).val = "*"

                If auVersioni(CInt(mod_)).nf = "" Then
                    Select Case mod_

                        Case MODULI.PRODUCT

                            msg = app_GetProductVersion(app_major, app_minor)
                            auVersioni(CInt(mod_)).val = "-1"
                            ' Both parts must be non-negative: 3 and 12 give 3.12 and take the
                            ' returned text as the label; otherwise -1 remains.
                            If app_major > -1 And app_minor > -1 Then
                                auVersioni(CInt(mod_)).val = CStr(app_major) & "." & CStr(app_minor)
                                auVersioni(CInt(mod_)).des = msg
                            End If

                        Case MODULI.HW
                            msg = ""
                            iRet = io_IoUtility(IOUTILITY.UTY_HWVERSION, msg, 1, 1, 1)
                            auVersioni(CInt(mod_)).val = msg

                        Case MODULI.OS
                            ver = ce_GetOSVersion()

                        Case MODULI.OS_TIMESTAMP
                            If System.IO.File.Exists("\Windows\osversion") Then
                                msg = app_ReadTextFile("\Windows\osversion", True)
                                ' Split always returns at least one piece, so vstr(0) exists. Line
                                ' two, minus its first character (the LF of a CR-LF ending), is
                                ' the value, and line three holds a time. Fewer than three pieces
                                ' blank the value.
                                vstr = msg.Split(Chr(13))

                                iRet = vstr.Length
                                If iRet >= CInt(0) Then
                                    auVersioni(CInt(mod_)).des = auVersioni(CInt(mod_)).des & " " & vstr(0)
                                End If
                                If iRet >= CInt(3) Then
                                    auVersioni(CInt(mod_)).val = Mid(vstr(1), 2)
                                    msg = Mid(vstr(2), 2)
                                    ' Split on dot, or on colon when that gives under two parts: a
                                    ' third line holding 14.05 appends " 14:05". A single part
                                    ' appends the localized error text, and non-numeric parts
                                    ' append nothing.
                                    col = msg.Split(Chr(46))
                                    If col.Length < CInt(2) Then
                                        col = msg.Split(Chr(58))
                                    End If
                                    If col.Length >= CInt(2) Then
                                        If app_IsNumericString(col(0)) And app_IsNumericString(col(1)) Then
                                            auVersioni(CInt(mod_)).val = auVersioni(CInt(mod_)).val & " " & col(0) & ":" & col(1)
                                        End If
                                    Else
                                        auVersioni(CInt(mod_)).val = auVersioni(CInt(mod_)).val & " " & lng_Gets(IDS.Errato)
                                    End If
                                Else
                                    auVersioni(CInt(mod_)).val = ""
                                End If
                            End If

                        Case MODULI.FRAMEWORK
                            auVersioni(CInt(mod_)).val = App.strFwVersion

                        Case MODULI.APPLICAZIONE

                        Case MODULI.LIBRERIA

                        Case MODULI.GPIO

                        Case MODULI.ADCIO

                        Case MODULI.PRNIO

                        Case MODULI.PLAYER

                        Case MODULI.DB

                            dbversion = "-"
                            strRelDb = ""
                            If System.IO.File.Exists(App.strPath & "dbecold.db") Then
                                If db_ReadHeader(App.strPath & "dbecold.db", gidLngg) = 0 Then
                                    ' The header stores the version with one decimal digit, so 23
                                    ' shows as 2.3; the type id is added only when the header read
                                    ' returns 0, otherwise the value stays "-".
                                    dbversion = (uHead.VersioneDB \ CULng(10)).ToString & "." & (uHead.VersioneDB Mod CULng(10)).ToString
                                    strRelDb = " (Id=" & CStr(uHead.TypeDB) & ")"
                                End If
                            End If

                            auVersioni(CInt(mod_)).des = auVersioni(CInt(mod_)).des & strRelDb
                            auVersioni(CInt(mod_)).val = dbversion

                    End Select
                Else
                    ' Shown when no file version can be read: "-" for the player, 0.0.0.-1 for the
                    ' others.
                    If mod_ = MODULI.PLAYER Then
                        auVersioni(CInt(mod_)).val = "-"
                    Else
                        auVersioni(CInt(mod_)).val = "0.0.0.-1"
                    End If

                    ver = ce_GetFileVersion(auVersioni(CInt(mod_)).nf)

                End If

                If Not IsNothing(ver) Then
                    auVersioni(CInt(mod_)).val = _
                        ver.Major.ToString & _
                        "." & ver.Minor.ToString & _
                        "." & ver.Build.ToString & _
                        "." & ver.Revision.ToString

                End If

                n += 1
                ' Resizing to exactly n drops any rows left from an earlier call.
                ReDim Preserve aulstMdata(n)
                aulstMdata(n).des = auVersioni(CInt(mod_)).des
                aulstMdata(n).dat = auVersioni(CInt(mod_)).val

            Next

            For lngIdx = LNGG.IT To LNGG.last - 1
                ' A missing language DLL gets no row at all, while module rows are always listed.
                If System.IO.File.Exists(auVersioni(CInt(intModuliTot + lngIdx)).nf) Then
                    ver = Nothing

                    auVersioni(CInt(intModuliTot + lngIdx)).val = "0.0.0.-1"
                    ver = ce_GetFileVersion(auVersioni(CInt(intModuliTot + lngIdx)).nf)

                    If Not IsNothing(ver) Then
                        auVersioni(CInt(intModuliTot + lngIdx)).val = _
                        ver.Major.ToString & _
                        "." & ver.Minor.ToString & _
                        "." & ver.Build.ToString & _
                        "." & ver.Revision.ToString
                    End If

                    n += 1
                    ReDim Preserve aulstMdata(n)
                    aulstMdata(n).des = auVersioni(CInt(intModuliTot + lngIdx)).des
                    aulstMdata(n).dat = auVersioni(CInt(intModuliTot + lngIdx)).val

                End If
            Next

            ' The list is filled only after both loops have finished.
            lstM.ItemsAdd(aulstMdata)

        Catch ex As Exception

        End Try

        Return fn_ret
    End Function

#End Region

End Module
