' State object for reading client data asynchronously
Public Class StateObject
    ' Client  socket.
    Public workSocket As Net.Sockets.Socket = Nothing
    ' Size of receive buffer.
    Public BufferSize As Integer = 2048
    ' Receive buffer.
    Public buffer(BufferSize) As Byte
    ' Received data string.
    Public sb As New Text.StringBuilder
End Class

''' <summary>
''' All fields are public with no constructor, so every String starts as Nothing until assigned.
''' </summary>
Public Class SIS
    Public m_strName As String
    Public m_strIP As String
    Public m_strMAC As String
    Public m_strMask As String
    Public m_strApplication As String
    Public m_strHardware As String
    Public m_strSerNumber As String
    Public m_SISStatus As SISStatusConst
    Public m_strAccess As String
    ''' <summary>
    ''' Each bit flags one capability; test a bit with And, since several may be set at once.
    ''' </summary>
    Public m_Capabilities As Integer 'bit mask
    Public m_strType As String
    Public m_crashLog As String
    Public m_initTime As Long
    Public m_nextPack As Integer

    ''' <summary>
    ''' Normal is 0, so a new SIS reports Normal until its status is set.
    ''' </summary>
    Public Enum SISStatusConst
        Normal = 0
        Diagnostics = 1
        Crashing = -1
    End Enum
End Class
