' Runs a Windows Forms viewer that finds sensors on the network, connects to one, and shows the
' images it streams. Browsing fills the system list through the Browser's BrowseAck event, and the
' chosen entry's IP builds a BackGroundChannel. The channel raises OnImage for each frame and
' DebugInfo for text. The OnImage handler draws the frame into a 240x180 picture through GDI
' calls. The menu handlers and the connect button all act on the same DVTSID field, so it must be
' set before any of them run.
Imports System.Runtime.InteropServices
Imports RenmeDex.OBVODEXSensors.GDI.DVTGDI
Imports RenmeDex.OBVODEXSensors.Background 'BackGroundChannel

Public Class Form1

    ''' <summary>
    ''' Filled by BrowseAck in the same order as the cmbSystems items, so a combo box SelectedIndex
    ''' is also an index into this array.
    ''' </summary>
    Private listSys() As SIS


    ''' <summary>
    ''' GDI raster-operation codes; of these, only SRCCOPY is passed to StretchBlt in this form.
    ''' </summary>
    Public Const DSTINVERT As Int32 = &H550009
    Public Const BLACKNESS As Int32 = &H42
    Public Const MERGECOPY As Int32 = &HC00CA
    Public Const MERGEPAINT As Int32 = &HBB0226
    Public Const NOTSRCCOPY As Int32 = &H33008
    Public Const NOTSRCERASE As Int32 = &H1100A6
    Public Const PATCOPY As Int32 = &HF0021
    Public Const PATINVERT As Int32 = &H5A0049
    Public Const PATPAINT As Int32 = &HFB0A09
    Public Const SRCAND As Int32 = &H8800C6
    Public Const SRCCOPY As Int32 = &HCC0020
    Public Const SRCERASE As Int32 = &H4400328
    Public Const SRCINVERT As Int32 = &H660046
    Public Const SRCPAINT As Int32 = &HEE0086
    Public Const WHITENESS As Int32 = &HFF0062

    Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    ''' <summary>
    ''' Set once in Load and replaced on every connect; the menu handlers write to whichever channel
    ''' it holds at the time.
    ''' </summary>
    Friend WithEvents DVTSID As BackGroundChannel

    Private WithEvents br As Browser 'Browsing

    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Creates a channel before any system is picked, so the menu handlers below have an object to
    ''' set. The connect button stays disabled until the system list has a selection.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set up backgroud channel.
        DVTSID = New BackGroundChannel
        MenuColorModeGrayscale.Checked = True
        MenuResolution16.Checked = True
        DVTSID.SystemColorMode = BackGroundChannel.ColorMode.GrayScale
        ' Loads the image from the executable's own folder rather than the working directory; the
        ' Bitmap constructor throws if the file is absent.
        Dim bm As New Bitmap(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName), "Wirelez.gif"))
        PictureBox2.Width = bm.Width
        PictureBox2.Height = bm.Height
        PictureBox2.Image = bm

        br = New Browser
        br.connect()
        tmrDiag.Enabled = False
        btConnect.Enabled = False

    End Sub

