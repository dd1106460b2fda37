Imports System
Imports System.Text
Imports System.Net.Sockets
Imports System.Windows.Forms

Class StateObject
    ' Client socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public Const BufferSize As Integer = 10240
    ' Receive buffer.
    Public buffer(10240) As Byte
    ' Received data string.
    Public sb As New StringBuilder
End Class
