' Shows a service page listing twelve analog input channels; each row shows the channel name, its
' calibration zero and gain, and its live reading. Repeated calls of wTestIn_Automa drive the page
' as a state machine. Setup builds the buttons and a clsLstMobile list, which Setup_IoAna fills,
' and it puts the IO side in SERVICE mode. After that, ADCVALUECHANGED messages refresh one row,
' OK toggles the selected row and reports it through io_SetValue, and ESC tears the page down and
' reloads the previous one. With the EN metric, OnEvent_AppLayout is registered to relabel
' pressure units while the page is open.
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing

Module wTestIn
    ''' <summary>
    ''' Persists between calls; done sets it to -1, so only intMode 1 or 2 restarts the page.
    ''' </summary>
    Private intSts As STS
    Private Enum STS
        init
        LAYOUT
        USERINPUT

        done
    End Enum
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    ' *** handle
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Row data for lstM; entry i belongs to ADCVAL channel i, and Setup_IoAna rebuilds entries 0
    ''' to 11.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    '
    Const LAY_SPUNTAW = 20
    Const LAY_SPUNTAX = 10
    '
    Const LAY_MENUYBASE = 60
    Const LAY_MENUYBOTTOM = 210
    Const LAY_MENUNUMxCOL = 5
    Const LAY_MENUHCTL = 20
    Const LAY_MENUWCTL = 50
    Const LAY_MENUXCTL = 30
    Const LAY_MENUXPIC = 5
    Const LAY_MENUHPIC = 20
    Const LAY_MENUWPIC = 20
    Dim y0, y1, h0, h1, w As Integer
    Dim l0, t0, w0 As Integer
    ''' <summary>
    ''' Selected channel. Setup_IoAna sets it, OK sets it from the list selection, and each
    ''' ADCVALUECHANGED sets it from intOption.
    ''' </summary>
    Dim idIoAdc As ADCVAL


    '
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)

        ' Maps a unit-change event to a list row: param2 values 0 to 4 select rows 6, 5, 4, 7 and
        ' 8. param1, read as a DIMENSION, gives the new unit text. The row keeps its value and raw
        ' reading, and only the last column changes.
        Dim idx As Integer

        Select Case code

            Case EVNT.UDMPRESSIONI

                Select Case param2

                    Case 0
                        idx = 6
                    Case 1
                        idx = 5
                    Case 2
                        idx = 4
                    Case 3
                        idx = 7
                    Case 4
                        idx = 8


                End Select

                lstM.ItemTriploModify(idx, _
                                     aulstMdata(idx).dat, aulstMdata(idx).itemtype, _
                                     aulstMdata(idx).dat1, _
                                     app_GetsUdm(CType(param1, DIMENSION)))

        End Select

    End Sub

    ''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''
    Private Function CtlSetup() As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' Example: (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        '
        w0 = 0

        Dim i As Integer
        Dim j As Integer

        '
        app_InitCtls(CTL.last - 1)
        '
        '''''''''''''''''''''''''''''''''
        ' *** TITLE ***
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_ingressi)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1)
        '
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
        '
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1)
        '

        ' *** layout ***
        lstM = New clsLstMobile
        '
        lstM.Triplo = True
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = System.Drawing.Color.Black
        lstM.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font("Courier New", 8.0!, System.Drawing.FontStyle.Regular)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 210
        lstM.TriploWidth2 = 60
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font("Courier New", 8, FontStyle.Bold)
        lstM.TriploFont3 = New Font("Courier New", 8, FontStyle.Regular)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Stays hidden until LAYOUT has filled the list and selected a row.
        lstM.Visible = False


        ''''''''''''''''''''''''''''''''''''''
        ''''''''''''''''''''''''''''''''''''''
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        '
        For i = 0 To CTL.last - 1
            ' All three controls are visible from the start.
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        '
        fMain.ResumeLayout(False)


        ' The unit handler is registered only with the EN metric, and done unregisters it under
        ' the same test, so the two must stay paired.
        If gidMetrica = GMETRICA.EN Then
            j = CInt(EVNT.UDMPRESSIONI)
            app_EventLayout(CType(j, EVNT), AddressOf OnEvent_AppLayout, True)
        End If


        Return j
    End Function

    ''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''
    Public Sub wTestIn_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Remembers the last logged state; done resets it to -2, so the next run logs its first
        ' state again.
        Static StatoPrec As Integer = -2

        Dim blnContinue As Boolean
        Dim j As Integer
        Dim cmd As IOMSG
        Dim idx As Integer
        Dim pag As PAG = PAG.init

        ' idx, cmd and j start at -1, so no button or message case matches unless the matching
        ' intMode supplies a value.
        idx = -1
        cmd = CType(-1, IOMSG)
        j = -1

        ''''''''''''''''''''''''''
        ' *** parametro passato ***
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            idx = intParam
        End If
        If intMode = 4 Then
            cmd = CType(intParam, IOMSG)
            j = intOption
        End If

        While True

            blnContinue = False

            Application.DoEvents()

            '''''''''''''''''''''''''''''
            If intSts <> StatoPrec Then
                StatoPrec = intSts
                ' Each state change is written to the debug string once.
                io_DebugString("   #app STS: " + intSts.ToString, False)
            End If


            Select Case intSts

                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnContinue = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    intSts = STS.USERINPUT

                    ' Setup_IoAna fills the list and sets idIoAdc to 0, so row 0 is selected and
                    ' scrolled into view before the list is shown and focused.
                    Setup_IoAna(idIoAdc)
                    lstM.SelectedIndex = CInt(idIoAdc)
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Visible = True
                    lstM.Focus()

                    ' SERVICE is requested only after the rows exist, because ADCVALUECHANGED
                    ' handling indexes into aulstMdata.
                    io_GoProcedure(IOPROC.SERVICE, 0)

                Case STS.USERINPUT
                    ' USERINPUT handles both a press (idx) and a message (cmd). Only ESC sets
                    ' blnContinue, so that done runs at once.
                    If idx > -1 Then
                        Select Case idx

                            Case CTL.BTNESC
                                blnContinue = True
                                intSts = STS.done
                                pag = app_GotoPag(gPagp)

                            Case CTL.BTNOK
                                ' OK toggles intdat of the selected row between 0 and 1. A value
                                ' of 1 shows the row as STANDARD_SUPPLEMENTARE and 0 as
                                ' NOACTIVE_SUPPLEMENTARE, and the channel index is then sent
                                ' through AD_FLOATVALUE1.
                                idIoAdc = CType(lstM.SelectedIndex, ADCVAL)
                                aulstMdata(CInt(idIoAdc)).intdat = 1 - aulstMdata(CInt(idIoAdc)).intdat
                                '
                                aulstMdata(CInt(idIoAdc)).itemtype = CType(IIf(aulstMdata(CInt(idIoAdc)).intdat = 1, _
                                                                    LSTITEM.STANDARD_SUPPLEMENTARE, LSTITEM.NOACTIVE_SUPPLEMENTARE), _
                                                              LSTITEM)

                                ' Redraws the row with empty third and fourth texts; the next
                                ' reading for this channel refills the raw column.
                                lstM.ItemTriploModify(CInt(idIoAdc), _
                                                        aulstMdata(CInt(idIoAdc)).dat, aulstMdata(CInt(idIoAdc)).itemtype, _
                                                        "", _
                                                        "")
                                '
                                io_SetValue(IOTODLL.AD_FLOATVALUE1, CInt(idIoAdc))


                        End Select
                    End If

                    If cmd > -1 Then
                        Select Case cmd
                            Case IOMSG.ADCVALUECHANGED
                                ' Static counter of received readings, kept across calls.
                                Static j1 As Integer = 0
                                j1 += 1
                                ' intOption (equal to j here) is the channel index and must lie in
                                ' 0 to 11 to index aulstMdata. The row gets the formatted value
                                ' and, as raw text, field a of gauAdc for that channel.
                                idIoAdc = CType(intOption, ADCVAL)
                                aulstMdata(CInt(idIoAdc)).dat = io_AdcValGets(CType(idIoAdc, ADCVAL))
                                aulstMdata(CInt(idIoAdc)).dat1 = CStr(gauAdc(CInt(idIoAdc)).a)
                                lstM.ItemTriploModify(CInt(idIoAdc), _
                                                      aulstMdata(CInt(idIoAdc)).dat, aulstMdata(CInt(idIoAdc)).itemtype, _
                                                      aulstMdata(CInt(idIoAdc)).dat1, _
                                                      "")

                        End Select
                    End If

                ' Unregisters the unit handler, then removes and disposes the list. It also closes
                ' any message box or progress bar, returns IO to IDLE and reloads gPag with the
                ' page chosen on ESC.
                Case STS.done
                    ' *** remove ctl from form ***
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(CType(EVNT.UDMPRESSIONI, EVNT), AddressOf OnEvent_AppLayout, False)
                    End If
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    blnContinue = False ' *** exit ***

                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    intSts = -1
                    StatoPrec = -2  ' force in debug
                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' *** reload
                    app_StartPag(CType(gPag, Integer), -1, CType(pag, Integer))

            End Select

            If Not blnContinue Then
                Exit While
            End If
            idx = -1

        End While


    End Sub
    '
    Private Function Setup_IoAna(ByRef idselect As Integer) As Boolean

        ' Rebuilds the rows for channels 0 to 11. Each row starts inactive with placeholder values
        ' and a second text with the calibration read by io_GetData. idselect is -1 while the rows
        ' are built and 0 at the end, and the result is always True.
        Dim i As Integer
        Dim idx As ADCVAL
        Dim blnRet As Boolean = False


        ' *** patch ***
        lstM.ItemsClear()
        '
        idselect = -1
        '
        blnRet = True
        '
        i = 0

        Dim sngGain As Single
        Dim sngZero As Single
        For i = 0 To 11
            idx = CType(i, ADCVAL)
            ' ReDim Preserve keeps the earlier rows while the array grows to i + 1 entries.
            ReDim Preserve aulstMdata(0 To i)
            aulstMdata(i).des = io_AdcNameGets(idx)
            aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
            aulstMdata(i).intdat = 0
            aulstMdata(i).app = io_AdcUdmGets(idx)
            io_GetData(modIo.TYPEDATA.ADCVAL, i, sngGain, sngZero)
            Dim strGain As String
            ' The zero is shown with 3 decimals and the gain with 10; a zero of 1.5 reads
            ' "Z=1.500".
            Dim strZero As String = String.Format("{0:F3}", sngZero)
            strGain = String.Format("{0:F10}", sngGain)
            aulstMdata(i).des1 = "Z=" + strZero + vbLf + "G=" + strGain
            aulstMdata(i).dat = "-.-"
            aulstMdata(i).dat1 = "---"

        Next

       
        idselect = 0


        ' 
        lstM.ItemsAdd(aulstMdata)
        '


        Return blnRet
    End Function

End Module
