Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Finds the sensors on the network: browse() sends one request by UDP to the BrowseAddress
''' setting, and every sensor that hears it answers with one datagram of text
''' ("Name=...;IP=...;Serial=..."). BrowseAck comes on the thread that called connect().
''' </summary>
Public Class Browser
    Public Event BrowseAck(ByVal NumSys As Integer, ByVal systems() As SIS)

    Private pPort As Integer = 3246
    Private pAddress As IPAddress
    Private pSocket As Socket
    Private pContext As SynchronizationContext
    Private pSystems As New List(Of SIS)

    Public Sub connect()
        pContext = If(SynchronizationContext.Current, New SynchronizationContext)
        pSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        pSocket.EnableBroadcast = True
        pAddress = IPAddress.Parse(ConfigurationManager.AppSettings("BrowseAddress"))
        ' Kept on this machine while the setting names a loopback address.
        pSocket.Bind(New IPEndPoint(If(IPAddress.IsLoopback(pAddress), IPAddress.Loopback, IPAddress.Any), 0))
        BeginReceive()
    End Sub

    Public Sub browse()
        SyncLock pSystems
            pSystems.Clear()
        End SyncLock
        pSocket.SendTo(Encoding.ASCII.GetBytes("BROWSE" & vbCr), New IPEndPoint(pAddress, pPort))
    End Sub

    Private Sub BeginReceive()
        Dim state As New StateObject
        state.workSocket = pSocket
        pSocket.BeginReceiveFrom(state.buffer, 0, state.BufferSize, SocketFlags.None, New IPEndPoint(IPAddress.Any, 0), AddressOf ReceiveCallback, state)
    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim state As StateObject = ar.AsyncState
        Dim sender As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        Dim n As Integer = state.workSocket.EndReceiveFrom(ar, sender)
        state.sb.Append(Encoding.ASCII.GetString(state.buffer, 0, n))

        Dim sys As New SIS
        For Each field As String In state.sb.ToString.Trim.Split(";"c)
            Dim pair() As String = field.Split(New Char() {"="c}, 2)
            Select Case pair(0).Trim
                Case "Name" : sys.m_strName = pair(1).Trim
                Case "IP" : sys.m_strIP = pair(1).Trim
                Case "Serial" : sys.m_strSerNumber = pair(1).Trim
            End Select
        Next
        Dim systems() As SIS
        SyncLock pSystems
            pSystems.Add(sys)
            systems = pSystems.ToArray
        End SyncLock
        pContext.Post(Sub(o) RaiseEvent BrowseAck(systems.Length, systems), Nothing)
        BeginReceive()
    End Sub
End Class
