' Stand-in for one OBVODEX image sensor, a device this machine doesn't have: it answers the
' program's Browse by UDP and sends the images of a picture file over the TCP image channel.
' Usage: mono SensorStandIn.exe ADDRESS NAME SERIAL PICTURE   (ADDRESS on loopback, as 127.0.0.2)
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' Main fills pPlanes from the picture before any thread starts, runs the browse answerer on a
''' background thread, then accepts TCP clients and serves them one after another on the main
''' thread, so a second connection waits until the first one ends. Within a connection, ReadCommands
''' and Serve share one Request under SyncLock. Serve takes a copy of it each round, so each image
''' is built from one consistent set of settings while commands keep arriving. The connection ends
''' when the reader thread exits, either at the end of the stream or on an IOException, and Serve
''' then closes the client too.
''' </summary>
Module SensorStandIn
    Private Const Port As Integer = 3246
    Private Const ImagerWidth As Integer = 640
    Private Const ImagerHeight As Integer = 480
    Private Const MaxPixelsAPacket As Integer = 4000

    Private pAddress As IPAddress
    Private pName As String
    Private pSerial As String
    Private pPlanes(3)() As Byte    ' by image format: 1 red, 2 green, 3 blue, 4 intensity

    ' What the program has asked for with its commands.
    Private Class Request
        Public Started As Boolean
        Public X1 As Integer = 0, Y1 As Integer = 0, X2 As Integer = ImagerWidth - 1, Y2 As Integer = ImagerHeight - 1
        Public SkipRows As Integer, SkipCols As Integer
        Public Color As Boolean
        Public Interval As Integer = 100

        Public Function Copy() As Request
            Return DirectCast(MemberwiseClone(), Request)
        End Function
    End Class

    Sub Main(ByVal args() As String)
        pAddress = IPAddress.Parse(args(0))
        pName = args(1)
        pSerial = args(2)
        LoadPicture(args(3))
        Dim browse As New Thread(AddressOf AnswerBrowse)
        browse.IsBackground = True
        browse.Start()

        Dim listener As New TcpListener(pAddress, Port)
        listener.Start()
        Do
            Serve(listener.AcceptTcpClient())
        Loop
    End Sub

    ' The picture fitted to the imager, split into its planes.
    Private Sub LoadPicture(ByVal path As String)
        Dim bgr(ImagerWidth * ImagerHeight * 3 - 1) As Byte
        Using picture As Image = Image.FromFile(path), fitted As New Bitmap(ImagerWidth, ImagerHeight, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(fitted)
                g.DrawImage(picture, 0, 0, ImagerWidth, ImagerHeight)
            End Using
            Dim data As BitmapData = fitted.LockBits(New Rectangle(0, 0, ImagerWidth, ImagerHeight), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            For y As Integer = 0 To ImagerHeight - 1
                Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), bgr, y * ImagerWidth * 3, ImagerWidth * 3)
            Next
            fitted.UnlockBits(data)
        End Using
        For f As Integer = 0 To 3
            ReDim pPlanes(f)(ImagerWidth * ImagerHeight - 1)
        Next
        For i As Integer = 0 To ImagerWidth * ImagerHeight - 1
            Dim b As Integer = bgr(3 * i), g As Integer = bgr(3 * i + 1), r As Integer = bgr(3 * i + 2)
            pPlanes(0)(i) = r
            pPlanes(1)(i) = g
            pPlanes(2)(i) = b
            pPlanes(3)(i) = CByte((299 * r + 587 * g + 114 * b) \ 1000)
        Next
    End Sub

    ' Hears the requests sent to the loopback broadcast address and answers each sender.
    Private Sub AnswerBrowse()
        Dim udp As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        udp.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        udp.Bind(New IPEndPoint(New IPAddress(New Byte() {pAddress.GetAddressBytes()(0), 255, 255, 255}), Port))
        Dim answer() As Byte = Encoding.ASCII.GetBytes("Name=" & pName & ";IP=" & pAddress.ToString & ";Serial=" & pSerial)
        Dim buffer(1023) As Byte
        Do
            Dim sender As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            udp.ReceiveFrom(buffer, sender)
            udp.SendTo(answer, sender)
        Loop
    End Sub

    ' One connection: commands are read on their own thread while images go out on this one.
    Private Sub Serve(ByVal client As TcpClient)
        client.SendBufferSize = 32768   ' small, as a device's, so that images follow the last command
        Dim stream As NetworkStream = client.GetStream()
        Dim req As New Request
        Dim reader As New Thread(Sub() ReadCommands(client, req))
        reader.IsBackground = True
        reader.Start()
        Dim id As Integer
        Try
            Do While reader.IsAlive
                Dim now As Request
                SyncLock req
                    now = req.Copy()
                End SyncLock
                If now.Started Then
                    id += 1
                    Dim image() As Byte = MakeImage(now, id)
                    stream.Write(image, 0, image.Length)
                    Thread.Sleep(now.Interval)
                Else
                    Thread.Sleep(20)
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            ' The program went away.
        End Try
        client.Close()
    End Sub

    ' Command: 0xAA, UINT16 length, letters, parameters, CR. Closes the connection at its end.
    Private Sub ReadCommands(ByVal client As TcpClient, ByVal req As Request)
        Dim stream As NetworkStream = client.GetStream()
        Try
            Do
                Dim first As Integer = stream.ReadByte()
                If first < 0 Then Exit Do
                If first <> &HAA Then Continue Do
                Dim body() As Byte = ReadExactly(stream, 2)
                body = ReadExactly(stream, body(0) * 256 + body(1))
                SyncLock req
                    Select Case Encoding.ASCII.GetString(body, 0, Math.Min(3, body.Length))
                        Case "B-" & vbCr, "BS" & vbCr, "BDI"
                            req.Started = False
                        Case "B+" & vbCr
                            req.Started = True
                        Case "BAI"
                            req.X1 = UInt(body, 3, 2) : req.Y1 = UInt(body, 5, 2)
                            req.X2 = UInt(body, 7, 2) : req.Y2 = UInt(body, 9, 2)
                            req.SkipRows = body(11) : req.SkipCols = body(12)
                        Case Else
                            If body(1) = AscW("t"c) Then req.Color = (body(2) = 1)
                            If body(1) = AscW("m"c) Then req.Interval = UInt(body, 2, 4)
                    End Select
                End SyncLock
            Loop
        Catch ex As IOException
        End Try
        client.Close()
    End Sub

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Dim got As Integer = 0
        Do While got < count
            Dim n As Integer = stream.Read(bytes, got, count - got)
            If n = 0 Then Throw New IOException("closed")
            got += n
        Loop
        Return bytes
    End Function

    Private Function UInt(ByVal bytes() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim value As Integer = 0
        For i As Integer = 0 To count - 1
            value = value * 256 + bytes(offset + i)
        Next
        Return value
    End Function

    ' One image: packet header, per plane an image header, data and end of plane, then end of image
    ' and end of packet.
    Private Function MakeImage(ByVal req As Request, ByVal id As Integer) As Byte()
        Dim x1 As Integer = Math.Min(req.X1, ImagerWidth - 1), x2 As Integer = Math.Min(Math.Max(req.X2, x1), ImagerWidth - 1)
        Dim y1 As Integer = Math.Min(req.Y1, ImagerHeight - 1), y2 As Integer = Math.Min(Math.Max(req.Y2, y1), ImagerHeight - 1)
        Dim cols As Integer = (x2 - x1 + 1) \ (req.SkipCols + 1), rows As Integer = (y2 - y1 + 1) \ (req.SkipRows + 1)
        Dim out As New MemoryStream
        AddPacket(out, &H0, Big(id, 4), Big(Environment.TickCount, 4), Big(0, 2))
        Dim window() As Byte = Big(x1, 2).Concat(Big(y1, 2)).Concat(Big(x2, 2)).Concat(Big(y2, 2)).ToArray
        Dim formats() As Integer = If(req.Color, New Integer() {1, 2, 3}, New Integer() {4})
        For plane As Integer = 0 To formats.Length - 1
            AddPacket(out, &H10, Big(id, 4), window, New Byte(0) {}, Big(formats(plane), 2), Big(plane, 2), New Byte(3) {}, _
                      window, New Byte(2) {}, New Byte(0) {}, Big(0, 2), Big(ImagerWidth, 2), Big(ImagerHeight, 2))
            Dim pixels(cols * rows - 1) As Byte
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    pixels(r * cols + c) = pPlanes(formats(plane) - 1)((y1 + r * (req.SkipRows + 1)) * ImagerWidth + x1 + c * (req.SkipCols + 1))
                Next
            Next
            For start As Integer = 0 To pixels.Length - 1 Step MaxPixelsAPacket
                Dim chunk(Math.Min(MaxPixelsAPacket, pixels.Length - start) - 1) As Byte
                Array.Copy(pixels, start, chunk, 0, chunk.Length)
                AddPacket(out, &H12, Big(id, 4), chunk)
            Next
            AddPacket(out, &H11, Big(id, 4))
        Next
        AddPacket(out, &H15, Big(id, 4))
        AddPacket(out, &H1)
        Return out.ToArray
    End Function

    ' Packet: 0xAA, 16-bit length (type byte through CR), type, fields, CR.
    Private Sub AddPacket(ByVal out As MemoryStream, ByVal type As Byte, ByVal ParamArray fields()() As Byte)
        Dim length As Integer = 2 + fields.Sum(Function(f) f.Length)
        out.WriteByte(&HAA)
        out.Write(Big(length, 2), 0, 2)
        out.WriteByte(type)
        For Each f As Byte() In fields
            out.Write(f, 0, f.Length)
        Next
        out.WriteByte(13)
    End Sub

    Private Function Big(ByVal value As Integer, ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        For i As Integer = 0 To count - 1
            bytes(i) = CByte((value >> (8 * (count - 1 - i))) And &HFF)
        Next
        Return bytes
    End Function
End Module
