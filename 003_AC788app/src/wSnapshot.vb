' Runs a page that lists four analog channels (ADCVAL.P2_SEPARATORE, P1_LP, P3_BOMBOLA,
' T3_BOMBOLA) in a clsLstMobile list and keeps each row's live reading and its observed minimum
' and maximum up to date. wSnapshot_Automa is the single entry point. It is a state machine that
' moves through init, LAYOUT, USERINPUT and done. In LAYOUT, CtlSetup builds the controls and
' Setup_IoAna fills the parallel arrays aulstMdata and auPeak, which share one index per row. In
' USERINPUT, clicks toggle rows and ADCVALUECHANGED messages rewrite the matching row.
' OnEvent_AppLayout is registered in CtlSetup and unregistered in done, both only when gidMetrica
' is GMETRICA.EN.
Option Strict Off
Option Explicit On
Imports CodeBetter.Json
Imports System.Math


Imports System.Reflection

Imports AC788app.modApp
Imports AC788app.modAppLayout
Imports AC788app.modLingue


Module wSnapshot


    ''' <summary>
    ''' Persists between calls to wSnapshot_Automa; done sets it to -1, so later calls without
    ''' AUTOMA_CMD.INIT match no state and do nothing.
    ''' </summary>
    Private intSts As STS

    Private lstM As clsLstMobile

    ''' <summary>
    ''' Row data and peak trackers are indexed alike: row i of the list uses aulstMdata(i) and
    ''' auPeak(i), and both are sized together in Setup_IoAna.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    Private auPeak() As UDT_PEAK

    Private Structure UDT_PEAK
        Dim min As Integer
        Dim max As Integer
    End Structure


    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK

        last
    End Enum
    Private Enum STS
        init
        LAYOUT
        USERINPUT

        done
    End Enum


    Private Const LAY_SPUNTAW As Integer = 20
    Private Const LAY_SPUNTAX As Integer = 10


    Private Const LAY_MENUYBASE As Integer = 60
    Private Const LAY_MENUYBOTTOM As Integer = 210
    Private Const LAY_MENUNUMxCOL As Integer = 5

    Private Const LAY_MENUHCTL As Integer = 20
    Private Const LAY_MENUWCTL As Integer = 50
    Private Const LAY_MENUXCTL As Integer = 30
    Private Const LAY_MENUXPIC As Integer = 5
    Private Const LAY_MENUHPIC As Integer = 20
    Private Const LAY_MENUWPIC As Integer = 20

    Private y0 As Integer
    Private y1 As Integer
    Private h0 As Integer
    Private h1 As Integer
    Private w As Integer
    Private l0 As Integer
    Private t0 As Integer
    Private w0 As Integer
    ''' <summary>
    ''' Holds an ADCVAL channel id: the last clicked row's channel or the channel of the last
    ''' ADCVALUECHANGED message, though Setup_IoAna first stores a list index (0) in it.
    ''' </summary>
    Private idIoAdc As ADCVAL


    ''' <summary>
    ''' Handles EVNT.UDMPRESSIONI by writing the unit text app_GetsUdm(param1) into the fourth field
    ''' of one list row, keeping the row's value, type and raw value.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Dim i As Integer

        Select Case code
            Case EVNT.UDMPRESSIONI
                ' Maps param2 to a row in Setup_IoAna order: 0 to row 2 (P3_BOMBOLA), 1 to row 0
                ' (P2_SEPARATORE), 2 to row 1 (P1_LP); any other value leaves i at 0.
                Select Case param2
                    Case 0 : i = 2
                    Case 1 : i = 0
                    Case 2 : i = 1

                End Select

                lstM.ItemTriploModify(i, aulstMdata(i).dat, aulstMdata(i).itemtype, aulstMdata(i).dat1, app_GetsUdm(param1))

        End Select
    End Sub

    ''' <summary>
    ''' Builds the title and the Esc and Ok buttons plus the hidden list, attaches them to fMain,
    ''' and hooks the unit-change event; it must run before Setup_IoAna, which fills lstM.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim ictl As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' Row height from the menu band: (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        '-------------------------------------------------
        '	crea i controlli
        '-------------------------------------------------
        app_InitCtls(CTL.last - 1)

        ictl = CTL.LBLTITLE
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Istantanea)
        Call app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 32, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1)

        ictl = CTL.BTNESC
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)

        ictl = CTL.BTNOK
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)


        '-----------------------------
        lstM = New clsLstMobile
        ' The list stays hidden here and is made visible in the LAYOUT state only after its rows
        ' have been added.
        With lstM
            .Triplo() = True
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New System.Drawing.Font("Arial", 11, System.Drawing.FontStyle.Bold)
            .FontMini = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Bold)
            .ForeColor = Color.Black

            .Grid() = True
            .HeightItem = 26
            .LeftTextItem() = 1
            .Location() = New System.Drawing.Point(5, 53)
            .Name = "lstM"
            .ScrollVerticalVisible() = True
            .SelectedIndex = -1
            .Size() = New System.Drawing.Size(310, 155)
            .Text = ""
            .TopTextItem() = 0
            .TriploWidth1 = 220
            .TriploWidth2 = LAY_MENUYBASE
            .TriploBackcolor2 = System.Drawing.Color.White
            .ForeColor = System.Drawing.Color.Black
            .TriploForecolor2 = System.Drawing.Color.Blue
            .TriploFont2 = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Bold)
            .TriploFont3 = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Regular)
            .StandardTextAlignHor() = System.Drawing.StringAlignment.Near
            .Visible = False
            .MagnifyColor = .ForeColor
        End With


        ' Layout is suspended so that adding the list and the three controls happens as one batch.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)

        ' Runs from 0 to CTL.last - 1, which covers LBLTITLE, BTNESC and BTNOK.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible() = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i

        fMain.ResumeLayout(False)

        ' Registered under the same condition that done uses to unregister, so the handler is only
        ' live while the page exists.
        If (gidMetrica = GMETRICA.EN) Then
            Call app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If
    End Function


    ''' <summary>
    ''' intMode selects the command: INIT restarts the machine, SET_STATUS forces intSts to
    ''' intParam, USERINPUT passes a message code, MSGIO passes an IO message with its channel id in
    ''' intOption; any other mode just runs the current state.
    ''' </summary>
    Public Sub wSnapshot_Automa(Optional ByVal intMode As Integer = modApp.AUTOMA_CMD.RUN, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim blnEvent As Boolean
        Dim intStsprec As Integer
        ' Starts at -2, which no state uses, so the first pass always logs; done resets it to -2
        ' for the next visit.
        Static intStsold As Integer = -2
        Dim EnCodePag As modApp.PAG = PAG.init
        Dim intMsg As Integer
        Dim EnMsgIo As IOMSG
        Dim ival As Integer
        Dim lastItemId As Integer

        intMsg = -1
        EnMsgIo = -1
        ival = -1
        lastItemId = -1

        '-----------------------------------------------
        ' imposta variabili di stato
        If intMode = modApp.AUTOMA_CMD.INIT Then intSts = STS.init
        If intMode = modApp.AUTOMA_CMD.SET_STATUS Then intSts = intParam
        If intMode = modApp.AUTOMA_CMD.USERINPUT Then intMsg = intParam
        If intMode = modApp.AUTOMA_CMD.MSGIO Then
            EnMsgIo = intParam
            lastItemId = intOption
        End If

        '-----------------------------------------------
        '   gestisce gli stati
Riprova:
        ' A state that sets blnEvent loops back here with intMsg cleared, so init runs straight on
        ' into LAYOUT, and Ok runs straight on into done, within the same call.
        blnEvent = False

        Application.DoEvents()

        If intSts <> intStsold Then
            intStsprec = intStsold
            intStsold = intSts
            io_DebugString("   #app STS: " & intSts.ToString, False)
        End If

        Select Case intSts

            Case STS.init
                '----- nasconde i pulsanti del layout
                app_TogliControlli(fMain, False)
                blnEvent = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False
                intSts = STS.USERINPUT

                ' Must come before ResetPeak, because Setup_IoAna is what sizes auPeak; it also
                ' sets idIoAdc to 0, which is then used as the selected list index.
                Setup_IoAna(idIoAdc)
                ResetPeak(-1)

                lstM.SelectedIndex = idIoAdc
                lstM.ItemVisible(lstM.SelectedIndex)
                lstM.Visible = True
                lstM.Focus()

                io_GoProcedure(IOPROC.SERVICE, 0)

            Case STS.USERINPUT
                Select Case intMsg
                    Case Is > -1
                        Select Case intMsg
                            ' Message 1 leaves the page; EnCodePag keeps the target code across
                            ' the GoTo, because done runs in the same call and passes it to
                            ' app_StartPag.
                            Case 1
                                blnEvent = True
                                intSts = STS.done
                                EnCodePag = modApp.app_GotoPag(gPagp)

                            Case 2
                                ' CLICK
                                With lstM
                                    ival = .SelectedIndex
                                    idIoAdc = aulstMdata(ival).intdat

                                    ' A click flips the row between STANDARD_SUPPLEMENTARE
                                    ' (monitored) and NOACTIVE_SUPPLEMENTARE, and redraws it with
                                    ' empty third and fourth fields.
                                    aulstMdata(ival).itemtype = IIf(aulstMdata(ival).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE, LSTITEM.NOACTIVE_SUPPLEMENTARE, LSTITEM.STANDARD_SUPPLEMENTARE)
                                    lstM.ItemTriploModify(ival, aulstMdata(ival).dat, aulstMdata(ival).itemtype, "", "")

                                    ' Only turning a row on clears its peaks, so a row restarts
                                    ' its min/max from the first new sample; turning it off keeps
                                    ' the stored peaks.
                                    If aulstMdata(ival).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                                        ' inizio monitoraggio
                                        ResetPeak(ival)
                                    End If

                                    ' Sent on every click, both on and off, with the row's channel
                                    ' id.
                                    io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdc)

                                End With

                        End Select

                End Select

                Select Case EnMsgIo


                    Case IOMSG.ADCVALUECHANGED
                        ' For ADCVALUECHANGED, intOption carries the channel id; it is reused
                        ' below as a flag.
                        idIoAdc = intOption

                        'cerca l'elemento da modificare
                        For ival = 0 To aulstMdata.Length - 1
                            If aulstMdata(ival).intdat = idIoAdc Then
                                Exit For
                            End If
                        Next

                        ' When no row has that channel, the loop ends with ival equal to the array
                        ' length and the message is ignored.
                        If ival >= 0 And ival < aulstMdata.Length Then
                            aulstMdata(ival).dat = io_AdcValGets(idIoAdc)
                            aulstMdata(ival).dat1 = gauAdc(idIoAdc).a
                            lstM.ItemTriploModify(ival, aulstMdata(ival).dat, aulstMdata(ival).itemtype, aulstMdata(ival).dat1, "")

                            intOption = -1
                            ' Peaks start at +2^24 and -2^24, so the first sample (for example
                            ' 500) sets both min and max to 500; intOption ends as 0 if only min
                            ' moved, or 1 if max moved.
                            If gauAdc(idIoAdc).a < auPeak(ival).min Then auPeak(ival).min = gauAdc(idIoAdc).a : intOption = 0
                            If gauAdc(idIoAdc).a > auPeak(ival).max Then auPeak(ival).max = gauAdc(idIoAdc).a : intOption = 1

                            ' A new peak rewrites the peak text with zero-padded values, for
                            ' example min 1234 shown as "MIN=00001234", and redraws that field
                            ' only.
                            If intOption > -1 Then
                                ' CAMBIO DI PICCO
                                aulstMdata(ival).des1 = "MIN=" & auPeak(ival).min.ToString().PadLeft(8, "0"c) & vbLf & "MAX=" & auPeak(ival).max.ToString().PadLeft(8, "0"c)
                                lstM.ItemTriploModify(ival, aulstMdata(ival).dat, LSTITEM.CHANGEDES1, aulstMdata(ival).des1, "")

                                intOption = -1
                            End If

                        End If

                End Select


            Case STS.done
                ' Undoes the setup: unhooks the unit event, removes and disposes the list, and
                ' closes any open message box or progress bar before switching pages.
                If gidMetrica = GMETRICA.EN Then Call app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)

                fMain.Controls.Remove(lstM)
                lstM.Dispose()

                blnEvent = False

                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                ' Leaving intSts at -1 parks the machine until the next INIT.
                intSts = -1
                intStsold = -2

                io_GoProcedure(IOPROC.IDLE, 0)
                ' EnCodePag is still PAG.init unless Ok chose a page in this same call, for
                ' example when done is reached through SET_STATUS.
                app_StartPag(gPag, -1, EnCodePag)

        End Select

        If blnEvent Then intMsg = -1 : GoTo Riprova

    End Sub

    '----------------------------------------------------------------------------------------

    Private Sub ResetPeak(Optional ByVal index As Integer = -1)
        Dim i As Integer

        ' -1 resets every row; any other index resets just that row and must be a valid auPeak
        ' index. Min becomes 2^24 (16777216) and max -16777216, so any real sample replaces both.
        If index = -1 Then
            For i = 0 To auPeak.Length - 1
                auPeak(i).min = 2 ^ 24
                auPeak(i).max = -1 * auPeak(i).min
            Next
        Else
            i = index
            auPeak(i).min = 2 ^ 24
            auPeak(i).max = -1 * auPeak(i).min
        End If

    End Sub

    '----------------------------------------------------------------------------------------
    '   imposta i dati per la lista: aulstMdata()
    Private Function Setup_IoAna(ByRef idselect As Integer) As Boolean
        Dim i As Integer
        Dim idata As ADCVAL


        ' The result always ends True; the False assignment is overwritten before returning.
        Setup_IoAna = False

        lstM.ItemsClear()


        ' idselect ends as list index 0, the first row, not an ADCVAL id.
        idselect = -1

        Setup_IoAna = True

        i = 0
        '   sep
        idata = ADCVAL.P2_SEPARATORE
        ' Rows are appended in the fixed order P2_SEPARATORE, P1_LP, P3_BOMBOLA, T3_BOMBOLA, all
        ' starting inactive with placeholder values; OnEvent_AppLayout's index mapping depends on
        ' this order.
        ReDim aulstMdata(i)
        aulstMdata(i).intdat = idata
        aulstMdata(i).des = io_AdcNameGets(idata)
        aulstMdata(i).des1 = "MIN= -" & vbLf & "MAX= -"
        aulstMdata(i).app = io_AdcUdmGets(idata)
        aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE

        aulstMdata(i).dat = "-.-"
        aulstMdata(i).dat1 = "-"

        '   p1 lp
        i += 1
        idata = ADCVAL.P1_LP
        ReDim Preserve aulstMdata(i)
        aulstMdata(i).intdat = idata
        aulstMdata(i).des = io_AdcNameGets(idata)
        aulstMdata(i).des1 = "MIN= -" & vbLf & "MAX= -"
        aulstMdata(i).app = io_AdcUdmGets(idata)
        aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE

        aulstMdata(i).dat = "-.-"
        aulstMdata(i).dat1 = "-"

        '   p3 bombola
        i += 1
        idata = ADCVAL.P3_BOMBOLA
        ReDim Preserve aulstMdata(i)
        aulstMdata(i).intdat = idata
        aulstMdata(i).des = io_AdcNameGets(idata)
        aulstMdata(i).des1 = "MIN= -" & vbLf & "MAX= -"
        aulstMdata(i).app = io_AdcUdmGets(idata)
        aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE

        aulstMdata(i).dat = "-.-"
        aulstMdata(i).dat1 = "-"

        '   t3 bombola
        i += 1
        idata = ADCVAL.T3_BOMBOLA
        ReDim Preserve aulstMdata(i)
        aulstMdata(i).intdat = idata
        aulstMdata(i).des = io_AdcNameGets(idata)
        aulstMdata(i).des1 = "MIN= -" & vbLf & "MAX= -"
        aulstMdata(i).app = io_AdcUdmGets(idata)
        aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE

        aulstMdata(i).dat = "-.-"
        aulstMdata(i).dat1 = "-"

        '---
        ReDim auPeak(i)

        '   seleziona il primo
        idselect = 0

        ' auPeak was sized to the same upper index (3), so the four rows and four peak trackers
        ' stay in step.
        lstM.ItemsAdd(aulstMdata)

    End Function


End Module
