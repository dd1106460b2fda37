' Window messages between the programs (coredll and Microsoft.WindowsCE.Forms stand-ins), through the
' server's own code: its broadcast to the app, its message window's WM_COPYDATA routing, and a running
' server found, fed and closed from another process the way the app does it.
Public Class MessagesTests
    Inherits InUnit

    ' As the app's modCe declares them; a Nothing class name needs LPStr here (Mono's VB string marshaling refuses Nothing).
    Private Declare Function FindWindow Lib "coredll.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal className As String, ByVal windowName As String) As IntPtr
    Private Declare Function SendMessage Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As SERVER_AC788.modApp.COPYDATASTRUCT) As Boolean

    Private Class Probe
        Inherits Microsoft.WindowsCE.Forms.MessageWindow
        Public ReadOnly Got As New List(Of Long())
        Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
            Got.Add({m.Msg, m.WParam.ToInt64, Threading.Thread.CurrentThread.ManagedThreadId})
        End Sub
    End Class

    ' Sends a text to the server's message window the way the app's modCe.ce_SendEventData does.
    Private Shared Sub SendText(ByVal s As String)
        Dim d As New SERVER_AC788.modApp.COPYDATASTRUCT With {.dwData = New IntPtr(1), .cbData = (s.Length + 1) * 2}
        d.lpData = Runtime.InteropServices.Marshal.AllocHGlobal(d.cbData)
        Runtime.InteropServices.Marshal.Copy((s & ChrW(0)).ToCharArray, 0, d.lpData, s.Length + 1)
        SendMessage(FindWindow(Nothing, "SubClass Server AC788"), SERVER_AC788.modApp.WM_COPYDATA, IntPtr.Zero, d)
        Runtime.InteropServices.Marshal.FreeHGlobal(d.lpData)
    End Sub

    Private Shared Function Until(ByVal cond As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do Until cond() OrElse sw.ElapsedMilliseconds > ms
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return cond()
    End Function

    <Fact>
    Public Sub SendEventToApp_ReachesAMessageWindowWithTheLogicId()
        SERVER_AC788.modApp.guiIdMsg_Ac_Eu_Logic = CUInt(SERVER_AC788.modApp.ce_RegisterWindowMessage("MSG_AC_EU_LOGIC"))
        Using w As New Probe()
            ' Sent from a socket thread of the server, it is handled on the window's own thread.
            Dim t = Threading.Tasks.Task.Run(Sub() SERVER_AC788.modApp.app_SendEventToApp(96))
            Assert.True(Until(Function() t.IsCompleted, 15000))
            Assert.Equal({CLng(SERVER_AC788.modApp.guiIdMsg_Ac_Eu_Logic), 96, Threading.Thread.CurrentThread.ManagedThreadId}, w.Got.Single())
        End Using
        Assert.InRange(SERVER_AC788.modApp.guiIdMsg_Ac_Eu_Logic, &HC000UI, &HFFFFUI)
    End Sub

    <Fact>
    Public Sub CopyData_RemoteDesktopText_IsKeptOnlyWithItsFourFields()
        Using w As New SERVER_AC788.fmsgWindow(Nothing)
            SendText("REMOTE_DESKTOP_START;Recovery;PRC_BUSY;Wait")
            Assert.Equal("REMOTE_DESKTOP_START;Recovery;PRC_BUSY;Wait", SERVER_AC788.modApp.gstrRemoteDesktopData)
            SendText("REMOTE_DESKTOP_START;Recovery")
            Assert.Equal("", SERVER_AC788.modApp.gstrRemoteDesktopData)
        End Using
    End Sub

    <Fact>
    Public Sub RunningServer_IsFoundFedByTheAppAndClosedByWmClose()
        Dim stale = "NANDFlash/ac/T1.STOP"
        File.WriteAllText(stale, "T1;START")
        File.SetLastWriteTime(stale, Now.AddDays(-2))
        Dim p = Process.Start(New ProcessStartInfo("mono", "NANDFlash/ac/SERVER_AC788.exe") With {.UseShellExecute = False})
        Try
            Assert.True(Until(Function() FindWindow(Nothing, "SubClass Server AC788") <> IntPtr.Zero, 30000))
            Assert.NotEqual(IntPtr.Zero, SERVER_AC788.modApp.FindWindow(IntPtr.Zero, "Server AC788"))
            ' ASANET_NOT_RUNNING makes the server drop STOP files of another day, before SendMessage returns.
            SendText("ASANET_NOT_RUNNING")
            Assert.False(File.Exists(stale))
            ' As the app does at boot before it starts a new server.
            SERVER_AC788.modApp.KillProcessbyWindowName("Server AC788")
            Assert.True(p.WaitForExit(15000))
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

End Class
