' The layout half of the Partial uDataOra: CtlSetup reads the RTC (the clock RESET goes back to)
' and starts the app's clock from now with no offset, then lays out the title, the hint (hours on
' Up/Down, minutes on Left/Right), both clocks and Esc/OK, as the other pages' CtlSetup do.
Partial Module uDataOra
    ' The clock is set through the C library: the framework's Today and TimeOfDay setters are not
    ' supported on this platform.
    Private Declare Function settimeofday Lib "libc" (ByVal tv() As Long, ByVal tz As IntPtr) As Integer
    Private Function CtlSetup() As Integer
        Dim yy, mo, dd, hh, mm, ss As Integer

        app_InitCtls(CTL.last - 1)

        io_IoUtility(IOUTILITY.GETDATE, "1", yy, mo, dd)
        io_IoUtility(IOUTILITY.GETTIME, "1", hh, mm, ss)
        Try
            dtRtc = New DateTime(yy, mo, dd, hh, mm, ss)
        Catch ex As Exception
            dtRtc = Now
        End Try
        strDataRtc = String.Format("{0:00}-{1:00}-{2:00}", dtRtc.Day, dtRtc.Month, dtRtc.Year)
        strOraRtc = String.Format("{0:00}:{1:00}", dtRtc.Hour, dtRtc.Minute)
        dtApp = Now : intHHspan = 0 : intMMspan = 0
        DammiDataOra()

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Data_Ora)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)
        i = CTL.LBLMSG
        gCtl.Ctl(i).Text = lng_Gets(IDS.ore) & ": Up/Down   " & lng_Gets(IDS.min) & ": Left/Right"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 10, 80, 300, 20, BTNHORMAP.last, CODCOLOR.BLACK, -1)
        i = CTL.LBLDATAORARTCDES
        gCtl.Ctl(i).Text = "RTC"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, LAY_YBASE, LAY_CTLX - LAY_CTLDX - 5)
        i = CTL.LBLDATAORARTC
        gCtl.Ctl(i).Text = strDataRtc & " " & strOraRtc
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, LAY_CTLX, LAY_YBASE, 320 - LAY_CTLX - LAY_CTLDX, 20)
        i = CTL.LBLDATAORAAPPDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Data) & " " & lng_Gets(IDS.Ora)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, LAY_YBASE + 35, LAY_CTLX - LAY_CTLDX - 5)
        i = CTL.LBLDATAORAAPP
        gCtl.Ctl(i).Text = strData & " " & strOra
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, LAY_CTLX, LAY_YBASE + 35, 320 - LAY_CTLX - LAY_CTLDX, 20)
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function
End Module
