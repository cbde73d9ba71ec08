Imports System.Net.Sockets
Imports System.Text
''' <summary>
''' Per-read state carried between receive callbacks; sb gathers text across calls.
''' </summary>
Public Class StateObject
    ' Client socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public BufferSize As Integer = 102400 * 4
    ' Receive buffer.
    Public buffer(BufferSize) As Byte
    ' Received data string.
    Public sb As New StringBuilder()

End Class
