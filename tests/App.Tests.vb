' The app's page routing: a key goes through app_OnKey (Esc -> MapidBtnHor(0), Enter -> MapidBtnHor(1),
' '1'..'9' -> vertical slot 0..8) and app_LanciaAutoma to the automa of the current page gPag. No device
' library is needed: the pages used here ask it nothing.
Public Class AppPages
    Shared Sub New()
        InUnit.SetUpApp()
    End Sub

    ' Opens page p as app_StartPag does, coming from no page.
    Private Shared Sub Open(p As AC788app.modApp.PAG)
        AC788app.modApp.SetPag(AC788app.modApp.PAG.init)
        AC788app.modApp.app_StartPag(AC788app.modApp.gPag, -1, p)
        Assert.Equal(p, AC788app.modApp.gPag)
    End Sub

    <Fact>
    Public Sub OnKey_MenuDigitOpensItsItemAndEscGoesBack()
        Open(AC788app.modApp.PAG.MENUSETUP)
        AC788app.modApp.app_OnKey(Asc("3"))                 ' third item: units of measure (uMetrica)
        Assert.Equal(AC788app.modApp.PAG.I30, AC788app.modApp.gPag)
        AC788app.modApp.app_OnKey(27)
        Assert.Equal(AC788app.modApp.PAG.MENUSETUP, AC788app.modApp.gPag)
    End Sub

    <Fact>
    Public Sub OnKey_EnterConfirmsTheVehicleData()
        Open(AC788app.modApp.PAG.IUP)
        AC788app.modAppLayout.gCtl.Ctl(1).ctl.Text = "Rossi"  ' the customer field of wIntroproc
        AC788app.modApp.app_OnKey(13)
        Assert.Equal("Rossi", AC788app.modDb.gastrCliente(0))
        Assert.Equal(AC788app.modApp.PAG.init, AC788app.modApp.gPag)
    End Sub

    ' A weight with three decimals: the hundredths cut, then 0 or 5 (in pounds for EN); the scale's reading alike.
    <Fact>
    Public Sub ValVideo_WeightToTheHalfHundredthBelow_KgAndPounds()
        Dim old = AC788app.modApp.gidMetrica
        Dim shown = Function(v As Single) AC788app.modAppLayout.app_ValVideo(AC788app.modAppLayout.DIMENSION.PESOK05, v).Replace(",", ".")
        Try
            AC788app.modApp.gidMetrica = AC788app.modApp.GMETRICA.EU
            Assert.Equal({"0.525", "1.230", "1.235", "0.500"}, {0.525F, 1.234F, 1.237F, 0.5F}.Select(shown))
            Assert.Equal({"0.525", "1.235"}, {0.525F, 1.237F}.Select(Function(v) AC788app.modIo.Io_strConvert(AC788app.modIo.ADCVAL.B1_REFRIGERANTE, v).Replace(",", ".")))
            AC788app.modApp.gidMetrica = AC788app.modApp.GMETRICA.EN
            Assert.Equal("1.155", shown(0.525F))                                      ' 1.157 lb
        Finally
            AC788app.modApp.gidMetrica = old
        End Try
    End Sub
End Class