#Region "Actually start the transfer"
    Private Sub btConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btConnect.Click
        'Connect to a system (btConnect)
        'Start the image transfers (btConnect)
        'Disconnect from the system
        If btConnect.Text = "Connect" Then

            ' Uses the list index directly; the button is enabled only while SelectedIndex is 0 or
            ' more, or while connected, so -1 does not reach this line.
            DVTSID = New BackGroundChannel(listSys(cmbSystems.SelectedIndex).m_strIP)
            ' A sensor that cannot be reached is named, and the button stays Connect.
            Try
                DVTSID.Connect()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text)
                Exit Sub
            End Try

            ' The new channel replaces the one made at load, so resolution and color mode are set
            ' again on it before transfers start, through the menu handlers so that the ticks show them.
            MenuResolution16_Click(MenuResolution16, EventArgs.Empty)
            MenuColorModeGrayscale_Click(MenuColorModeGrayscale, EventArgs.Empty)
            DVTSID.StartBackgroundImageTransfers()
            PictureBox1.Width = placeholder.Width
            PictureBox1.Height = placeholder.Height
            PictureBox1.Image = placeholder

            btConnect.Text = "Disconnect"

            tbIPAddress.Enabled = False

        Else
            ' The text is reset before the enable rule is re-run, so that rule sees "Connect" and
            ' disables the button again if no system is picked.
            DVTSID.Disconnect()
            btConnect.Text = "Connect"
            cmbSystems_SelectedValueChanged(cmbSystems, EventArgs.Empty)
            'Try Killing the resources here.
            tbIPAddress.Enabled = True
            DVTSID.Dispose()
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Runs once per frame from the channel; any exception is written to the debug box rather than
    ''' raised further.
    ''' </summary>
    Private Sub DVTSID_OnImage(ByVal ImageID As Integer) Handles DVTSID.OnImage

        Try
            cnt = cnt + 1
            Dim FrameType As Integer

            ' The Select branches on this value, so with 1 the stretched 24-bit path below is
            ' taken.
            FrameType = 1
            Select Case FrameType
                Case 0
                    txDebug.Text = ""
                    txDebug.Text = "The cnt is " & cnt
                Case 1
                    Dim pBmp As MBitmap
                    pBmp.bmHeight = 10
                    pBmp.bmWidth = 10
                    Dim hSrc As Integer 'DIB source into which GetDIBits will need to run first
                    Dim hSrc1 As Integer 'DIB source into which GetDIBits will need to run first
                    Dim hDest As Integer
                    Dim hOldDIB As Integer
                    Dim hBmpM As Integer
                    Dim hDCM As Integer
                    Dim bmp As Bitmap

                    hSrc = CreateCompatibleDC(0)
                    hSrc1 = CreateCompatibleDC(0)
                    hDCM = GetDC(0)
                    ' The source size comes from the channel; CreateBitmap and StretchBlt must use
                    ' the same width and height as the image bytes.
                    Dim pColsW As Integer = DVTSID.pCols
                    Dim pColsH As Integer = DVTSID.pRows

                    Dim b() As Byte
                    b = DVTSID.GetImage24BPPByteArray()
                    ' Wraps the channel's 24 bpp bytes in a GDI bitmap of pCols by pRows, which
                    ' must match the byte array length.
                    hDest = CreateBitmap(pColsW, pColsH, 1, 24, b)
                    hBmpM = CreateCompatibleBitmap(hSrc1, 240, 180)

                    bmp = New Bitmap(240, 180)

                    ' Make an InMemoryBitmap out of the existing bitmap object. 
                    Dim hbit As GDIInternals.OpenNETCF.GDIInternals.InMemoryBitmap
                    hbit = GDIInternals.OpenNETCF.GDIInternals.BitmapHandler.GetInMemoryBitmap(bmp)

                    'Stretch from Bmp1 to bmp
                    hOldDIB = SelectObject(hSrc, hDest)

                    ' Scales the full source into the 240x180 target; a 160x120 source, for
                    ' example, is stretched by 1.5 on both axes.
                    StretchBlt(hbit.hMemoryDC, 0, 0, hbit.cx, hbit.cy, hSrc, 0, 0, pColsW, pColsH, SRCCOPY)

                    'Display result picture
                    PictureBox1.Width = bmp.Width
                    PictureBox1.Height = bmp.Height
                    PictureBox1.Image = bmp
                    PictureBox1.Refresh()


                    'Free resources
                    hDest = SelectObject(hSrc, hOldDIB)
                    DeleteObject(hBmpM)
                    DeleteDC(hSrc1)
                    DeleteObject(hDest)
                    DeleteDC(hSrc)
                    DeleteDC(hbit.hMemoryDC)

                Case Else
                    Dim bAryI() As Short = DVTSID.GetImageBytes()

                    Dim bmp As New Bitmap(240, 180)
                    Dim hbit As GDIInternals.OpenNETCF.GDIInternals.InMemoryBitmap
                    hbit = GDIInternals.OpenNETCF.GDIInternals.BitmapHandler.GetInMemoryBitmap(placeholder)

                    Dim hbit2 As GDIInternals.OpenNETCF.GDIInternals.InMemoryBitmap
                    hbit2 = GDIInternals.OpenNETCF.GDIInternals.BitmapHandler.GetInMemoryBitmap(bmp)


                    GDIInternals.OpenNETCF.GDIInternals.BitmapHandler.SetBitmap(hbit, bAryI)   'Using this funtion from the original image courtesy OpenNetCF.org
                    PictureBox1.Width = placeholder.Width
                    PictureBox1.Height = placeholder.Height
                    PictureBox1.Image = placeholder

                    txDebug.Text = ""
                    txDebug.Text = DVTSID.DebugString
            End Select

        Catch x As Exception
            ' Newest text goes first, and the cap drops the oldest tail; a 1200-character result
            ' keeps only its first 1000 characters.
            Dim maxDebugLength As Integer = 1000

            Dim NewText As String = "OnImage Exception " & x.Message & vbCrLf & txDebug.Text
            If NewText.Length > maxDebugLength Then
                NewText = NewText.Substring(0, maxDebugLength)
            End If
            txDebug.Text = NewText

        End Try

    End Sub


    ''' <summary>
    ''' Same newest-first, 1000-character log as the exception path in OnImage.
    ''' </summary>
    Private Sub DVTSID_DebugInfo(ByVal DebugStr As String) Handles DVTSID.DebugInfo
        Dim maxDebugLength As Integer = 1000

        Dim NewText As String = DebugStr & vbCrLf & txDebug.Text
        If NewText.Length > maxDebugLength Then
            NewText = NewText.Substring(0, maxDebugLength)
        End If
        txDebug.Text = NewText
    End Sub

    ''' <summary>
    ''' Color and grayscale ticks are kept mutually exclusive, and the mode is sent to the current
    ''' channel.
    ''' </summary>
    Private Sub MenuColorModeColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuColorModeColor.Click
        MenuColorModeColor.Checked = True
        MenuColorModeGrayscale.Checked = False
        DVTSID.SystemColorMode = BackGroundChannel.ColorMode.Color
    End Sub

    Private Sub MenuColorModeGrayscale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuColorModeGrayscale.Click

        MenuColorModeColor.Checked = False
        MenuColorModeGrayscale.Checked = True
        DVTSID.SystemColorMode = BackGroundChannel.ColorMode.GrayScale
    End Sub

    ''' <summary>
    ''' Each resolution handler ticks only its own item and clears the other three, so exactly one
    ''' resolution shows as checked.
    ''' </summary>
    Private Sub MenuResolution64_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolution64.Click
        MenuResolutionFull.Checked = False
        MenuResolution4.Checked = False
        MenuResolution16.Checked = False
        MenuResolution64.Checked = True

        DVTSID.Resolution = BackGroundChannel.ResolutionType.SixtyFourth
    End Sub

    ''' <summary>
    ''' Also called from btConnect_Click with an empty EventArgs to apply the default resolution to
    ''' a new channel.
    ''' </summary>
    Private Sub MenuResolution16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolution16.Click
        MenuResolutionFull.Checked = False
        MenuResolution4.Checked = False
        MenuResolution16.Checked = True
        MenuResolution64.Checked = False

        DVTSID.Resolution = BackGroundChannel.ResolutionType.Sixteenth
    End Sub

    Private Sub MenuResolution4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolution4.Click
        MenuResolutionFull.Checked = False
        MenuResolution4.Checked = True
        MenuResolution16.Checked = False
        MenuResolution64.Checked = False

        DVTSID.Resolution = BackGroundChannel.ResolutionType.Quarter

    End Sub

    Private Sub MenuResolutionFull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuResolutionFull.Click
        MenuResolutionFull.Checked = True
        MenuResolution4.Checked = False
        MenuResolution16.Checked = False
        MenuResolution64.Checked = False

        DVTSID.Resolution = BackGroundChannel.ResolutionType.Full
    End Sub

    Private Sub btClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClear.Click
        txDebug.Text = ""
    End Sub

    'Browse
    Private WithEvents tmrDiag As New Timer

    ''' <summary>
    ''' Counts OnImage calls since the form was created; it is not reset when reconnecting.
    ''' </summary>
    Private cnt As Integer
    ''' <summary>
    ''' Loaded when the form is constructed, before Load runs, from the executable's folder; it is
    ''' shown when transfers start and in the other OnImage branch.
    ''' </summary>
    Dim placeholder As New Bitmap(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName), "ColorSixteenth.bmp"))

    ''' <summary>
    ''' Clearing the items sets SelectedIndex to -1, so the enable check right after it disables
    ''' Connect unless a connection is open.
    ''' </summary>
    Private Sub br_BrowseAck(ByVal NumSys As Integer, ByVal systems() As SIS) Handles br.BrowseAck
        cmbSystems.Items.Clear()
        cmbSystems_SelectedValueChanged(cmbSystems, EventArgs.Empty)

        listSys = systems

        Dim i As Integer
        ' Adds NumSys entries, so the systems array must hold at least that many; NumSys of 0
        ' leaves the list empty.
        For i = 0 To NumSys - 1
            cmbSystems.Items.Add(listSys(i).m_strName & " " & listSys(i).m_strSerNumber)
        Next
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        ' Results arrive later through BrowseAck rather than being returned here.
        br.browse()
    End Sub

    Private Sub cmbSystems_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSystems.SelectedValueChanged
        ' Enabled only while a system is picked, or while connected so that it can disconnect.
        btConnect.Enabled = cmbSystems.SelectedIndex >= 0 Or btConnect.Text <> "Connect"
    End Sub

End Class
