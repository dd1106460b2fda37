' Answers UDP discovery broadcasts on a background thread that loops forever. Each datagram
' arriving on port 3004 is decoded as ASCII. If it starts with "SPXACSTATION#UDP", the thread sets
' blnNewComunication and builds a reply from the unit type, the serial gstrSN and the text of
' FullPackageVers.txt. The reply goes from port 3005 to the sender's address on port 3005.
' Progress is published through gstrDebug, which the form's display timer reads and clears.
Option Explicit On 
Option Strict On

Imports System
Imports System.Threading
Imports System.Threading.Thread
Imports System.Net
Imports System.Net.Sockets

Imports System.Data
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms

Imports System.IO

Class UDPTestBroadcastInterface
    Public Shared listenerInterface As Socket
    ''' <summary>
    ''' Both clients are bound to fixed local ports by shared initializers, so the binding happens
    ''' when the class is first used; a port already in use makes that first use fail.
    ''' </summary>
    Public Shared srvListenBroadCast As New UdpClient(PORT_UDP_LISTEN_INTERFACE)
    Public Shared srvSendBroadCastInterface As New UdpClient(PORT_UDP_SEND_INTERFACE)


    Private Const PORT_UDP_LISTEN_INTERFACE As Integer = 3004
    Private Const PORT_UDP_SEND_INTERFACE As Integer = 3005

    Public Shared gstrDebug As String = ""

#Region "SEND Global variables"
    Private Shared strIp As String = ""
    Private Shared strLocalIp As String = ""
    Private Shared strSn As String = Nothing

    Private Shared textPacket As String = Nothing
    Private Shared textBytes As Byte() = Nothing
    Private Shared b As Byte() = Nothing

    Private Shared strDati As String = Nothing
    ''' <summary>
    ''' ep starts as broadcast:3004 only as a placeholder, because Receive overwrites it with the
    ''' sender's endpoint.
    ''' </summary>
    Private Shared ep As New IPEndPoint(IPAddress.Broadcast, PORT_UDP_LISTEN_INTERFACE)
    Private Shared ep2 As New IPEndPoint(IPAddress.Any, PORT_UDP_SEND_INTERFACE)
#End Region

    Shared thServer As Thread
    Shared thServer_old As Thread


    ''' <summary>
    ''' Runs the loop on a background thread so it does not keep the process alive; frmTcpCE calls
    ''' this from a thread of its own.
    ''' </summary>
    Public Shared Sub LaunchInterfaceUdpThread()
        thServer = New Thread(AddressOf Test_BroadCast_Interface)
        thServer.IsBackground = True
        thServer.Start()

    End Sub

    Public Shared Sub Test_BroadCast_Interface()
        Do

            Try

                ' Receive a broadcast message
                gstrDebug = "Waiting for a UDP requests..."
                ' Blocks until a datagram arrives; ep is passed by reference and comes back
                ' holding the sender's address and port.
                b = srvListenBroadCast.Receive(ep)


                If (b.Length > 0) Then
                    strDati = System.Text.Encoding.ASCII.GetString(b, 0, b.Length)
                    If (strDati.StartsWith("SPXACSTATION#UDP")) Then
                        ' Echo the servers response on the screen
                        gstrDebug = "UDP question received..."
                        blnNewComunication = True

                        strSn = gstrSN


                        System.Threading.Thread.Sleep(200)

                        ' Send the response
                        ep2.Address = ep.Address
                        ' The reply goes to the sender's IP but always to port 3005, not to the
                        ' port the request came from.
                        ep2.Port = PORT_UDP_SEND_INTERFACE
                        Dim str As String = ""
                        If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") Then
                            str = app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False)
                        End If

                        ' Check AC type for send right broadcast respose
                        textPacket = "SPXACSTATION#UDP#AC788PRO#" & strSn & "#" & str
                        ' The type defaults to AC788PRO and switches to ACS752 only if the file
                        ' text contains "ACS752". For example, with serial 123, that file gives
                        ' "SPXACSTATION#UDP#ACS752#123#" followed by the file text. With no file,
                        ' the packet ends in "#".
                        If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") Then
                            If InStr(app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False), "ACS752") > 0 Then
                                textPacket = "SPXACSTATION#UDP#ACS752#" & strSn & "#" & str
                            End If
                        End If

                        textBytes = System.Text.Encoding.ASCII.GetBytes(textPacket)


                        srvSendBroadCastInterface.Send(textBytes, textBytes.Length, ep2)

                        ' For this second no Receive runs, so requests that arrive meanwhile wait
                        ' in the socket buffer.
                        System.Threading.Thread.Sleep(1000)

                        gstrDebug = "UDP risposta inviata!"

                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                        System.GC.Collect()

                        Continue Do
                    End If

                End If


            Catch ex As SocketException
                ' Socket errors, for example from Receive, are ignored and the thread goes
                ' straight back to waiting.
                Continue Do
            Catch ex As Exception
                ' Any other exception closes the listener and ends the thread; nothing here restarts it.
                If srvListenBroadCast IsNot Nothing Then
                    srvListenBroadCast.Close()
                End If

                Exit Sub
            End Try

        Loop

    End Sub


End Class


   
