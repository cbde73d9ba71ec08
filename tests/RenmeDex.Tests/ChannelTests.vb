Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports GDIInternals.OpenNETCF.GDIInternals
Imports RenmeDex.OBVODEXSensors.Background
Imports RenmeDex.OBVODEXSensors.GDI.DVTGDI
Imports Xunit

Public Class ChannelTests

    <Fact>
    Public Sub StartAndResolutionSendTheFramedCommands()
        ' Each ChannelPair.Received sleeps 200 ms and then drains everything the peer has, so each
        ' Equal below covers all frames sent since the previous read. Each frame is 0xAA, a
        ' two-byte length counting type through CR, type, fields, CR. For example, AA0003 means 3
        ' bytes: 42, one field, 0D.
        Using pair As New ChannelPair
            pair.Channel.StartBackgroundImageTransfers()
            Assert.Equal("AA000342530D" & "AA000F42414900000000028001E00202000D" & "AA0013426D00000064000000010000012C000000000D" &
                         "AA00044274000D" & "AA0003422B0D", pair.Received())
            pair.Channel.Resolution = BackGroundChannel.ResolutionType.Quarter
            ' After Quarter, the 0x42 0x41 0x49 window command repeats with its 02 02 pair changed
            ' to 01 01, and the 0280/01E0 pair matches the 640 x 480 CCD written by ImageHeader.
            ' Both sequences end with the same AA0003422B0D frame.
            Assert.Equal("AA0003422D0D" & "AA00044244490D" & "AA000F42414900000000028001E00101000D" & "AA0003422B0D", pair.Received())
        End Using
    End Sub

    <Fact>
    Public Sub PacketsAreFoundAfterNoiseAndWaitForTheirRest()
        Using pair As New ChannelPair
            Dim messages As New List(Of String)
            AddHandler pair.Channel.DebugInfo, Sub(s) messages.Add(s)
            Dim unknown() As Byte = Packet(&H77, 1, 2, 3)
            ' The noise is 1, 2 and CR, followed by only AA 00 05 77 from an 8-byte packet whose
            ' length field still promises 5 more bytes.
            pair.Peer.Send(New Byte() {1, 2, 13}.Concat(unknown.Take(4)).ToArray)
            ' No message may appear within a second: neither the noise, even with its CR, nor the
            ' unfinished packet is reported.
            Assert.False(WaitFor(Function() messages.Count > 0, 1))
            pair.Peer.Send(unknown.Skip(4).ToArray)
            Assert.True(WaitFor(Function() messages.Count > 0))
            ' 119 is 0x77 in decimal. Single also proves that the leading noise produced no
            ' message of its own.
            Assert.StartsWith("GetBGLine->WrongPacket: 119 ", Assert.Single(messages))
        End Using
    End Sub

    <Fact>
    Public Sub ABurstLargerThanTheBufferIsReadThrough()
        Using pair As New ChannelPair
            pair.Channel.Resolution = BackGroundChannel.ResolutionType.Full
            Dim images As Integer = 0
            Dim messages As New List(Of String)
            AddHandler pair.Channel.OnImage, Sub(id) images += 1
            AddHandler pair.Channel.DebugInfo, Sub(s) messages.Add(s)
            ' Two 256 x 256 gray images, pixel i = i Mod 251, at once.
            Dim image As New List(Of Byte)(ImageHeader(255, 255, 4))
            ' There are 16 data packets of 4096 pixels each, 65536 = 256 x 256 in all. Each length
            ' field is 4 + 4096 + 2 = 4102, which fits the two length bytes.
            For start As Integer = 0 To 65535 Step 4096
                image.AddRange(Packet(&H12, New Byte() {0, 0, 0, 1}.Concat(Enumerable.Range(start, 4096).Select(Function(i) CByte(i Mod 251))).ToArray))
            Next
            image.AddRange(Packet(&H11, 0, 0, 0, 1).Concat(Packet(&H15, 0, 0, 0, 1)))
            ' Both images, about 131 KB, are sent from another task so that a blocking Send can't
            ' stall this thread, which must pump messages for the channel to read.
            Dim sending As Task = Task.Run(Sub() pair.Peer.Send(image.Concat(image).ToArray))
            ' This lets the burst pile up before any pumping starts. The test then expects a
            ' "Buffer Full" message, with both images still arriving whole.
            Threading.Thread.Sleep(300)
            Assert.True(WaitFor(Function() images = 2))
            Assert.Contains("Buffer Full", messages)
            Dim bgr() As Byte = pair.Channel.GetImage24BPPByteArray()
            ' The last pixel is 65535 and 65535 Mod 251 = 24. At 3 bytes a pixel, its blue and red
            ' bytes sit at 196605 and 196607. A 768-byte row needs no padding.
            Assert.Equal({CByte(65535 Mod 251), CByte(65535 Mod 251)}, {bgr(3 * 65535), bgr(3 * 65535 + 2)})
        End Using
    End Sub

    <Fact>
    Public Sub ArrivingImagesSetHowTheyAreDrawnButCommandNothing()
        Using pair As New ChannelPair
            Dim images As Integer = 0
            AddHandler pair.Channel.OnImage, Sub(id) images += 1
            ' One pixel (window 0..2 at skip 2) a plane: red 10, green 20, blue 30, then a gray 40.
            Dim plane = Function(format As Byte, value As Byte) ImageHeader(2, 2, format).Concat(Packet(&H12, 0, 0, 0, 1, value)).Concat(Packet(&H11, 0, 0, 0, 1))
            Dim endImage() As Byte = Packet(&H15, 0, 0, 0, 1)
            pair.Peer.Send(plane(1, 10).Concat(plane(2, 20)).Concat(plane(3, 30)).Concat(endImage).ToArray)
            Assert.True(WaitFor(Function() images = 1))
            ' Formats 1, 2 and 3 arrive as red, green and blue, but the 24-bit bytes come out blue
            ' first: 30, 20, 10.
            Assert.Equal({CByte(30), CByte(20), CByte(10)}, pair.Channel.GetImage24BPPByteArray().Take(3))
            pair.Peer.Send(plane(4, 40).Concat(endImage).ToArray)
            Assert.True(WaitFor(Function() images = 2))
            Assert.Equal({CByte(40), CByte(40), CByte(40)}, pair.Channel.GetImage24BPPByteArray().Take(3))
            ' The pause gives any reply time to reach the peer before the check that the channel
            ' sent nothing back.
            Threading.Thread.Sleep(200)
            Assert.Equal(0, pair.Peer.Available)
        End Using
    End Sub

    <Fact>
    Public Sub TheImageGettersGiveThePixelsReceivedInBothSizes()
        Using pair As New ChannelPair
            pair.Channel.Resolution = BackGroundChannel.ResolutionType.Full
            Dim images As Integer = 0
            AddHandler pair.Channel.OnImage, Sub(id) images += 1
            ' One column of two rows (24-bit rows are padded to 4 bytes): gray 100, 200 first.
            Dim plane = Function(format As Byte, top As Byte, bottom As Byte) ImageHeader(0, 1, format).Concat(Packet(&H12, 0, 0, 0, 1, top, bottom)).Concat(Packet(&H11, 0, 0, 0, 1))
            Dim endImage() As Byte = Packet(&H15, 0, 0, 0, 1)
            pair.Peer.Send(plane(4, 100, 200).Concat(endImage).ToArray)
            Assert.True(WaitFor(Function() images = 1))
            ' A one-pixel 24-bit row is 3 bytes plus 1 pad, so the bottom pixel starts at byte 4.
            Assert.Equal({CByte(200), CByte(200), CByte(200)}, pair.Channel.GetImage24BPPBytes().Skip(4).Take(3))
            ' In CCD size the window lies at its place in the 640 x 480 CCD.
            pair.Channel.GetImageMode = BackGroundChannel.TransferMode.CCDSize
            Assert.Equal(Color.FromArgb(200, 200, 200).ToArgb, pair.Channel.GetImage().GetPixel(0, 1).ToArgb)
            ' The array holds 16-bit values: 1057 = (1 << 10) Or (1 << 5) Or 1, and 25 = 200 >> 3
            ' in each field. The index 640 * 478 = (479 - 1) * 640 puts row 1 counted from the
            ' bottom of 480, while the 24-bit bytes below start row 1 at 640 * 3 = 1920, from the
            ' top.
            Assert.Equal(25 * 1057, CInt(pair.Channel.GetImageBytes()(640 * 478)))
            Assert.Equal({CByte(200), CByte(200), CByte(200)}, pair.Channel.GetImage24BPPBytes().Skip(1920).Take(3))
            pair.Channel.GetImageMode = BackGroundChannel.TransferMode.ImageSize
            ' A color image of the same size: red 10, 40, green 20, 50, blue 30, 60.
            pair.Peer.Send(plane(1, 10, 40).Concat(plane(2, 20, 50)).Concat(plane(3, 30, 60)).Concat(endImage).ToArray)
            Assert.True(WaitFor(Function() images = 2))
            Assert.Equal(Color.FromArgb(40, 50, 60).ToArgb, pair.Channel.GetImage().GetPixel(0, 1).ToArgb)
            ' 40 >> 3 = 5, 50 >> 3 = 6 and 60 >> 3 = 7, with red highest. Index 0 holds the bottom
            ' row, y = 1, of the two-row image.
            Assert.Equal((5 << 10) Or (6 << 5) Or 7, CInt(pair.Channel.GetImageBytes()(0)))
            Assert.Equal({CByte(60), CByte(50), CByte(40)}, pair.Channel.GetImage24BPPBytes().Skip(4).Take(3))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedConnectThrowsAndDisconnectOrDisposeCloseTheSocket()
        ' The port is taken from a listener that is stopped at once, so nothing listens there and
        ' the first Connect must fail.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim channel As New BackGroundChannel("127.0.0.1") With {.Port = port}
        Assert.Throws(Of SocketException)(Sub() channel.Connect())
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim messages As New List(Of String)
        AddHandler channel.DebugInfo, Sub(s) messages.Add(s)
        ' Connect works after the failure and after Disconnect, and the channel reads the new connection.
        For Each ending As Action In {New Action(AddressOf channel.Disconnect), New Action(AddressOf channel.Dispose)}
            channel.Connect()
            Assert.True(WaitFor(Function() listener.Pending(), 2))
            Using peer As Socket = listener.AcceptSocket()
                peer.Send(Packet(&H77))
                Assert.True(WaitFor(Function() messages.Count > 0, 2))
                messages.Clear()
                ending()
                ' The Poll waits 2,000,000 microseconds (2 s). A readable socket that then
                ' receives 0 bytes means the channel closed its end.
                Assert.True(peer.Poll(2000000, SelectMode.SelectRead) AndAlso peer.Receive(New Byte(0) {}) = 0)
            End Using
        Next
        listener.Stop()
    End Sub

    <Fact>
    Public Sub CreateBitmapReadsEvenRowsAndStretchBltScalesThem()
        ' One pixel a row, padded to 4 bytes: blue above red.
        Dim hSrc As Integer = CreateCompatibleDC(0)
        ' The rows are 255,0,0 + pad (blue, in BGR) and 0,0,255 + pad (red). The 2 x 4 target
        ' shows blue on top, so row 0 is the top row.
        Dim hBmp As Integer = CreateBitmap(1, 2, 1, 24, New Byte() {255, 0, 0, 0, 0, 0, 255, 0})
        Assert.Equal(0, SelectObject(hSrc, hBmp))
        Using target As New Bitmap(2, 4)
            Dim mem As InMemoryBitmap = BitmapHandler.GetInMemoryBitmap(target)
            StretchBlt(mem.hMemoryDC, 0, 0, mem.cx, mem.cy, hSrc, 0, 0, 1, 2, Form1.SRCCOPY)
            ' Selecting 0 back returns the bitmap and takes it out of the DC, since GDI won't
            ' delete a bitmap still selected into one.
            Assert.Equal(hBmp, SelectObject(hSrc, 0))
            ' And rather than AndAlso runs all three deletions even if one fails.
            Assert.True(DeleteObject(hBmp) And DeleteDC(hSrc) And DeleteDC(mem.hMemoryDC))
            Assert.Equal(Color.Blue.ToArgb, target.GetPixel(1, 1).ToArgb)
            Assert.Equal(Color.Red.ToArgb, target.GetPixel(0, 3).ToArgb)
        End Using
    End Sub
End Class
