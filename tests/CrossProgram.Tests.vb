' The programs together as the unit runs them: the app (AC788app.exe in the unit, as ./start.sh starts it)
' starts the network server from \NANDFlash\ac\ at boot; a peer on 127.0.0.1 drives the jobs that cross
' them (IXTEVIO and the PC tool on TCP 4007, Asanet on TCP 4001). The server hands each job to the app by
' window messages, the app answers by WM_COPYDATA. Each test boots the app and leaves no program behind.
Public Class CrossProgram
    Implements IDisposable
    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
    Private ReadOnly app As New UnitApp
    Private Const Vehicle = "Rossi#FIAT#Punto#AB123CD#12345#VIN0001"

    Public Sub New()
        For Each s In {"/NANDFlash/ac/", "/Server/"}.Select(Function(f) UnitApp.Unit & f & "SERVER_AC788.exe")
            If File.Exists(s & ".kept") Then File.Move(s & ".kept", s)   ' the server goes with the app here
        Next
        ' Listeners of the server tests (in this process) would share the ports.
        SERVER_AC788.AsynchronousSocketListener.listener?.Close()
        SERVER_AC788.AsynchronousSocketListenerAsanet.listenerAsanet?.Close()
        ' The main form the page tests made in this process is not the app the server looks for by its title.
        If AC788app.modMain.fMain IsNot Nothing Then AC788app.modMain.fMain.Text = "pages under test" : Windows.Forms.Application.DoEvents()
        UnitApp.Sim("RecoveryRate", "0.05") : UnitApp.Sim("Vehicle", "0.4") : UnitApp.Sim("VehicleOil", "8") : UnitApp.Sim("SeparatorOil", "0")
    End Sub

    ' The app on standby, its server answering.
    Private Sub Boot()
        app.Start()
        Assert.True(app.WaitShown("!Olio_usato", 60), "no standby page")
        Using pc As New Peer(4007)
            Assert.Equal("AC788#W#APPRUNNING#YES", pc.Ask("AC788#W#APPRUNNING"))
        End Using
    End Sub

    ' The programs of this unit (the app and the server, also those started by them).
    Private Shared Function Programs() As Process()
        Return Process.GetProcesses().Where(
            Function(p)
                Try
                    Dim cmd = File.ReadAllText("/proc/" & p.Id & "/cmdline")
                    Return (cmd.Contains("AC788app.exe") OrElse cmd.Contains("SERVER_AC788.exe")) AndAlso
                        File.ReadAllText("/proc/" & p.Id & "/environ").Split(ChrW(0)).Contains("CE_ROOT=" & UnitApp.Unit)
                Catch ex As Exception
                    Return False
                End Try
            End Function).ToArray()
    End Function

    Private Shared Function Within(cond As Func(Of Boolean), seconds As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Programs()
            p.Kill() : p.WaitForExit(10000)
        Next
        app.Dispose()
        If AC788app.modMain.fMain IsNot Nothing Then AC788app.modMain.fMain.Text = "AC788PRO"
    End Sub

    ' A peer of the server: one connection; what the server sends is gathered and taken in its order.
    Private Class Peer
        Implements IDisposable
        Private ReadOnly c As Net.Sockets.TcpClient
        Private got As String = ""
        Public Closed As Boolean

        Public Sub New(port As Integer)
            For i = 1 To 100
                Try
                    c = New Net.Sockets.TcpClient("127.0.0.1", port)
                    Return
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(300)
                End Try
            Next
            Throw New TimeoutException("no server on port " & port)
        End Sub

        Public Sub Send(s As String)
            c.Client.Send(Latin1.GetBytes(s))
        End Sub

        ' What arrives: the first bytes within ms, then until it pauses.
        Private Sub Read(ms As Integer)
            Dim buf(65535) As Byte
            While Not Closed AndAlso c.Client.Poll(ms * 1000, Net.Sockets.SelectMode.SelectRead)
                Dim n = 0
                Try
                    n = c.Client.Receive(buf)
                Catch ex As Net.Sockets.SocketException
                End Try
                Closed = n = 0
                got &= Latin1.GetString(buf, 0, n) : ms = 300
            End While
        End Sub

        ' The reply to a command.
        Public Function Ask(cmd As String) As String
            Send(cmd)
            Read(5000)
            Ask = got : got = ""
        End Function

        ' What came up to the end of the first text matching pattern, waiting for it at most seconds.
        Public Function Await(pattern As String, Optional seconds As Integer = 30) As String
            Dim sw = Stopwatch.StartNew(), m = Text.RegularExpressions.Regex.Match(got, pattern)
            Do Until m.Success OrElse sw.Elapsed.TotalSeconds > seconds OrElse Closed
                Read(500)
                m = Text.RegularExpressions.Regex.Match(got, pattern)
            Loop
            Assert.True(m.Success, "no " & pattern & " in: " & got & If(Closed, " (closed)", ""))
            Await = got.Substring(0, m.Index + m.Length) : got = got.Substring(m.Index + m.Length)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            c.Close()
            Threading.Thread.Sleep(1000)                     ' the server listens anew once a peer left
        End Sub
    End Class

    ' IXTEVIO: a recovery asked for with the vehicle's details; the app runs it from standby (busy
    ' elsewhere), the states it reports come with IXTEVIO_CONTINUE, the result with SEDXP.
    <Fact>
    Public Sub Ixtevio_RecoveryWithItsDetails_StatesThenResult()
        Boot()
        Using ix As New Peer(4007)
            Assert.Equal("AC788#R#TODXP#RECUPERO#PRC_START#endl", ix.Ask("AC788#W#IXTEVIO_RECOVERY#" & Vehicle))
            Assert.Equal(Vehicle.Split("#"c), File.ReadAllLines(UnitApp.Unit & "/Server/TaskIXTEVIODetails.txt"))
            Assert.True(app.WaitShown("!Cliente", 15), "no vehicle data page")
            Assert.Equal("AC788#R#TODXP##PRC_START#endline", ix.Ask("AC788#W#IXTEVIO_CONTINUE"))
            Assert.Equal("AC788#R#TODXP#VUOTO#PRC_START#endl", ix.Ask("AC788#W#IXTEVIO_VACUUM#" & Vehicle))
            Assert.Equal("AC788#R#TODXP##PRC_BUSY#endline", ix.Ask("AC788#W#IXTEVIO_CONTINUE"))
            Assert.Equal("AC788#R#TODXP#CONTINUE#OK#endl", ix.Ask("AC788#W#IXTEVIO_CONTINUE"))
            app.Press("Return")
            Dim state = ""
            Assert.True(Within(Function()
                                   state = ix.Ask("AC788#W#IXTEVIO_CONTINUE")
                                   Return state <> "AC788#R#TODXP#CONTINUE#OK#endl"
                               End Function, 90), "no state")
            Assert.Equal("AC788#R#TODXP##PRC_END#endline", state)
            Assert.True(app.Shown("!Esito_recupero"))
            Dim frame = ix.Ask("AC788#W#SEDXP"), xml = UnitApp.Unit & "/NANDFlash/ac/ResultIXTEVIO.xml"
            Assert.StartsWith("AC788#W#SEDXP#I#1#1#ResultIXTEVIO.xml#", frame)
            Dim doc = XDocument.Parse(frame.Substring(frame.IndexOf("AC788#W#SEDXP#D#") + 16).TrimStart(ChrW(&HEF), ChrW(&HBB), ChrW(&HBF)))
            Assert.Equal({"Rossi", "AB123CD", "FIAT", "Punto", "12345"}, {"NAME", "REGISTRATION", "MANUFACTURER", "MODEL", "ODOMETER"}.Select(Function(e) doc.Descendants(e).First().Value))
            Assert.False(File.Exists(xml))                                  ' sent once
            Assert.Equal("AC788#W#SEDXP#NO", ix.Ask("AC788#W#SEDXP"))
            Assert.Equal("", ix.Ask("AC788#W#IXTEVIO_STOP"))
            Assert.True(ix.Closed)
        End Using
    End Sub
    ' Asanet: on connecting, the app's answer to the server's query (91) shows in what the server sends
    ' (not running: a START of the day without result is stopped; running: the order's state). The order
    ' list the peer sends on the app's request is listed; the operator starts an order, withdraws it,
    ' starts it again and runs a vacuum: START and STOP reach the peer, the result comes as an SE frame.
    <Fact>
    Public Sub Asanet_OrderListStartStopAndTheResultPushed()
        Dim ini = UnitApp.Unit & "/NANDFlash/ac/AC788lib_values.ini", line = "AB123CD;FIAT;Punto;188;0001;ABC;12345;VIN0001;4711;2;New;Mr;Mario;Rossi;Via Roma 1;Roma;00100;061234;01.01.2026"
        File.WriteAllLines(ini, {"bAsanetFile = 1"}.Concat(If(File.Exists(ini), File.ReadAllLines(ini).Where(Function(l) Not l.StartsWith("bAsanetFile")), {})))
        File.WriteAllText(UnitApp.Unit & "/NANDFlash/ac/4711_1.STOP", "4711/1;START")
        UnitApp.Sim("Vehicle", "0")
        Boot()
        Using udp As New Net.Sockets.UdpClient(), alive As New Threading.Timer(Sub(o) udp.Send(Latin1.GetBytes("SPXACSTATION#UDP"), 16, "127.0.0.1", 3002), Nothing, 0, 3000)
            Dim asa As New Peer(4001)
            asa.Await("AC788#W#ASASERVICE#4711/1#STOP")                  ' ASANET_NOT_RUNNING
            app.Press("F7", "4")
            asa.Await("AC788#R#ASALIST")
            Assert.Equal("AC788#W#ASALIST#OK", asa.Ask("AC788#W#ASALIST#I#1#1#NANDFlash\ac\AsanetServices.txt#" & line.Length & "#AC788#W#ASALIST#D#" & line))
            Assert.Equal(line, File.ReadAllText(UnitApp.Unit & "/NANDFlash/ac/AsanetServices.txt"))
            Assert.True(app.WaitShown("!Ok", 15), "no order listed")
            app.Press("Return")
            asa.Await("AC788#W#ASASERVICE#4711/2#START")
            asa.Send("AC788#W#ASASERVICE#OK#START")
            Assert.True(Within(Function() File.Exists(UnitApp.Unit & "/NANDFlash/ac/4711_2.STOP"), 10))
            asa.Dispose()
            asa = New Peer(4001)                                         ' ASANET_RUNNING
            asa.Await("AC788#W#ASASERVICESTATE#4711/2#START")
            app.Press("Escape")
            asa.Await("AC788#W#ASASERVICE#4711/2#STOP")
            asa.Send("AC788#W#ASASERVICE#OK#STOP#4711/2")
            Assert.True(Within(Function() Not File.Exists(UnitApp.Unit & "/NANDFlash/ac/4711_2.STOP"), 10))
            Assert.True(app.WaitShown("!Ok", 15))
            app.Press("Return")
            asa.Await("AC788#W#ASASERVICE#4711/2#START")
            asa.Send("AC788#W#ASASERVICE#OK#START")
            Threading.Thread.Sleep(1000)
            app.Press("Return")
            Assert.True(app.WaitShown("!Vuoto", 15), "no procedures of the order")
            app.Press("2")
            Assert.True(app.WaitShown("!Cliente", 15))
            app.Press("Return")
            Assert.True(app.WaitShown("!Inserire_il_tempo_di_vuoto", 30))
            app.Press("1", "Delete", "Return")
            Dim frame = asa.Await("(?s)AC788#W#SE#I#1#1#4711_2_[YN]_AsanetResult.xml#\d+#AC788#W#SE#D#.*?</RESULTS>", 90)
            Assert.Contains("<REGISTRATION>AB123CD</REGISTRATION>", frame)
            asa.Send("AC788#W#SE#" & Text.RegularExpressions.Regex.Match(frame, "4711_2_._AsanetResult.xml").Value & "#OK")
            Assert.True(Within(Function() Directory.GetFiles(UnitApp.Unit & "/NANDFlash/ac", "*_AsanetResult.xml").Length = 0, 10), "result not dropped")
            asa.Dispose()
        End Using
    End Sub
    ' Remote assistance: while RA.txt is there the app sends its data, which REMOTE_ASSISTANCE_START returns;
    ' the remote desktop frame is the app's window; KEY types into the focused app.
    <Fact>
    Public Sub RemoteAssistance_TheAppsDataItsScreenAndKeys()
        Boot()
        Using pc As New Peer(4007)
            Assert.Equal("AC788#W#REMOTE_ASSISTANCE_START#DATAERR", pc.Ask("AC788#W#REMOTE_ASSISTANCE_START"))
            Dim data = ""
            Assert.True(Within(Function()
                                   data = pc.Ask("AC788#W#REMOTE_ASSISTANCE_START")
                                   Return data <> "AC788#W#REMOTE_ASSISTANCE_START#DATAERR"
                               End Function, 10), "no data from the app")
            ' EV status; the eleven readings name=value=unit; title, phase and message of the procedure.
            Assert.Matches("^AC788#W#REMOTE_ASSISTANCE_START#REMOTE_ASSISTANCE_START;\d+;(\(\w\)\w+=[-\d.]+=!\w+;){11};[^;]*;[^;]*;[^;]*$", data)
            Assert.Contains(";(C)Refrigerant=", data)
            Dim rd = pc.Ask("AC788#W#REMOTEDESKTOP#START")
            Assert.StartsWith("AC788#W#RD#I#1#1#img.jpg#", rd)
            Assert.True(File.Exists(UnitApp.Unit & "/NANDFlash/ac/RD.txt"))
            Using jpg As New Drawing.Bitmap(New MemoryStream(Latin1.GetBytes(rd.Substring(rd.IndexOf("@"c) + 1))))
                Assert.Equal(New Drawing.Size(320, 240), jpg.Size)
                Assert.True(Enumerable.Range(0, 240).Select(Function(y) jpg.GetPixel(160, y).ToArgb).Distinct.Count > 2, "no picture")
            End Using
            Process.Start("xdotool", "search --onlyvisible --name ^AC788PRO$ windowfocus --sync").WaitForExit(10000)
            Assert.Equal("AC788#W#KEY#OK", pc.Ask("AC788#W#KEY#118"))                 ' F7: the main menu
            Assert.True(app.WaitShown("!Impostazioni", 15), "the key did not reach the app")
            Assert.Equal("AC788#W#KEY#OK", pc.Ask("AC788#W#KEY#27"))
            Assert.True(app.WaitShown("!Olio_usato", 15))
            Assert.Equal("AC788#W#RD#STOP", pc.Ask("AC788#W#REMOTEDESKTOP#STOP"))
            Assert.Equal("AC788#W#REMOTE_ASSISTANCE_STOP#OK", pc.Ask("AC788#W#REMOTE_ASSISTANCE_STOP"))
            Assert.False(File.Exists(UnitApp.Unit & "/NANDFlash/ac/RA.txt") OrElse File.Exists(UnitApp.Unit & "/NANDFlash/ac/RD.txt"))
        End Using
    End Sub

    ' App control: APPRUNNING while the app runs, KILLAPP ends it (WM_CLOSE to its form: the app leaves
    ' Application.Run and its process exits), LA starts it again (which starts its own server).
    <Fact>
    Public Sub AppControl_RunningKilledStartedAgain()
        Boot()
        Dim first = Programs().Single(Function(p) File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("AC788app.exe"))
        Using pc As New Peer(4007)
            Assert.Equal("AC788#W#KILLAPP#OK", pc.Ask("AC788#W#KILLAPP"))
            Assert.True(first.WaitForExit(20000), "the app did not end")
            Assert.Equal("AC788#W#APPRUNNING#NO", pc.Ask("AC788#W#APPRUNNING"))
            Assert.Equal("AC788#W#LA#OK#AC788app.exe", pc.Ask("AC788#W#LA#\NANDFlash\ac\#AC788app.exe"))
        End Using
        Assert.True(Within(Function() app.Shown("!Olio_usato"), 60), "the app did not start again")
        Threading.Thread.Sleep(5000)                                  ' it replaces the server
        Using pc As New Peer(4007)
            Assert.Equal("AC788#W#APPRUNNING#YES", pc.Ask("AC788#W#APPRUNNING"))
        End Using
    End Sub
End Class
