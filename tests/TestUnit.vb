' Test classes that touch the unit inherit this: the runner starts in the test assembly's folder,
' while the programs expect the unit folder (CE_ROOT, laid out by ./start.sh unit) as working folder.
Public MustInherit Class InUnit
    Protected Sub New()
        Directory.SetCurrentDirectory(Environment.GetEnvironmentVariable("CE_ROOT"))
    End Sub

    ' The app in this process as modMain sets it up for its pages, with one main form (titled as the app's).
    Friend Shared Sub SetUpApp()
        AC788app.modApp.App.strName = "AC788app"                                     ' names the embedded key art
        AC788app.modAppLayout.gColBackButton = AC788app.modAppLayout.gcolApplication ' key art used as loaded
        AC788app.modApp.app_IniSetup()
        AC788app.modMain.fMain?.Dispose()
        AC788app.modMain.fMain = New AC788app.frmMain
        AC788app.modAppLayout.gGra = AC788app.modMain.fMain.CreateGraphics()        ' as frmMain_Load makes it
        AC788app.modAppLayout.app_CreateCtls()
        AC788app.modAppLayout.app_InitCtls(0)                                        ' as standby leaves it
    End Sub
End Class
