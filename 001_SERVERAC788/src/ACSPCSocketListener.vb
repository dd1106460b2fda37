Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' TCP listener of the ACSPC tool (found through the UDP 3014 discovery). It speaks the same
''' command protocol as the Interface listener: each accepted client is read by
''' AsynchronousSocketListener.ReadCallback. Listener, client socket, flags and keep-alive timer
''' are its own.
''' </summary>
Class ACSPCSocketListener
    Public Shared listener As Socket
    Private Const PORT As Integer = 4017
    Public Shared handler As Socket
    Public Shared blnKAInterface As Boolean = False
    Public Shared blnComunicationAppDownload As Boolean = False
    Public Shared WithEvents tmrKAInterface As System.Windows.Forms.Timer
    Private Shared count_no_comunication As Integer = 0

    Public Shared Sub LaunchListeningInterface()
        Dim t As New Thread(AddressOf ACSPCSocketListener.StartListening_Interface)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Shared Sub StartListening_Interface()
        Try
            ' A relaunch replaces the listener that accepted the previous client.
            If listener IsNot Nothing Then listener.Close()
            listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            listener.Bind(New IPEndPoint(IPAddress.Any, PORT))
            listener.Listen(100)
            listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listener)
        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
    End Sub

    Public Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        Try
            handler = CType(ar.AsyncState, Socket).EndAccept(ar)
            blnKAInterface = False
            blnComunicationAppDownload = False
            count_no_comunication = 0
            Dim state As New StateObject
            state.workSocket = handler
            handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf AsynchronousSocketListener.ReadCallback), state)
        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
    End Sub

    Private Shared Sub tmrKAInterface_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrKAInterface.Tick
        If blnKAInterface = True And handler IsNot Nothing Then
            count_no_comunication += 1
            If count_no_comunication > 20 Then
                If handler.Connected Then handler.Shutdown(SocketShutdown.Both)
                handler.Close()
                handler = Nothing
                count_no_comunication = 0
                blnKAInterface = False
                LaunchListeningInterface()
            End If
        End If
    End Sub

End Class
