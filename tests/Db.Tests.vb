' The vehicle databases: the sample dbecold.db (003_AC788app/data, made by mkdb.py; start.sh puts it in the unit)
' read by modDb through the pages that use it. Keys go through AC788app.modApp.app_OnKey as in AppPages; the printer is AC788lib's printer.txt.
Public Class DbJobs
    Inherits InUnit
    Implements IDisposable

    Shared Sub New()
        If AC788app.modMain.fMain Is Nothing Then SetUpApp()
    End Sub

    Public Sub New()
        AC788app.modApp.App.strPath = "\NANDFlash\ac\"
        AC788app.modDb.gblnDbOnLine = AC788app.modDb.db_GetDBList()
        AC788app.modDb.gidDbSel = 0
        AC788app.modDb.gblnDbAutoSelected = False : AC788app.modDb.gblnDbPersonalSelected = False : AC788app.modApp.gblnAbortUser = False : AC788app.modApp.gblnAbortProc = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AC788app.modApp.App.strPath = Nothing
    End Sub

    ' Mono's own visible flag of the unit's form: showing it would start standby (frmMain_Load).
    Private Shared ReadOnly OnScreen As Reflection.FieldInfo = GetType(Windows.Forms.Control).GetField("is_visible", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

    Private Shared Sub Open(p As AC788app.modApp.PAG)
        AC788app.modApp.SetPag(AC788app.modApp.PAG.init)
        AC788app.modApp.app_StartPag(AC788app.modApp.gPag, -1, p)
        Assert.Equal(p, AC788app.modApp.gPag)
    End Sub

    Private Shared Sub Keys(ParamArray k As Integer())
        For Each c In k
            AC788app.modApp.app_OnKey(c)
        Next
    End Sub

    Private Shared Function Vehicle() As String()                           ' make, model, charge (g)
        Return {AC788app.modDb.gastrCliente(AC788app.modDb.IDCLI.MARCA), AC788app.modDb.gastrCliente(AC788app.modDb.IDCLI.MODELLO), AC788app.modDb.gastrCliente(AC788app.modDb.IDCLI.CARICA)}
    End Function

    Private Shared Function Shown(text As String) As Boolean
        Return AC788app.modAppLayout.gCtl.Ctl.Any(Function(c) c.ctl IsNot Nothing AndAlso c.ctl.Text = text)
    End Function

    <Fact>
    Public Sub Dbase_KeysPickMakeAndModel_TheVehicleAndItsChargeReachTheProcedure()
        AC788app.modApp.gblnBrowseDbRequest = True : AC788app.modApp.gPagReturn = AC788app.modApp.PAG.CARICA ' Db from the charge's vehicle page
        Open(AC788app.modApp.PAG.D11)
        Keys(56, 56, 56, 13)                                                 ' "8" thrice: V, VOLKSWAGEN
        Keys(13)                                                             ' its first model
        Keys(13)                                                             ' take its data
        Assert.Equal({"VOLKSWAGEN", "Golf V 2003-2008", "500"}, Vehicle())
        Assert.True(AC788app.modDb.gblnDbAutoSelected)
        Assert.Equal(AC788app.modApp.PAG.IUP, AC788app.modApp.gPag)          ' back in the charge, on the vehicle page
        Assert.True(Shown("VOLKSWAGEN") And Shown("Golf V 2003-2008"))
    End Sub

    <Fact>
    Public Sub DbaseP_AModelIsAddedChosenAndDeleted()
        Dim csv = "NANDFlash/ac/AC788dbp.csv"
        File.Delete(csv)
        Open(AC788app.modApp.PAG.D22)
        For Each t In {(1, "LANCIA"), (3, "Ypsilon 2011"), (5, "100"), (7, "480"), (9, "")}  ' make, model, oil, charge, note
            AC788app.modAppLayout.gCtl.Ctl(t.Item1).ctl.Text = t.Item2
        Next
        Keys(13)
        Open(AC788app.modApp.PAG.D21)
        Assert.Equal("LANCIA Ypsilon 2011 ", AC788app.uDbaseP.lstLoghi.Text)
        Keys(13)
        Assert.Equal({"LANCIA", "Ypsilon 2011", "480"}, Vehicle())
        Assert.True(AC788app.modDb.gblnDbPersonalSelected And Not AC788app.modDb.gblnDbAutoSelected)
        Open(AC788app.modApp.PAG.D23)
        Keys(13)
        Assert.Equal(0, AC788app.uDbaseP.lstLoghi.Items.Count)
        Assert.Single(File.ReadAllLines(csv))                                ' the header line alone
        ' A ";" typed in a field stays in that field: the charge is not shifted.
        Open(AC788app.modApp.PAG.D22)
        For Each t In {(1, "LANCIA"), (3, "Ypsilon;2011"), (5, "100"), (7, "480"), (9, "")}
            AC788app.modAppLayout.gCtl.Ctl(t.Item1).ctl.Text = t.Item2
        Next
        Keys(13)
        Open(AC788app.modApp.PAG.D21)
        Keys(13)
        Assert.Equal({"LANCIA", "Ypsilon,2011", "480"}, Vehicle())
        File.Delete(csv)
    End Sub

    <Fact>
    Public Sub Diagnosi_FaultsOfTheChosenVehiclePrint()
        AC788app.modApp.gblnBrowseDbRequest = True : AC788app.modApp.gPagReturn = AC788app.modApp.PAG.DIAGNOSI
        Open(AC788app.modApp.PAG.D11)
        Keys(51, 51, 51, 13, 13, 13)                                         ' "3" thrice: F, FIAT; Panda; its data
        Assert.Equal(AC788app.modApp.PAG.IUP, AC788app.modApp.gPag)
        Keys(13)
        Assert.Equal(AC788app.modApp.PAG.U22, AC788app.modApp.gPag)
        For Each t In {(0, "25"), (3, "19"), (6, "2"), (9, "7")}             ' ambient C, HP and LP bar, vent C
            AC788app.modAppLayout.gCtl.Ctl(t.Item1).ctl.Text = t.Item2
        Next
        For i = 0 To 5 : AC788app.modApp.gastrGarage(i) = "" : Next          ' garage data, as an empty ini gives it
        Dim printed = If(File.Exists("printer.txt"), File.ReadAllText("printer.txt").Length, 0)
        Keys(13, 13)                                                         ' look up, then print
        Dim job = File.ReadAllText("printer.txt").Substring(printed)
        Assert.Contains("Panda (169) 2003-2012", job)
        Assert.Contains("High pressure too high" & vbLf & "Clean the condenser, check its fan", job)
        Assert.DoesNotContain("Low pressure", job)
    End Sub

    <Fact>
    Public Sub Dbase_AProtectedDatabaseStaysClosed()
        Dim b = File.ReadAllBytes("NANDFlash/ac/dbecold.db")
        b(1) = 16                                                            ' TypeDB 16: protected
        File.WriteAllBytes("NANDFlash/ac/dbtruck.db", b)
        Try
            AC788app.modDb.gblnDbOnLine = AC788app.modDb.db_GetDBList()
            OnScreen.SetValue(AC788app.modMain.fMain, True)                 ' the page takes OK only while it is seen
            AC788app.modDb.gidDbSel = Array.FindIndex(AC788app.modDb.gauDbIds, Function(d) d.strNf = AC788app.modDb.NF_DBTRUCK)
            Open(AC788app.modApp.PAG.D11)
            Dim box = AC788app.modAppLayout.txtMobInput                      ' the activation code is asked
            Assert.Equal("!digitare_codice", AC788app.modMain.fMain.lblMsgBox.Text)
            box.Text = "1234567890"
            Keys(13)                                                         ' refused: asked again, in a new box
            Assert.NotSame(box, AC788app.modAppLayout.txtMobInput)
            Assert.Equal("", AC788app.modAppLayout.txtMobInput?.Text)
            Keys(27)                                                         ' Esc leaves
            Assert.NotEqual(AC788app.modApp.PAG.D11, AC788app.modApp.gPag)
            Assert.False(AC788app.modDb.gblnDbAutoSelected)
        Finally
            OnScreen.SetValue(AC788app.modMain.fMain, False)
            File.Delete("NANDFlash/ac/dbtruck.db")
        End Try
    End Sub

    <Fact>
    Public Sub TecDoc_TheKeyOfAJobCardFindsTheCharge()
        AC788app.modApp.gblnPelveBexProcedureDb = True : AC788app.modIo.gblnTecDoc = True : AC788app.modApp.gblnBrowseDbRequest = False
        AC788app.modApp.glstMoreTecDocTypeData = New List(Of List(Of String)) From {New List(Of String) From {"1004"}}
        Try
            Open(AC788app.modApp.PAG.D11)
            Keys(13)                                                         ' OK: match it (ecolddbCE) on the next tick
            AC788app.modApp.app_LanciaAutoma(AC788app.modApp.AUTOMA.IOMESSAGE, AC788app.modIo.IOMSG.ORARIO1SEC, 0)
            Assert.Equal("600", Vehicle()(2))                                ' FORD Focus II
            Assert.True(AC788app.modDb.gblnDbAutoSelected And AC788app.modApp.gblnPelveBexIntroProc)
            Assert.NotEqual(AC788app.modApp.PAG.D11, AC788app.modApp.gPag)
        Finally
            AC788app.modApp.gblnPelveBexProcedureDb = False : AC788app.modIo.gblnTecDoc = False : AC788app.modApp.gblnPelveBexIntroProc = False
            AC788app.modApp.glstMoreTecDocTypeData = Nothing
        End Try
    End Sub
End Class
