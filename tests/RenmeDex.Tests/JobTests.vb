Imports Xunit

' The jobs, through Form1 as the program joins it, against two stand-in sensors.
Public Class JobTests
    Implements IClassFixture(Of SensorsFixture)

    Private Shared Function Open() As Form1
        Dim f As New Form1
        f.Show()
        ' Pumping once lets the shown form finish loading before a test reads its controls.
        Application.DoEvents()
        Return f
    End Function

    Private Shared Sub Browse(ByVal f As Form1)
        f.cmdBrowse.PerformClick()
        ' WaitFor with a done that is never true always waits the full second while pumping
        ' messages, which lets every sensor's answer land.
        WaitFor(Function() False, 1) ' every answer comes within a moment
        Assert.Equal(2, f.cmbSystems.Items.Count)
    End Sub

    Private Shared Function Connected(ByVal system As String) As Form1
        Dim f As Form1 = Open()
        Browse(f)
        f.cmbSystems.SelectedItem = system
        f.btConnect.PerformClick()
        Return f
    End Function

    Private Shared Sub Close(ByVal f As Form1)
        ' A connected form is disconnected first, so the channel closes before the form is
        ' disposed.
        If f.btConnect.Text = "Disconnect" Then f.btConnect.PerformClick()
        f.Close()
        f.Dispose()
    End Sub

    Private Shared Function NextImage(ByVal f As Form1) As Bitmap
        ' The test keeps the shown Image object and waits for a different one, so a frame counts
        ' only once it has replaced the last.
        Dim shown As Image = f.PictureBox1.Image
        Assert.True(WaitFor(Function() f.PictureBox1.Image IsNot shown))
        Return f.PictureBox1.Image
    End Function

    Private Shared Function Pixel(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer) As Color
        Return CType(f.PictureBox1.Image, Bitmap).GetPixel(x, y)
    End Function

    ' Alpha's quadrants in gray, stretched to 240 x 180: red 76, green 150, blue 29, white 255.
    Private Shared Function AlphaInGray(ByVal img As Bitmap) As Boolean
        If img.Size <> New Size(240, 180) Then Return False
        For Each spot As Integer() In {New Integer() {60, 45, 76}, New Integer() {180, 45, 150}, New Integer() {60, 135, 29}, New Integer() {180, 135, 255}}
            Dim c As Color = img.GetPixel(spot(0), spot(1))
            ' The sample points are the centre of each 120 x 90 quadrant. A pixel passes only if
            ' it is within 2 of the expected level with R, G and B equal.
            If Math.Abs(c.R - spot(2)) > 2 Or c.R <> c.G Or c.G <> c.B Then Return False
        Next
        Return True
    End Function

    <Fact>
    Public Sub StartOpensTheWindow()
        Dim f As Form1 = Open()
        Try
            Assert.Equal("OBVODEX Wireless", f.Text)
            ' The form starts with grayscale and the sixteenth resolution ticked. Connect stays
            ' disabled until a system is picked.
            Assert.Equal(New Size(240, 48), f.PictureBox2.Image.Size)
            Assert.Equal("Image", f.MenuImage.Text)
            Assert.True(f.MenuColorModeGrayscale.Checked And f.MenuResolution16.Checked)
            Assert.False(f.MenuColorModeColor.Checked Or f.MenuResolution4.Checked)
            Assert.Equal("Browse", f.cmdBrowse.Text)
            Assert.False(f.btConnect.Enabled)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub BrowseListsEverySensor()
        Dim f As Form1 = Open()
        Try
            Browse(f)
            ' Sensors may answer in either order, so the items are sorted before comparing.
            Assert.Equal({"Alpha 1001", "Beta 1002"}, f.cmbSystems.Items.Cast(Of String).OrderBy(Function(s) s))
            Assert.False(f.btConnect.Enabled)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectShowsThePlaceholderThenLiveImages()
        Dim f As Form1 = Connected("Alpha 1001")
        Try
            Assert.Equal("Disconnect", f.btConnect.Text)
            ' Before any frame arrives, the box shows a 160 x 120 placeholder. Live frames are
            ' then drawn at 240 x 180.
            Assert.Equal(New Size(160, 120), f.PictureBox1.Image.Size)
            Assert.True(AlphaInGray(NextImage(f)))
            Assert.True(AlphaInGray(NextImage(f)))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ColorModeLandsThePlanesInBGROrder()
        Dim f As Form1 = Connected("Alpha 1001")
        Try
            NextImage(f)
            f.MenuColorModeColor.PerformClick()
            Assert.True(f.MenuColorModeColor.Checked And Not f.MenuColorModeGrayscale.Checked)
            ' Gray frames already in flight may show first, so the test waits until the red
            ' quadrant is pure red.
            Assert.True(WaitFor(Function() Pixel(f, 60, 45).ToArgb = Color.Red.ToArgb))
            Assert.Equal(Color.Lime.ToArgb, Pixel(f, 180, 45).ToArgb)
            Assert.Equal(Color.Blue.ToArgb, Pixel(f, 60, 135).ToArgb)
            f.MenuColorModeGrayscale.PerformClick()
            ' Pure red has G = 0 and its gray is 76, so G > 70 marks the return to grayscale.
            Assert.True(WaitFor(Function() Pixel(f, 60, 45).G > 70))
            Assert.True(AlphaInGray(NextImage(f)))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ResolutionSetsColumnsAndRows()
        Dim f As Form1 = Connected("Alpha 1001")
        Try
            For Each step1 As Tuple(Of MenuItem, Integer, Integer) In {Tuple.Create(f.MenuResolution64, 80, 60), Tuple.Create(f.MenuResolution4, 320, 240),
                                                                       Tuple.Create(f.MenuResolutionFull, 640, 480), Tuple.Create(f.MenuResolution16, 160, 120)}
                step1.Item1.PerformClick()
                Assert.True(step1.Item1.Checked)
                Assert.Equal(1, f.MenuResolution.MenuItems.Cast(Of MenuItem).Count(Function(m) m.Checked))
                ' Images sent at the old subsampling may still come first.
                Assert.True(WaitFor(Function() f.DVTSID.pCols = step1.Item2 And f.DVTSID.pRows = step1.Item3 And AlphaInGray(f.PictureBox1.Image)))
            Next
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ResolutionBeforeConnectingOnlyTicksTheMenu()
        Dim f As Form1 = Open()
        Try
            f.MenuResolution4.PerformClick()
            ' With no channel yet, only the menu ticks change and nothing throws.
            Assert.True(f.MenuResolution4.Checked And Not f.MenuResolution16.Checked)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectThenConnectAgain()
        Dim f As Form1 = Connected("Beta 1002")
        Try
            NextImage(f)
            f.MenuResolutionFull.PerformClick()
            f.MenuColorModeColor.PerformClick()
            f.btConnect.PerformClick()
            Assert.Equal("Connect", f.btConnect.Text)
            ' This choice is made while disconnected, and the next assertion shows it is not kept.
            f.MenuResolution64.PerformClick()
            f.btConnect.PerformClick()
            Assert.Equal("Disconnect", f.btConnect.Text)
            ' The ticks show what the new channel was set to.
            Assert.Equal({"Grayscale", "Sixteenth"}, {f.MenuColorMode, f.MenuResolution}.SelectMany(Function(m) m.MenuItems.Cast(Of MenuItem)).Where(Function(m) m.Checked).Select(Function(m) m.Text))
            Assert.Equal(Color.FromArgb(225, 225, 225), NextImage(f).GetPixel(120, 90))
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectIsEnabledOnlyWhileASystemIsPickedOrConnected()
        Dim f As Form1 = Open()
        Try
            Browse(f)
            f.cmbSystems.SelectedItem = "Beta 1002"
            Assert.True(f.btConnect.Enabled)
            Browse(f)
            ' Browsing again refills the list without a selection, which disables Connect.
            Assert.False(f.btConnect.Enabled)
            f.cmbSystems.SelectedItem = "Alpha 1001"
            f.btConnect.PerformClick()
            Browse(f)
            ' While connected, Connect stays enabled so it can disconnect.
            Assert.True(f.btConnect.Enabled)
            f.btConnect.PerformClick()
            Assert.Equal("Connect", f.btConnect.Text)
            Assert.False(f.btConnect.Enabled)
        Finally
            Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub DebugTextKeepsTheNewestOnTopWithin1000Characters()
        Dim f As Form1 = Open()
        Try
            Using pair As New ChannelPair
                f.DVTSID = pair.Channel
                ' This sends 40 unknown types, 0x40 to 0x67, each raising one WrongPacket message.
                ' The last is 103 and the one before it is 102.
                For type As Byte = &H40 To &H67
                    pair.Peer.Send(Packet(type))
                Next
                Assert.True(WaitFor(Function() f.txDebug.Text.StartsWith("GetBGLine->WrongPacket: 103 ")))
                Assert.Equal(1000, f.txDebug.Text.Length)
                Assert.Contains("WrongPacket: 102 ", f.txDebug.Text.Split(ControlChars.Lf)(1))
                ' PerformClick does nothing on a hidden button, so Clear is shown first.
                f.btClear.Visible = True
                f.btClear.PerformClick()
                Assert.Equal("", f.txDebug.Text)
            End Using
        Finally
            Close(f)
        End Try
    End Sub
End Class
