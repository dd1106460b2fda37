' launch.exe: stands in for \Windows\launch.exe, the unit's launcher in the OS folder. The app starts
' it as it ends for an application update (SHUTDOWN.UPDATE); it starts the updater on the SD card.
Module Launch
    Sub Main()
        Dim updater = "\SDMemory\updAC788.exe"
        ' Given with '/', Mono finds the updater's assemblies in its folder (with '\', in the current one).
        If File.Exists(updater) Then Process.Start(updater.Replace("\", "/"))
    End Sub
End Module
