Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenmeDex.OBVODEXSensors.Background

Friend Module Helpers
    ' Pumps this thread's messages (the channel's timer, BrowseAck) until done() or the time is up.
    Function WaitFor(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do Until done()
            If Date.Now > limit Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ' A sensor packet: 0xAA, length (type through CR), type, fields, CR.
    Function Packet(ByVal type As Byte, ByVal ParamArray fields() As Byte) As Byte()
        Dim length As Integer = fields.Length + 2
        Return New Byte() {&HAA, CByte(length >> 8), CByte(length And &HFF), type}.Concat(fields).Concat({CByte(13)}).ToArray
    End Function

    ' An image header for image 1: window X1,Y1,X2,Y2 and image format, a 640 x 480 CCD, the rest 0.
    Function ImageHeader(ByVal x2 As Byte, ByVal y2 As Byte, ByVal format As Byte) As Byte()
        Dim fields(38) As Byte
        fields(3) = 1 : fields(9) = x2 : fields(11) = y2 : fields(14) = format
        fields(35) = 2 : fields(36) = 128 : fields(37) = 1 : fields(38) = 224
        Return Packet(&H10, fields)
    End Function

    Function Hex(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function
End Module

' A channel connected to a listener of the test's on loopback (Peer is the sensor's side).
Friend Class ChannelPair
    Implements IDisposable
    Public ReadOnly Channel As New BackGroundChannel("127.0.0.1")
    Public ReadOnly Peer As Socket

    Sub New()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Channel.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Channel.Connect()
        Peer = listener.AcceptSocket()
        listener.Stop()
    End Sub

    ' What the channel has sent so far.
    Function Received() As String
        Thread.Sleep(200)
        Dim buffer(Peer.Available - 1) As Byte
        Peer.Receive(buffer)
        Return Hex(buffer)
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Channel.Disconnect()
        Peer.Close()
    End Sub
End Class

' Two stand-in sensors: Alpha (127.0.0.2) sees red, green / blue, white quadrants; Beta (127.0.0.3) yellow.
Public Class SensorsFixture
    Implements IDisposable
    Private ReadOnly pSensors As New List(Of Process)

    Sub New()
        Start("127.0.0.2", "Alpha", "1001", Color.Red, Color.Lime, Color.Blue, Color.White)
        Start("127.0.0.3", "Beta", "1002", Color.Yellow, Color.Yellow, Color.Yellow, Color.Yellow)
    End Sub

    Private Sub Start(ByVal address As String, ByVal name As String, ByVal serial As String, ByVal ParamArray quadrants() As Color)
        Dim picture As String = Path.Combine(Path.GetTempPath(), name & ".png")
        Using bmp As New Bitmap(64, 48), g As Graphics = Graphics.FromImage(bmp)
            For i As Integer = 0 To 3
                g.FillRectangle(New SolidBrush(quadrants(i)), 32 * (i Mod 2), 24 * (i \ 2), 32, 24)
            Next
            bmp.Save(picture, Imaging.ImageFormat.Png)
        End Using
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SensorStandIn.exe")
        pSensors.Add(Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} {2} {3} ""{4}""", exe, address, name, serial, picture)) With {.UseShellExecute = False}))
        WaitFor(Function()
                    Try
                        Using c As New TcpClient(address, 3246)
                        End Using
                        Return True
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In pSensors
            p.Kill()
        Next
    End Sub
End Class
