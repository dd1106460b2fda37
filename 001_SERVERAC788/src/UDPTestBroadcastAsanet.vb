Imports System
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

Class UDPTestBroadcastAsanet

    ''' <summary>
    ''' Binds UDP port 3002 when the class is first used; the listener thread reads discovery
    ''' requests from this client.
    ''' </summary>
    Public Shared srvListenBroadCast As New UdpClient(3002)
    ''' <summary>
    ''' Bound to local port 3003 and used only to send replies to discovery requests.
    ''' </summary>
    Public Shared srvSendBroadCastAsanet As New UdpClient(3003)

    Public Shared listenerAsanet As Socket

    Private Shared thServer As Thread

    Private Const PORT_UDP_LISTEN As Integer = 3002
    Private Const PORT_UDP_SEND_ASANET As Integer = 3003


    'Timer per segnalazione KA ad intervalli fissi
    Public Shared WithEvents tmrKAAsanet As System.Windows.Forms.Timer

    'Mantiene segnalazione kA in asanet    
    Private Shared count_no_comunication As Int32 = 0

    Private Shared strIp As String = ""
    Private Shared strLocalIp As String = ""
    Private Shared strSn As String = Nothing
    Private Shared textPacket As String = Nothing
    Private Shared textBytes As Byte() = Nothing
    Private Shared b As Byte() = Nothing
    Private Shared strDati As String = Nothing
    ''' <summary>
    ''' Passed by reference to Receive, which replaces it with the sender's endpoint.
    ''' </summary>
    Private Shared ep As New IPEndPoint(IPAddress.Broadcast, PORT_UDP_LISTEN)
    Private Shared ep2 As New IPEndPoint(IPAddress.Any, PORT_UDP_SEND_ASANET)

    'Launch listening thread Asanet udp interface
    Public Shared Sub LaunchAsanetUdpThread()
        thServer = New Thread(AddressOf Test_BroadCast_Asanet)
        thServer.IsBackground = True
        thServer.Start()
    End Sub

    'If new packet available
    Public Shared Sub Test_BroadCast_Asanet()
        Do
            Try
                b = srvListenBroadCast.Receive(ep)
                If b.Length > 0 Then
                    strDati = System.Text.Encoding.ASCII.GetString(b, 0, b.Length)

                    ' Only datagrams with this prefix are answered; the reply is always
                    ' "SPXACSTATION#UDP#AC788PRO#" & strSn & "#", sent to the sender's IP on port
                    ' 3003.
                    If ((strDati.StartsWith("SPXACSTATION#UDP"))) Then
                        strSn = gstrSN

                        System.Threading.Thread.Sleep(200)

                        ep2.Address = ep.Address
                        ep2.Port = PORT_UDP_SEND_ASANET
                        textPacket = "SPXACSTATION#UDP#AC788PRO#" & strSn & "#"
                        textBytes = System.Text.Encoding.ASCII.GetBytes(textPacket)
                        srvSendBroadCastAsanet.Send(textBytes, textBytes.Length, ep2)

                        ' Each valid request marks the peer as alive, so the tick handler starts
                        ' counting from zero again.
                        Interlocked.Exchange(count_no_comunication, 0)
                        System.Threading.Thread.Sleep(1000)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.Collect()

                        Continue Do
                    End If
                End If
                ' Every path through the Try block continues the loop, so the Exit Do below runs
                ' only after a non-socket exception.
                Continue Do
            Catch ex As SocketException
                Continue Do
            Catch ex As Exception
                ' After any non-socket error the shared listening client is closed and the thread
                ' ends, and no further requests are answered.
                If Not (srvListenBroadCast Is Nothing) Then
                    srvListenBroadCast.Close()
                End If
            End Try
            Exit Do
        Loop
    End Sub

    'Mantiene segnalazione kA in asanet    
    Private Shared Sub tmrKAAsanet_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrKAAsanet.Tick

        ' Nothing is counted while no client connection exists, so the counter only advances while
        ' a client is connected.
        If (AsynchronousSocketListenerAsanet.gHandlerAsanet IsNot Nothing) Then
            'Check if the PC is online and restore the client connection if not online

            If (count_no_comunication >= 5) Then
                'It's timed out
                If (AsynchronousSocketListenerAsanet.gHandlerAsanet.Connected) Then
                    AsynchronousSocketListenerAsanet.gHandlerAsanet.Shutdown(SocketShutdown.Both)
                End If
                AsynchronousSocketListenerAsanet.gHandlerAsanet.Close()
                AsynchronousSocketListenerAsanet.gHandlerAsanet = Nothing
                ' After the connection is dropped, the listener is always relaunched and the
                ' counter goes back to 0 for the next connection.
                count_no_comunication = -1
                If (count_no_comunication = -1) Then
                    AsynchronousSocketListenerAsanet.LaunchListeningAsanet()
                    count_no_comunication = 0
                End If
            Else
                Interlocked.Increment(count_no_comunication)

            End If
        End If

    End Sub

End Class
