' Tests of the network server (001_SERVERAC788) through its own code. The runner's working folder is
' a unit folder (.ci/run lays it out), so the server's CE paths reach the unit's files. The server's
' TCP listeners run in the test process (ServerListeners); a peer talks to them on 127.0.0.1.
Public Class ServerListeners
    Implements IDisposable
    ''' <summary>
    ''' Runs once for the whole class, as its class fixture: each test's Talk finds listeners on
    ''' 4007, 4017 and 4001 already up, and these stay up between tests.
    ''' </summary>
    Public Sub New()
        SERVER_AC788.AsynchronousSocketListener.LaunchListeningInterface()
        SERVER_AC788.AsynchronousSocketListenerAsanet.LaunchListeningAsanet()
        SERVER_AC788.ACSPCSocketListener.LaunchListeningInterface()
    End Sub

    ' As the server's form does when it closes: the ports are free again for a server another test starts.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes whatever socket each shared field holds when the class ends. After the relaunches
        ' in Listeners_TakeTheNextClientAfterADiscovery, that is the latest listener.
        SERVER_AC788.AsynchronousSocketListener.listener.Close()
        SERVER_AC788.AsynchronousSocketListenerAsanet.listenerAsanet.Close()
        SERVER_AC788.ACSPCSocketListener.listener.Close()
    End Sub
End Class

