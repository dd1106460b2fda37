' Test classes that touch the unit inherit this: the runner starts in the test assembly's folder,
' while the programs expect the unit folder (CE_ROOT, laid out by ./start.sh unit) as working folder.
Public MustInherit Class InUnit
    Protected Sub New()
        Directory.SetCurrentDirectory(Environment.GetEnvironmentVariable("CE_ROOT"))
    End Sub
End Class
