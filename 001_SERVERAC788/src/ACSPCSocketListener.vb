Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' TCP listener of the ACSPC tool (found through the UDP 3014 discovery). It speaks the same
''' command protocol as the Interface listener: each accepted client is read by
''' AsynchronousSocketListener.ReadCallback, which keeps the session flags (keep-alive, download)
''' and drops a silent keep-alive client on its own timer; the flags here read those. Listener and
''' client socket are its own; it keeps accepting, so a client may follow one that left.
''' </summary>
Class ACSPCSocketListener
    Public Shared listener As Socket
    Private Const PORT As Integer = 4017
    Public Shared handler As Socket
    Public Shared WithEvents tmrKAInterface As System.Windows.Forms.Timer

    Public Shared ReadOnly Property blnKAInterface As Boolean
        Get
            Return AsynchronousSocketListener.blnKAInterface
        End Get
    End Property

    Public Shared ReadOnly Property blnComunicationAppDownload As Boolean
        Get
            Return AsynchronousSocketListener.blnComunicationAppDownload
        End Get
    End Property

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
            Dim l As Socket = CType(ar.AsyncState, Socket)
            handler = l.EndAccept(ar)
            l.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), l)
            Dim state As New StateObject
            state.workSocket = handler
            handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf AsynchronousSocketListener.ReadCallback), state)
        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
    End Sub

End Class
