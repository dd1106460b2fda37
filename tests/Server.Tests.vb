' Tests of the network server (001_SERVERAC788) through its own code. The runner's working folder is
' a unit folder (.ci/run lays it out), so the server's CE paths reach the unit's files.
Public Class ServerTests
    Inherits InUnit

    <Fact>
    Public Sub GetInfoUnit_ReadsTheUnitInfoFileTheAppWrites()
        File.WriteAllLines("Server/unitinfo.txt", {"AB123456789XX", "WinCE 6.00 OS 1.0.0", "42", "1.2 1.2"})
        Dim sn = "", hw = "", os = "", app = ""
        SERVER_AC788.modApp.app_GetInfoUnit(sn, hw, os, app)
        Assert.Equal({"AB123456789XX", "42", "WinCE 6.00 OS 1.0.0", "1.2 1.2"}, {sn, hw, os, app})
    End Sub

End Class
