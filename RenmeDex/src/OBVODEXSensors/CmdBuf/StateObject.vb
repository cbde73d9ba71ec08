Option Explicit On 

Imports System
Imports System.Text
Imports System.Net.Sockets

Namespace OBVODEXSensors.CmdBuf
Public Class StateObject


    Public workSocket As Socket = Nothing           ' Client socket.
    Public BufferSize As Integer = 1024 * 400        ' Size of receive buffer.
    ''' <summary>
    ''' The upper bound is inclusive, so the buffer holds BufferSize + 1 = 409601 bytes.
    ''' </summary>
    Public buffer(BufferSize) As Byte               ' Receive buffer.
    Public sb As New StringBuilder                  ' Received data string.

End Class 'StateObject
End Namespace
