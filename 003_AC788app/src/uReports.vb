' Shows a read-only list built from AC788reports.csv in the application folder, with only an Esc
' button. uReports_Automa runs the same init, LAYOUT, USERINPUT and done cycle as the other pages.
' LAYOUT calls CtlSetup, then fills the ListBox through GetReports. If the file gives no lines or
' no displayable entries, an alarm is shown and control returns to gPagp. The ListBox is created
' anew in each LAYOUT and disposed in done.
Option Strict Off
Option Explicit On

Imports System.Drawing


Module uReports

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Control indices; BTNESC's value is also the key code USERINPUT waits for.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        last
    End Enum

    Private intSts As STS
    ''' <summary>
    ''' Replaced with a new ListBox every time CtlSetup runs.
    ''' </summary>
    Friend WithEvents lstReports As ListBox


    Private Function CtlSetup() As Integer

        app_InitCtls(CTL.last - 1)

        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = lng_Gets(IDS.Reports)
            app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)
        End With

        With gCtl.Ctl(CTL.BTNESC)
            .Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , _
            BTNHORMAP.ESC)
        End With


        lstReports = New ListBox
        With lstReports
            .Font = gFntCN10
            ' Dark green text.
            .ForeColor = Color.FromArgb(0, 100, 0)
            .Location = New System.Drawing.Point(2, 65)
            .Name = "lstReports"
            .Size = New System.Drawing.Size(316, 140)
            .TabIndex = 0
            ' Shown only once GetReports has produced at least one item.
            .Visible = False
        End With

        fMain.SuspendLayout()

        fMain.Controls.Add(lstReports)


        For cnt As CTL = 0 To CTL.last - 1
            gCtl.Ctl(cnt).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(cnt).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function


    Sub uReports_Automa(Optional ByVal intMode As Integer = AUTOMA_MODE.OUT2IN_TRIGGER, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Static intStsOld As Integer = AUTOMA_OLDSTS.excp
        Dim blnContinue As Boolean
        Dim blnFound As Boolean
        Dim intLine As Integer
        Dim intMsg As IOMSG
        Dim pagNext As PAG = PAG.init
        Dim intKey As Integer = -1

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
stp:
        blnContinue = False
        ' Pending UI messages are processed before each state runs.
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

                CtlSetup()

                gblnOnChangePag = False

                blnFound = GetReports()

                ' Both checks are needed: a file can have lines yet yield no items when every
                ' weight column is empty.
                If blnFound = True AndAlso lstReports.Items.Count > 0 Then
                    lstReports.Visible = True
                    lstReports.Focus()
                    intSts = STS.USERINPUT
                Else
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Nessun_report_disponibile), 2000)
                    blnContinue = True
                    intSts = STS.done
                    pagNext = app_GotoPag(gPagp)
                End If
            Case STS.USERINPUT

                ' Without a key, re-entering USERINPUT does nothing.
                If intKey > -1 Then

                    ' An open message box swallows the key, which only closes it.
                    If gblnMsgBoxView = True Then
                        app_MsgBox()
                        Exit Sub
                    End If

                    Select Case intKey

                        Case CTL.BTNESC

                            blnContinue = True
                            intSts = STS.done
                            pagNext = app_GotoPag(gPagp)

                    End Select

                End If

            Case STS.done

                fMain.Controls.Remove(lstReports)
                ' Controls from gCtl are not removed here; only the page's own ListBox is.
                If lstReports IsNot Nothing Then lstReports.Dispose()

                blnContinue = False

                If gblnMsgBoxView = True Then
                    app_MsgBox()
                End If

                If gblnPrgBarView = True Then
                    app_ProgressBar(False, PROGRESSTYP.SETUP)
                End If

                ' AUTOMA_EXIT ends this page's cycle; app_StartPag then switches to pagNext.
                intSts = AUTOMA_EXIT
                intStsOld = AUTOMA_OLDSTS.excp
                app_StartPag(gPag, , pagNext)

        End Select

        If blnContinue = True Then
            intKey = -1
            GoTo stp
        End If

    End Sub
    '
    '-----------------------------------------------
    Private Function GetReports() As Boolean
        ' Each line is read as ';'-separated fields: field 1 is a date split by '/', field 2 is
        ' appended as is, and fields 7 and 8 hold weights.
        Dim strLines() As String = Nothing, strCols() As String = Nothing
        Dim strDef As String
        Dim blnFound As Boolean = False
        Dim lng As Integer
        Dim ind As Integer
        Dim data As String
        Dim elm() As String

        lstReports.Items.Clear()

        ' Returns the number of lines read into strLines; zero or less leaves the list empty and
        ' the result False.
        lng = app_ReadTextFileInLines(App.strPath & "AC788reports.csv", strLines)
        If lng > 0 Then
            blnFound = True


            For ind = 0 To strLines.Length - 1

                strDef = ""

                ' Each line needs at least nine fields, and field 1 needs three '/' parts, or the
                ' indexing below throws.
                strCols = strLines(ind).Split(";")

                elm = strCols(1).Split("/")
                ' Reverses the date parts: a field "a/b/c" with time t becomes "c/b/a t".
                data = elm(2) & "/" & elm(1) & "/" & elm(0) & " " & strCols(2)

                ' The label is padded with dots to 20 characters so values line up, then the value
                ' is formatted as a weight followed by its unit.
                If strCols(7) <> "" Then
                    strDef = lng_Gets(IDS.Recuperati).PadRight(20, ".") & _
                        app_ValVideo(DIMENSION.PESOK, strCols(7)) & " " & app_GetsUdm(DIMENSION.PESOK)
                End If

                ' Each non-empty weight adds a three-item block: date, label and value, blank
                ' spacer. A line with both weights gives six items; a line with neither gives
                ' none.
                If strDef <> "" Then
                    lstReports.Items.Add(data)
                    lstReports.Items.Add(strDef)
                    lstReports.Items.Add(" ")

                End If

                strDef = ""

                If strCols(8) <> "" Then
                    strDef = lng_Gets(IDS.Caricati).PadRight(20, ".") & _
                        app_ValVideo(DIMENSION.PESOK, strCols(8)) & " " & app_GetsUdm(DIMENSION.PESOK)
                End If

                If strDef <> "" Then
                    lstReports.Items.Add(data)
                    lstReports.Items.Add(strDef)
                    lstReports.Items.Add(" ")

                End If
            Next

        End If

        ' True whenever the file had lines, even if no items were added.
        GetReports = blnFound


    End Function


End Module