Public Class ServerTests
    Inherits InUnit
    Implements IClassFixture(Of ServerListeners)

    Private Const SN = "AB12345678901"
    ''' <summary>
    ''' Code page 28591 maps each byte 0–255 to the character of the same code. Sent and received
    ''' bytes therefore round-trip one to one, as Uploads_WriteTheirFile needs for its
    ''' 30000-character string of every byte value.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so unitinfo.txt is rewritten and the server's
    ''' globals reloaded before every test. The file comes first because app_GetInfoUnit reads it.
    ''' The "42" on the third line is what later ends the SN reply.
    ''' </summary>
    Public Sub New()
        File.WriteAllLines("Server/unitinfo.txt", {SN, "WinCE 6.00 OS 1.0.0", "42", "1.2 1.2"})
        SERVER_AC788.modApp.app_GetInfoUnit(SERVER_AC788.modApp.gstrSN, SERVER_AC788.modApp.gstrHW, SERVER_AC788.modApp.gstrOS, SERVER_AC788.modApp.gstrAPP)
    End Sub

    ' One client of a listener: each command goes after the reply to the one before. A listener is
    ' relaunched in the background when a client leaves, so a client without a first reply tries again.
    Private Shared Function Talk(port As Integer, ParamArray cmds As String()) As String()
        ' Eight tries 250 ms apart, on top of the polls, give a relaunching listener roughly two
        ' seconds or more before the TimeoutException.
        For attempt = 1 To 8
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                    Dim replies As New List(Of String)
                    For Each cmd In cmds
                        c.Client.Send(Latin1.GetBytes(cmd))
                        ' Poll counts in microseconds. A reply has 2 s to begin; once data
                        ' arrives, 0.2 s of quiet ends it, as does a closed connection (Receive
                        ' returning 0). A reply longer than the 64 KiB buffer is still gathered
                        ' over several reads.
                        Dim got As New MemoryStream, buf(65535) As Byte, wait = 2000000
                        While c.Client.Poll(wait, Net.Sockets.SelectMode.SelectRead)
                            Dim n = c.Client.Receive(buf)
                            If n = 0 Then Exit While
                            got.Write(buf, 0, n) : wait = 200000
                        End While
                        replies.Add(Latin1.GetString(got.ToArray()))
                        ' An empty first reply means nobody answered, so the rest go unsent and
                        ' the whole exchange is retried. An empty later reply is kept as it is;
                        ' the Asanet test expects one.
                        If replies(0) = "" Then Exit For
                    Next
                    If replies(0) <> "" Then Return replies.ToArray()
                End Using
            Catch ex As Net.Sockets.SocketException
            End Try
            Threading.Thread.Sleep(250)
        Next
        Throw New TimeoutException("no reply on port " & port)
    End Function

    ' The file frame of the protocol.
    Private Shared Function Frame(cmd As String, path As String, data As String) As String
        Return "AC788#W#" & cmd & "#I#1#1#" & path & "#" & data.Length & "#AC788#W#" & cmd & "#D#" & data
    End Function

    ' Runs a test on an empty NANDFlash\ac, the unit's own flash kept aside meanwhile.
    Private Shared Sub InFreshFlash(test As Action)
        ' The Finally block restores the unit's own flash even when an assertion inside the test
        ' fails, and throws away whatever the test left behind.
        Directory.Move("NANDFlash", "NANDFlash.kept")
        Try
            Directory.CreateDirectory("NANDFlash/ac")
            test()
        Finally
            Directory.Delete("NANDFlash", True)
            Directory.Move("NANDFlash.kept", "NANDFlash")
        End Try
    End Sub

    Private Shared Function Files(folder As String) As String()
        ' Only names are returned, sorted, so comparisons don't depend on the order the directory
        ' lists its files.
        Return Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub GetInfoUnit_ReadsTheUnitInfoFileTheAppWrites()
        ' The serial differs from the constructor's, so a pass shows the value came from this
        ' write. The expected array also shows the argument order sn, hw, os, app against the
        ' file's line order sn, os, hw, app.
        File.WriteAllLines("Server/unitinfo.txt", {"AB123456789XX", "WinCE 6.00 OS 1.0.0", "42", "1.2 1.2"})
        Dim sn = "", hw = "", os = "", app = ""
        SERVER_AC788.modApp.app_GetInfoUnit(sn, hw, os, app)
        Assert.Equal({"AB123456789XX", "42", "WinCE 6.00 OS 1.0.0", "1.2 1.2"}, {sn, hw, os, app})
    End Sub

    <Fact>
    Public Sub LoadNetworkSetting_PutsFec1CfgInTheAdapterKey()
        Dim name = "Comm\FEC1\Parms\TcpIp"
        ' The key is created first so app_LoadNetworkSetting finds the adapter key it writes into.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(name).Close() ' the OS's adapter key
        File.WriteAllText("Server/FEC1.cfg", "[TYPE]" & vbCrLf & "AddressType = Static" & vbCrLf & "[IPInformation]" & vbCrLf &
                          "Ip = 127.0.0.2" & vbCrLf & "Subnet = 255.0.0.0" & vbCrLf & "Gateway = 127.0.0.1" & vbCrLf)
        SERVER_AC788.modApp.app_LoadNetworkSetting()
        Dim key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(name)
        Assert.Equal({"0", "127.0.0.2", "255.0.0.0", "127.0.0.1"},
                     {"EnableDHCP", "IpAddress", "Subnetmask", "DefaultGateway"}.Select(Function(v) CStr(key.GetValue(v))))
        ' The DHCP file has no [IPInformation] section, so only EnableDHCP is checked.
        File.WriteAllText("Server/FEC1.cfg", "[TYPE]" & vbCrLf & "AddressType = DHCP" & vbCrLf)
        SERVER_AC788.modApp.app_LoadNetworkSetting()
        Assert.Equal(1, Microsoft.Win32.Registry.LocalMachine.OpenSubKey(name).GetValue("EnableDHCP"))
    End Sub

    <Fact>
    Public Sub Udp_AnswersADiscoveryOnEachPortWithSerialAndPackage()
        InFreshFlash(
            Sub()
                ' The discovery replies of two of the three ports end with this file's text.
                File.WriteAllText("NANDFlash/ac/FullPackageVers.txt", "AC788PRO 2.0.1")
                SERVER_AC788.UDPTestBroadcastInterface.LaunchInterfaceUdpThread()
                SERVER_AC788.UDPTestBroadcastACSPC.LaunchInterfaceUdpThread()
                SERVER_AC788.UDPTestBroadcastAsanet.LaunchAsanetUdpThread()
                ' The reply goes to the sender's address on the reply port, which this process holds
                ' itself: the peer has a network namespace of its own, 10.77.0.2 beside 10.77.0.1 here.
                Dim peer As New ProcessStartInfo("sh") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
                ' The shell and the ip and nc tools it starts run without the test process's
                ' preload.
                peer.EnvironmentVariables.Remove("LD_PRELOAD")
                Dim replies As String
                Using p = Process.Start(peer)
                    ' For each server port p, the peer listens on p+1 for at most 5 s and a single
                    ' datagram, then sends HELLO followed by the discovery text. HELLO goes first,
                    ' so the expected lines hold only if HELLO draws no reply. The echo puts each
                    ' reply on a line of its own.
                    p.StandardInput.Write("ns=ac788peer$$; v=ac$$; ip netns add $ns; ip link add $v type veth peer name ${v}p netns $ns
ip addr add 10.77.0.1/24 dev $v; ip link set $v up; ip -n $ns addr add 10.77.0.2/24 dev ${v}p; ip -n $ns link set ${v}p up
for p in 3004 3014 3002; do
  ip netns exec $ns sh -c ""timeout 5 nc -u -l -W 1 $((p+1)) & sleep 0.5; printf HELLO | nc -u -q0 10.77.0.1 $p; printf SPXACSTATION#UDP | nc -u -q0 10.77.0.1 $p; wait""; echo
done
ip link del $v; ip netns del $ns
")
                    ' Closing stdin lets sh reach the end of the script and exit, which ReadToEnd
                    ' waits for.
                    p.StandardInput.Close()
                    replies = p.StandardOutput.ReadToEnd()
                End Using
                For Each u In {SERVER_AC788.UDPTestBroadcastInterface.srvListenBroadCast, SERVER_AC788.UDPTestBroadcastInterface.srvSendBroadCastInterface,
                               SERVER_AC788.UDPTestBroadcastACSPC.srvListenBroadCast, SERVER_AC788.UDPTestBroadcastACSPC.srvSendBroadCastInterface,
                               SERVER_AC788.UDPTestBroadcastAsanet.srvListenBroadCast, SERVER_AC788.UDPTestBroadcastAsanet.srvSendBroadCastAsanet}
                    u.Close() ' as the server's form does when it closes: the ports are free for a server another test starts
                Next
                Dim reply = "SPXACSTATION#UDP#AC788PRO#" & SN & "#"
                ' The third port's reply ends right after the serial, without the package. A port
                ' that stays silent leaves only an empty line, which is dropped, so the count
                ' falls short and this check fails.
                Assert.Equal({reply & "AC788PRO 2.0.1", reply & "AC788PRO 2.0.1", reply}, replies.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
            End Sub)
    End Sub

    <Fact>
    Public Sub Interface_AnswersTheReadCommandsFromTheUnitFiles()
        InFreshFlash(
            Sub()
                File.WriteAllText("NANDFlash/ac/AC788reports.csv", "date;gas" & vbCrLf & "1;2" & vbCrLf)
                File.WriteAllText("NANDFlash/ac/AC788_values.ini", "[SETUP]" & vbCrLf & "bRefrigerantType = 1" & vbCrLf)
                ' An unknown read command, AC788#R#XX, is answered "AC788#R#ERR". SPXACSTATION#USB
                ' is answered with the serial here as well.
                Dim r = Talk(4007, "AC788#R#SN", "AC788#R#DT#A", "AC788#R#UL", "AC788#R#REPORTS", "AC788#R#GR", "AC788#R#XX", "SPXACSTATION#USB")
                Assert.StartsWith("AC788#R#SN#" & SN & "#", r(0))
                Assert.EndsWith("#ERR_APPNOFILEEXE#42", r(0))
                ' Skip(4) drops "AC788", "R", "DT" and "A". The next six fields are day, month,
                ' year, hour, minute and second, in the order the DateTime constructor below
                ' consumes them.
                Dim t = r(1).Split("#"c).Skip(4).Select(AddressOf Integer.Parse).ToArray()
                Assert.InRange((New DateTime(t(2), t(1), t(0), t(3), t(4), t(5)) - Now).TotalSeconds, -10, 1)
                ' The 15 is the length of "date;gas" & vbCrLf & "1;2" & vbCrLf (8+2+3+2). GR#1
                ' echoes bRefrigerantType = 1 from the ini.
                Assert.Equal({"AC788#R#UL#0", "AC788#R#REPORTS#I#1#1#AC788reports.csv#15#AC788#R#REPORTS#D#date;gas" & vbCrLf & "1;2" & vbCrLf,
                              "AC788#R#GR#1", "AC788#R#ERR", "SPXACSTATION#USB#AC788#" & SN}, r.Skip(2))
                File.Delete("NANDFlash/ac/AC788reports.csv")
                File.Delete("NANDFlash/ac/AC788_values.ini")
                ' With both files deleted, REPORTS is answered NO and GR falls back to 2.
                Assert.Equal({"AC788#R#REPORTS#NO", "AC788#R#GR#2"}, Talk(4007, "AC788#R#REPORTS", "AC788#R#GR"))
            End Sub)
    End Sub

    <Fact>
    Public Sub Interface_AnswersTheWriteCommands()
        InFreshFlash(
            Sub()
                ' SE and SEDXP are each sent twice. The first gets the file framed like an upload,
                ' the second gets NO. Of the three DT commands, one has 31 February, one the year
                ' 2050 and one a malformed day; the expected replies refuse all three.
                File.WriteAllText("NANDFlash/ac/ResultDataFile.xml", "<r/>")
                File.WriteAllText("NANDFlash/ac/ResultIXTEVIO.xml", "<x/>")
                ' A clock set is checked only where it is refused: an accepted one sets this machine's clock.
                Assert.Equal({"AC788#W#COMUNICATION#OK", "AC788#W#UL#OK", "AC788#W#SN#ERR", "AC788#W#TA#OK",
                              "AC788#W#SE#I#1#1#ResultDataFile.xml#4#AC788#W#SE#D#<r/>", "AC788#W#SE#NO",
                              "AC788#W#SEDXP#I#1#1#ResultIXTEVIO.xml#4#AC788#W#SEDXP#D#<x/>", "AC788#W#SEDXP#NO",
                              "AC788#W#LA#OK#none.exe", "AC788#W#LA#ERR", "AC788#W#OSPROGRAM#INIT",
                              "AC788#W#DT#ERR", "AC788#W#DT#ERR", "AC788#W#DT#ERR", "AC788#W#ERR", "AC788#W#ERR"},
                             Talk(4007, "AC788#W#COMUNICATION", "AC788#W#UL", "AC788#W#SN#" & SN, "AC788#W#TA", "AC788#W#SE", "AC788#W#SE",
                                  "AC788#W#SEDXP", "AC788#W#SEDXP", "AC788#W#LA#\NANDFlash\ac\#none.exe", "AC788#W#LA", "AC788#W#OSPROGRAM",
                                  "AC788#W#DT#A#31#02#2024#10#00", "AC788#W#DT#A#01#01#2050#10#00", "AC788#W#DT#A#1.2.3#01#2024#10#00",
                                  "AC788#W#XX", "HELLO"))
            End Sub)
    End Sub

    <Fact>
    Public Sub BackupUpdateInstallReset_SendTheAppFilesOneByOneOnTheAcks()
        InFreshFlash(
            Sub()
                Dim sequence =
                    Function(cmd As String)
                        File.WriteAllText("NANDFlash/ac/a.txt", "a.txt data")
                        File.WriteAllText("NANDFlash/ac/b.dll", "b.dll data")
                        ' The first reply frames one file as 1 of 2. Each ack then draws the next
                        ' reply, the last ack drawing the command's final answer. Both files are
                        ' rewritten on every call because IN and RE remove them.
                        Dim r = Talk(4007, "AC788#W#" & cmd, "AC788#W#" & cmd & "#OK#1#2", "AC788#W#" & cmd & "#OK#2#2")
                        Assert.StartsWith("AC788#W#BA#I#1#2#", r(0))
                        Assert.StartsWith("AC788#W#BA#I#2#2#", r(1))
                        ' Substring(16) cuts off "AC788#W#BA#I#n#2", and the sort makes the check
                        ' independent of which file is sent first.
                        Assert.Equal({"#a.txt#10#AC788#W#BA#D#a.txt data", "#b.dll#10#AC788#W#BA#D#b.dll data"}, r.Take(2).Select(Function(f) f.Substring(16)).OrderBy(Function(f) f))
                        Return r(2)
                    End Function
                Assert.Equal("AC788#W#BA#ENDOK", sequence("BA"))
                Assert.Equal("AC788#W#UP#GO", sequence("BU"))
                ' Each step starts from the files the step before left. After BI, a.txt sits in
                ' NANDFlash itself and b.dll is gone.
                Assert.Equal({"a.txt", "b.dll"}, Files("NANDFlash/ac"))
                Assert.Equal("AC788#W#IN#GO", sequence("BI")) ' an install keeps only the data files, out of the app folder
                Assert.Equal({"a.txt"}, Files("NANDFlash"))
                Assert.Empty(Files("NANDFlash/ac"))
                Assert.Equal("AC788#W#RE#OK", sequence("RE"))
                Assert.Empty(Files("NANDFlash"))
                Assert.Empty(Files("NANDFlash/ac"))
            End Sub)
    End Sub

    <Fact>
    Public Sub Uploads_WriteTheirFile()
        InFreshFlash(
            Sub()
                ' 30000 characters cycling through every byte value, '#' and NUL included. The
                ' file is still written whole, because the frame carries the data length.
                Dim big = New String(Enumerable.Range(0, 30000).Select(Function(i) ChrW(i Mod 256)).ToArray())
                ' Upload paths with and without a leading backslash are accepted, and the splash
                ' is written into NANDFlash itself. The TA activation upload is answered with a
                ' frame of act.val that carries the serial, 14 NUL characters, RAC1 and False.
                Assert.Equal({"AC788#W#UP#GO", "AC788#W#UP#OK#1#1#", "AC788#W#IN#OK#1#1#", "AC788#W#RS#OK#1#1#", "AC788#W#OSPROGRAM#SPLASHOK", "AC788#W#ERR",
                              Frame("TA", "act.val", "SerialNumber,PersonalCode,RAC,Status" & vbCrLf & SN & "," & New String(ChrW(0), 14) & ",RAC1,False" & vbCrLf)},
                             Talk(4007, "AC788#W#UP", Frame("UP", "NANDFlash\ac\up.txt", "up"), Frame("IN", "\NANDFlash\ac\in.bin", big),
                                  Frame("RS", "NANDFlash\ac\rs.txt", "rs"), Frame("OSPROGRAM", "NANDFlash\splash.bmp", "BM"), Frame("XX", "NANDFlash\ac\xx.txt", "xx"),
                                  Frame("TA", "NANDFlash\ac\act.txt", "Serial,Code,RAC" & vbCrLf & SN & ",PC1,RAC1" & vbCrLf)))
                Assert.Equal({"up", big, "rs", "BM"}, {"NANDFlash/ac/up.txt", "NANDFlash/ac/in.bin", "NANDFlash/ac/rs.txt", "NANDFlash/splash.bmp"}.Select(Function(f) Latin1.GetString(File.ReadAllBytes(f))))
                Assert.Equal({"in.bin", "rs.txt", "up.txt"}, Files("NANDFlash/ac")) ' the activation file and its .val are gone
            End Sub)
    End Sub

    <Fact>
    Public Sub Asanet_AnswersSerialTakesTheOrderListAndDropsASentResult()
        InFreshFlash(
            Sub()
                ' Both the result file and the A1_2.STOP file are gone after the SE#…#OK command.
                File.WriteAllText("NANDFlash/ac/A1_2_x_AsanetResult.xml", "<r/>")
                File.WriteAllText("NANDFlash/ac/A1_2.STOP", "")
                Dim r = Talk(4001, "AC788#R#SN", "SPXACSTATION#USB", Frame("ASALIST", "NANDFlash\ac\AsanetServices.txt", "A1/2;New"),
                             Frame("ASALIST", "AsanetServices.txt", "A3/4;New"), "AC788#W#XX",
                             "AC788#W#SE#A1_2_x_AsanetResult.xml#OK")
                ' On port 4001, the SN reply ends with the second line of Windows/osversion, its
                ' spaces removed.
                Assert.Equal("AC788#R#SN#" & SN & "#" & File.ReadAllLines("Windows/osversion")(1).Replace(" ", ""), r(0)) ' the serial alone, no error after it
                ' The final empty string is the SE#…#OK command drawing no reply within the 2 s
                ' wait.
                Assert.Equal({"SPXACSTATION#USB#AC788PRO#" & SN, "AC788#W#ASALIST#OK", "AC788#W#ASALIST#OK", "AC788#W#ERR", ""}, r.Skip(1))
                Assert.Equal({"AsanetServices.txt"}, Files("NANDFlash/ac"))
                Assert.Equal("A3/4;New", File.ReadAllText("NANDFlash/ac/AsanetServices.txt")) ' a bare name too: in the app's folder
            End Sub)
    End Sub

    <Fact>
    Public Sub Listeners_TakeTheNextClientAfterADiscovery()
        ' The flag is set by hand to take the path a discovery would leave for the listeners.
        SERVER_AC788.modApp.blnNewComunication = True ' as a UDP discovery leaves it
        For Each port In {4007, 4017, 4001}
            For client = 1 To 3
                Assert.StartsWith("AC788#R#SN#" & SN & "#", Talk(port, "AC788#R#SN")(0))
            Next
            ' A relaunch replaces the listener: one left (here the old ones would share the port).
            Threading.Thread.Sleep(300)
            ' In /proc/net/tcp the local port appears in hex, 4007 as ":0FA7", followed by a
            ' remote address of zeros and state 0A, which is LISTEN; exactly one such line may
            ' remain per port.
            Assert.Equal(1, File.ReadAllLines("/proc/net/tcp").Count(Function(l) l.Contains(":" & port.ToString("X4") & " 00000000:0000 0A")))
        Next
        ' A replaced listener's thread ends once a newer one takes a client: clients add no threads.
        Dim threads = Function() CInt(File.ReadAllLines("/proc/self/status").First(Function(l) l.StartsWith("Threads:")).Substring(8).Trim)
        ' The thread count comes from /proc/self/status. The margin of 4 leaves room for threads
        ' the runtime starts on its own.
        Dim before = threads()
        For client = 1 To 10
            Talk(4001, "AC788#R#SN")
        Next
        Assert.InRange(threads(), 0, before + 4)
    End Sub

End Class
