Option Explicit On

Imports System
Imports System.Text

Namespace OBVODEXSensors.CmdBuf
''' <summary>
''' Numbers as the sensor protocol writes them: one char a byte, most significant byte first.
''' </summary>
Public Class OBVODEXCmdBuf

    ' The size in bytes; the signed sizes are negative.
    Public Enum ByteSize As Integer
        UINT8 = 1
        UINT16 = 2
        UINT32 = 4
        INT8 = -1
        INT16 = -2
        INT32 = -4
    End Enum

    Public Shared Function BinUINT8(ByVal Value As Long) As String
        Return ToBinary(Value, 1)
    End Function

    Public Shared Function BinINT8(ByVal Value As Long) As String
        Return ToBinary(Value, 1)
    End Function

    Public Shared Function BinUINT16(ByVal Value As Long) As String
        Return ToBinary(Value, 2)
    End Function

    Public Shared Function BinINT16(ByVal Value As Long) As String
        Return ToBinary(Value, 2)
    End Function

    Public Shared Function BinUINT32(ByVal Value As Long) As String
        Return ToBinary(Value, 4)
    End Function

    Public Shared Function BinINT32(ByVal Value As Long) As String
        Return ToBinary(Value, 4)
    End Function

    Private Shared Function ToBinary(ByVal Value As Long, ByVal Bytes As Integer) As String
        Dim sb As New StringBuilder
        For i As Integer = Bytes - 1 To 0 Step -1
            sb.Append(ChrW(CInt((Value >> (8 * i)) And &HFF)))
        Next
        Return sb.ToString
    End Function

    ' The chars of BinStr read as one unsigned number, most significant first.
    Public Shared Function BinaryToInt(ByVal BinStr As String) As Long
        Dim tempval As Long = 0
        For Each c As Char In BinStr
            tempval = (tempval << 8) Or (AscW(c) And &HFF)
        Next
        Return tempval
    End Function

    ' Reads a number of that size off the front of sb and removes it.
    Public Shared Function PullValue(ByVal sb As StringBuilder, ByVal Size As ByteSize) As Long
        Dim bytes As Integer = Math.Abs(Size)
        Dim tempval As Long = BinaryToInt(sb.ToString(0, bytes))
        sb.Remove(0, bytes)
        If Size < 0 And tempval >= (1L << (8 * bytes - 1)) Then tempval -= 1L << (8 * bytes)
        Return tempval
    End Function

    Public Shared Function BinaryToHex(ByVal BinStr As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In BinStr
            sb.Append((AscW(c) And &HFF).ToString("X2"))
        Next
        Return sb.ToString
    End Function

End Class
End Namespace
