Imports System
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

Class UDPTestBroadcastACSPC

    ''' <summary>
    ''' Binds UDP port 3014 when the class is first used; the listener thread reads discovery
    ''' requests from this client.
    ''' </summary>
    Public Shared srvListenBroadCast As New UdpClient(3014)
    ''' <summary>
    ''' Bound to local port 3015 and used only to send the reply back to whoever sent a discovery
    ''' request.
    ''' </summary>
    Public Shared srvSendBroadCastInterface As New UdpClient(3015)

    Public Shared listenerInterface As Socket

    Private Shared thServer As Thread
    Private Shared thServer_old As Thread

    Private Const PORT_UDP_LISTEN_ACSPC As Integer = 3014
    Private Const PORT_UDP_SEND_ACSPC As Integer = 3015


    Private Shared strIp As String = ""
    Private Shared strLocalIp As String = ""
    Private Shared strSn As String = Nothing
    Private Shared textPacket As String = Nothing
    Private Shared textBytes As Byte() = Nothing
    Private Shared b As Byte() = Nothing
    Private Shared strDati As String = Nothing
    ''' <summary>
    ''' Passed by reference to Receive, which overwrites it with the sender's endpoint, so the
    ''' broadcast address here is only a starting value.
    ''' </summary>
    Private Shared ep As New IPEndPoint(IPAddress.Broadcast, PORT_UDP_LISTEN_ACSPC)
    ''' <summary>
    ''' Reused for every reply: its address is replaced with the last sender's address before each
    ''' send.
    ''' </summary>
    Private Shared ep2 As New IPEndPoint(IPAddress.Any, PORT_UDP_SEND_ACSPC)

    'Launch listening thread Acspc udp interface
    Public Shared Sub LaunchInterfaceUdpThread()
        ' A background thread, so the receive loop does not keep the process alive when the
        ' application exits.
        thServer = New Thread(AddressOf Test_BroadCast_Interface)
        thServer.IsBackground = True
        thServer.Start()
    End Sub

    'If new packet available
    Public Shared Sub Test_BroadCast_Interface()
        Do
            Try
                ' Blocks until a datagram arrives on port 3014 and stores the sender's address and
                ' port in ep.
                b = srvListenBroadCast.Receive(ep)
                If b.Length > 0 Then
                    strDati = System.Text.Encoding.ASCII.GetString(b, 0, b.Length)
                    ' Only datagrams that begin with this prefix get a reply; any other content is
                    ' ignored and the loop waits again.
                    If ((strDati.StartsWith("SPXACSTATION#UDP"))) Then

                        blnNewComunication = True

                        strSn = gstrSN

                        System.Threading.Thread.Sleep(200)

                        ' The reply goes to the sender's IP address but always to port 3015,
                        ' whatever source port the request came from.
                        ep2.Address = ep.Address
                        ep2.Port = PORT_UDP_SEND_ACSPC


                        Dim appInfo As String = ""
                        If (System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt")) Then
                            appInfo = app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False)
                        End If
                        ' Reply layout is prefix#model#serial#versionText; if the version file is
                        ' missing, appInfo stays empty and the packet ends with "#".
                        textPacket = "SPXACSTATION#UDP#AC788PRO#" & strSn & "#" & appInfo

                        If (System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt")) Then
                            ' The file is read a second time here; if its text contains "ACS752",
                            ' the model field becomes ACS752 instead of AC788PRO, for example
                            ' "SPXACSTATION#UDP#ACS752#" & strSn & "#" & appInfo.
                            If (InStr(app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False), "ACS752") > 0) Then
                                textPacket = "SPXACSTATION#UDP#ACS752#" & strSn & "#" & appInfo
                            End If
                        End If

                        textBytes = System.Text.Encoding.ASCII.GetBytes(textPacket)
                        srvSendBroadCastInterface.Send(textBytes, textBytes.Length, ep2)

                        'Restart communication interface if not alive
                        System.Threading.Thread.Sleep(1000)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.Collect()

                        ' After each reply, an existing client connection is closed and the TCP
                        ' listener is relaunched, but only when neither the keep-alive flag nor
                        ' the app-download flag is set.
                        If (ACSPCSocketListener.handler IsNot Nothing) Then
                            If ((Not ACSPCSocketListener.blnKAInterface) And (Not ACSPCSocketListener.blnComunicationAppDownload)) Then
                                ' Shutdown is attempted only on a connected socket; Close and
                                ' clearing the reference happen either way.
                                If (ACSPCSocketListener.handler.Connected) Then
                                    ACSPCSocketListener.handler.Shutdown(SocketShutdown.Both)
                                End If
                                ACSPCSocketListener.handler.Close()
                                ACSPCSocketListener.handler = Nothing
                                ACSPCSocketListener.LaunchListeningInterface()
                            End If
                        End If
                        Continue Do
                    End If
                End If
            Catch ex As SocketException
                Continue Do
            Catch ex As Exception
                ' Any other error closes the shared listening client and ends the thread, so
                ' discovery requests on port 3014 get no reply after that.
                If Not (srvListenBroadCast Is Nothing) Then
                    srvListenBroadCast.Close()
                End If
                Exit Do
            End Try
        Loop
    End Sub

End Class
