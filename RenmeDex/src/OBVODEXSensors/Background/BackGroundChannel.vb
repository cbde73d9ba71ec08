Imports System
Imports System.Text
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports RenmeDex.OBVODEXSensors.CmdBuf


Namespace OBVODEXSensors.Background

Partial Public Class BackGroundChannel
    Implements IDisposable
    ''' <summary>
    ''' Raised from ProcessBGImageEnd with the ID read from the end frame. It fires on the thread
    ''' that runs bgReceiveTimer's Tick. Handlers can then read the finished picture with GetImage,
    ''' GetImageBytes or the 24-bit getters.
    ''' </summary>
    Public Event OnImage(ByVal ImageID As Integer)
    ''' <summary>
    ''' Polls the socket every 50 ms once Connect has run. It is a Windows Forms timer, so Tick,
    ''' every parser and every event in this class run on the thread that owns the message loop.
    ''' </summary>
    Friend WithEvents bgReceiveTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Blocking TCP socket that carries both the framed commands from SendCommand and the
    ''' background data stream. Disconnect closes it and puts a fresh one in its place, because a
    ''' shut-down socket cannot connect again.
    ''' </summary>
    Private pbgSocket As New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
    Private pPort As Integer = 3246
    Private pIPAddress As String = "192.168.0.56"
    Private pIsConnected As Boolean

    Private pState As Integer
    ''' <summary>
    ''' Decides how incoming data bytes are laid into the image buffers and which mode byte cmd_Bt
    ''' sends. Image headers may change it (see ProcessBGImageHeader).
    ''' </summary>
    Private pSystemColorMode As ColorMode = ColorMode.GrayScale
    Private pMarkingMode As Integer
    Private pImagerSize As ImagerType = ImagerType.p640x480
    ''' <summary>
    ''' ImageSize makes the getters return a pCols by pRows picture of the window alone. CCDSize
    ''' makes them return a FullWidth by FullHeight picture with the window shifted to the
    ''' acquisition window corner.
    ''' </summary>
    Private pGetImageMode As TransferMode = TransferMode.ImageSize
    ''' <summary>
    ''' Window corners sent by cmd_BAI; ProcessBGImageHeader overwrites them with the corners the
    ''' sensor reports.
    ''' </summary>
    Private pWindowX1 As Integer = 0
    Private pWindowY1 As Integer = 0
    Private pWindowX2 As Integer = 640
    Private pWindowY2 As Integer = 480
    Private pResolution As ResolutionType
    ''' <summary>
    ''' Rows and columns skipped between samples, sent in cmd_BAI. A window spanning N pixels yields
    ''' N / (pSkipCols + 1) columns, rounded down.
    ''' </summary>
    Private pSkipCols As Integer = 2
    Private pSkipRows As Integer = 2
    ''' <summary>
    ''' Row and column cursors used by the StringBuilder-based data parsers; ProcessBGImageEndImage
    ''' resets them.
    ''' </summary>
    Private pCRow As Integer
    Private pCCol As Integer
    ''' <summary>
    ''' Write cursor of ProcessBGImageData. In colour mode it is a pixel index; in grey-scale mode
    ''' it is a byte offset, three per pixel. It is zeroed at each end-of-image frame.
    ''' </summary>
    Private pCPixLoc As Integer
    ''' <summary>
    ''' Size of the decoded picture. It is public, and ProcessBGImageHeader replaces it whenever a
    ''' header reports a different window or skip.
    ''' </summary>
    Public pCols As Integer = 160
    Public pRows As Integer = 120
    Private pPacketData As String
    Private pPacketSB As New Text.StringBuilder
    ''' <summary>
    ''' Receive buffer shared by the Tick handler, ProcessPacket and the Peek/Pull helpers. head is
    ''' the first unread byte, tail the next write position, dataLength the unread count and
    ''' spaceAvailable what is left of buffersize. The Tick handler moves unread bytes back to index
    ''' 0 before every read.
    ''' </summary>
    Private pPacketBuffer As PacketBuffer

    Private pCurrentImageID As Integer
    Private pAcquisitionTime As Integer
    Private pInspectionProductID As Integer
    Private pImageFormat As Integer
    Private pPlane As Integer
    Private pAcqWindowX1 As Integer
    Private pAcqWindowY1 As Integer
    Private pAcqWindowX2 As Integer
    Private pAcqWindowY2 As Integer
    Private pMarkImage As Integer
    Private pProductResult As Integer
    Private pCCDWidth As Integer
    Private pCCDHeight As Integer
    Private pCurrentImageName As String

    Private img As Image
    Private pInBuffer As New StringBuilder
    ''' <summary>
    ''' Decoded picture indexed (column, row, channel). Upper bounds are inclusive, so each
    ''' dimension has one spare slot. Grey-scale uses channel 0; colour uses channels 0, 1 and 2 for
    ''' red, green and blue, as GetImage reads them.
    ''' </summary>
    Private pImageBuffer(160, 120, 1) As Char
    ''' <summary>
    ''' 24-bit BGR copy of the picture with unpadded rows, top row first. 57600 is 160 × 120 × 3 for
    ''' the starting size, and the inclusive ReDim bound adds one spare byte.
    ''' </summary>
    Private pRGBImageBuffer(57600) As Byte
    ''' <summary>
    ''' Single-plane buffers of one byte per pixel, 19200 = 160 × 120; they are resized together
    ''' with the other buffers.
    ''' </summary>
    Private pRImageBuffer(19200) As Byte
    Private pGImageBuffer(19200) As Byte
    Private pBImageBuffer(19200) As Byte
    Private pbytesPerPixel As Integer = 3 'individual bytes
    ''' <summary>
    ''' Field initializers run in declaration order, so pCols and pbytesPerPixel already hold 160
    ''' and 3 here. 480 Mod 4 is 0, so the starting stride is 480 bytes. ProcessBGImageHeader
    ''' recomputes both values with the round-up formula.
    ''' </summary>
    Private pextraBytes As Integer = (pCols * pbytesPerPixel) Mod 4   'padding required for making the data lines same after 4 bytes
    Private pBMStride As Integer = (pbytesPerPixel * pCols) + pextraBytes
    Private pBlackBMap As Bitmap


    Public Event Graph()
    Public Event Data()
    Public Event DebugInfo(ByVal DebugStr As String)
    Private pDebugString As String


    ''' <summary>
    ''' Time of the most recent packet header, restamped by ProcessBGPacketHeader.
    ''' </summary>
    Private t1 As Date = Date.Now

    'Structures for creating a DIB
    Public Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure

    Public Structure BITMAPINFOHEADER
        Dim biSize As Long
        Dim biWidth As Long
        Dim biHeight As Long
        Dim biPlanes As Integer
        Dim biBitCount As Integer
        Dim biCompression As Long
        Dim biSizeImage As Long
        Dim biXPelsPerMeter As Long
        Dim biYPelsPerMeter As Long
        Dim biClrUsed As Long
        Dim biClrImportant As Long
    End Structure

    Public Structure BITMAPINFO
        Dim bmiHeader As BITMAPINFOHEADER
        Dim bmiColors As RGBQUAD
    End Structure


    Public Sub New()
        pIPAddress = "192.168.0.56"
        pSystemColorMode = ColorMode.GrayScale
        ' Goes through the property so that a CCDSize default would also build the black bitmap;
        ' with the ImageSize default it only stores the value.
        Me.GetImageMode = pGetImageMode
        pPacketBuffer.head = 0
        pPacketBuffer.tail = 0
        pPacketBuffer.buffersize = 64000
        pPacketBuffer.spaceAvailable = pPacketBuffer.buffersize
        pPacketBuffer.dataLength = 0
        ' ReDim takes an inclusive upper bound, so ByteBuffer holds buffersize + 1 = 64001 bytes
        ' while the bookkeeping counts 64000.
        ReDim pPacketBuffer.ByteBuffer(pPacketBuffer.buffersize)

    End Sub

    Public Sub New(ByVal DVTIPAddress As String)
        ' Chaining to the parameterless constructor first sets up the packet buffer before the
        ' address is overridden.
        Me.New()
        Me.IPAddress = DVTIPAddress

    End Sub

    Public Sub New(ByVal DVTIPAddress As String, ByVal ImageSensorColorType As ColorMode)
        Me.New()
        Me.IPAddress = DVTIPAddress
        ' Setting the property rather than the field resizes the image buffers for the chosen
        ' mode. Nothing is sent, because Connect has not run yet.
        Me.SystemColorMode = ImageSensorColorType

    End Sub

    ''' <summary>
    ''' Releases the timer and the socket. pbgSocket is left as Nothing, so Dispose ends the
    ''' object's use.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        'clean up socket here.
        If Not bgReceiveTimer Is Nothing Then bgReceiveTimer.Dispose()
        pbgSocket.Close()
        pbgSocket = Nothing


    End Sub



    ''' <summary>
    ''' Read-and-clear: each read returns the text gathered since the last read and then empties it.
    ''' </summary>
    Public ReadOnly Property DebugString() As String
        Get
            DebugString = pDebugString
            pDebugString = String.Empty
        End Get

    End Property

    Public Property IPAddress() As String
        Get
            Return Me.pIPAddress
        End Get
        Set(ByVal Value As String)
            Me.pIPAddress = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return pPort
        End Get
        Set(ByVal Value As Integer)
            pPort = Value
        End Set
    End Property


    Public Property SystemColorMode() As ColorMode
        Get
            Return pSystemColorMode
        End Get
        Set(ByVal value As ColorMode)
            ' ReDim discards old pixels, so switching modes blanks the picture until new data
            ' arrive. Colour gets channel slots 0 to 4, of which 0 to 2 are written; grey-scale
            ' gets slots 0 and 1, of which 0 is written.
            If value = ColorMode.Color Then
                ReDim pImageBuffer(pCols, pRows, 4)
                ReDim pRImageBuffer((pCols * pRows))
                ReDim pGImageBuffer((pCols * pRows))
                ReDim pBImageBuffer((pCols * pRows))

            ElseIf value = ColorMode.GrayScale Then
                ReDim pImageBuffer(pCols, pRows, 1)
                ReDim pRGBImageBuffer(pCols * pRows * 3)
                ReDim pRImageBuffer((pCols * pRows))
                ReDim pGImageBuffer((pCols * pRows))
                ReDim pBImageBuffer((pCols * pRows))
            End If
            pSystemColorMode = value
            ' Only a connected channel tells the sensor the new mode with cmd_Bt. Before Connect,
            ' the mode goes out later as part of StartBackgroundImageTransfers.
            If pIsConnected Then
                SendCommand(cmd_Bt())
            End If
        End Set
    End Property

    Public Property Resolution() As ResolutionType
        Get
            Return pResolution
        End Get
        Set(ByVal Value As ResolutionType)
            ' The enum's numeric value is used directly as the skip count, so each axis shrinks by
            ' a factor of Value + 1. For example, a value of 3 turns a 640-pixel-wide window into
            ' 160 columns.
            pSkipCols = Value
            pSkipRows = Value
            pResolution = Value
            ' Resends the window with the new skip counts if connected. The next image header that
            ' reports the new size makes ProcessBGImageHeader resize the buffers.
            SetImageWindow()
            Me.GetImageMode = pGetImageMode ' Make sure the blackBmap is sized appropriatelly
        End Set
    End Property

    ''' <summary>
    ''' In ImageSize mode this is the decoded row count; in CCDSize mode it is the whole imager
    ''' height after skipping.
    ''' </summary>
    Public ReadOnly Property ImageHeight() As Integer
        Get
            If Me.GetImageMode = TransferMode.ImageSize Then
                Return pRows
            Else
                Return Me.FullHeight
            End If
        End Get

    End Property

    Public ReadOnly Property ImageWidth() As Integer
        Get
            If Me.GetImageMode = TransferMode.ImageSize Then
                Return pCols
            Else
                Return Me.FullWidth
            End If

        End Get
    End Property

    ''' <summary>
    ''' Imager height divided by the row step, rounded down: 480 rows with pSkipRows 2 gives 160. It
    ''' stays 0 until an image header has supplied pCCDHeight.
    ''' </summary>
    Public ReadOnly Property FullHeight() As Integer
        Get
            FullHeight = Math.Floor(pCCDHeight / (pSkipRows + 1))
        End Get
    End Property

    ''' <summary>
    ''' Imager width divided by the column step, rounded down: 640 columns with pSkipCols 3 gives
    ''' 160. It stays 0 until a header arrives.
    ''' </summary>
    Public ReadOnly Property FullWidth() As Integer
        Get
            FullWidth = Math.Floor(pCCDWidth / (pSkipCols + 1))
        End Get
    End Property

    Public ReadOnly Property CCDWidth() As Integer
        Get
            Return pCCDWidth
        End Get
    End Property

    Public ReadOnly Property CCDHeight() As Integer
        Get
            Return pCCDHeight
        End Get
    End Property


    Public ReadOnly Property ImagerSize() As ImagerType
        Get
            Return pImagerSize
        End Get
    End Property

    Public Property GetImageMode() As TransferMode
        Get
            Return pGetImageMode
        End Get
        Set(ByVal Value As TransferMode)
            ' Builds an all-black bitmap of the size the getters will report. ImageWidth and
            ' ImageHeight are read before pGetImageMode changes below, so they still reflect the
            ' previous mode. Math.Max keeps the bitmap at least 1 × 1, because Bitmap rejects a
            ' zero dimension.
            If Value = TransferMode.CCDSize Then
                'Set Unrecieved Black
                Dim pCRow, pCCol As Integer
                pBlackBMap = New Bitmap(Math.Max(Me.ImageWidth, 1), Math.Max(Me.ImageHeight, 1))
                ' The local pCRow and pCCol declared above shadow the fields, so filling the
                ' bitmap does not move the parser's cursors.
                For pCCol = 0 To Me.ImageWidth - 1
                    For pCRow = 0 To Me.ImageHeight - 1
                        pBlackBMap.SetPixel(pCCol, pCRow, Color.Black)
                    Next
                Next
            End If
            pGetImageMode = Value 'Please note earlier this line was before. This was causing the extra padding line to appear on the image

        End Set
    End Property


    ''' <summary>
    ''' Opens the TCP connection and starts polling. It sends nothing, so
    ''' StartBackgroundImageTransfers must be called afterwards to start the image stream.
    ''' </summary>
    Public Sub Connect()
        Try
            'Connect to the sensor
            Dim ipadd As System.Net.IPAddress = System.Net.IPAddress.Parse(pIPAddress)
            Dim rend As Net.IPEndPoint = New Net.IPEndPoint(ipadd, Me.Port)
            ' Blocking connect to the configured address and port; IPAddress.Parse throws on
            ' malformed text, which lands in the Catch below.
            pbgSocket.Connect(rend)

            'Now start up the receive timer
            pIsConnected = True
            ' A new timer is created on each Connect. Assigning it to the WithEvents field wires
            ' bgReceiveTimer_Tick through its Handles clause.
            bgReceiveTimer = New System.Windows.Forms.Timer
            bgReceiveTimer.Interval = 50
            bgReceiveTimer.Enabled = True

        Catch ex As Exception
            ' On any failure the socket is closed and replaced so that a later Connect can retry;
            ' the exception then goes on to the caller.
            Me.Disconnect()
            Console.WriteLine("Connect->" + ex.ToString)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Stops polling and makes the channel reusable. Errors while shutting down are ignored, so the
    ''' close and replacement below always run.
    ''' </summary>
    Public Sub Disconnect()
        'DisconnectSocket
        Try
            ' Shutdown is attempted only on a socket that reports a live connection. pIsConnected
            ' is cleared in the same step, so the property setters stop sending.
            If pbgSocket.Connected Then
                pIsConnected = False
                pbgSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
            End If

        Catch ex As Exception

        End Try
        ' The timer stops, and the shut socket is closed and replaced, so that Connect works again.
        If Not bgReceiveTimer Is Nothing Then bgReceiveTimer.Enabled = False
        pbgSocket.Close()
        pbgSocket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

    End Sub

    ''' <summary>
    ''' Sends the current window and skip settings framed between B "-" and B "+" commands, in the
    ''' order built here. When not connected, it builds them and returns 0 without sending.
    ''' </summary>
    Private Function SetImageWindow() As Integer
        Dim cmdstr(4) As String

        cmdstr(0) = cmd_B("-")
        cmdstr(1) = cmd_B("DI")
        cmdstr(2) = cmd_BAI()
        cmdstr(3) = cmd_B("+")
        If Not pIsConnected Then Exit Function
        For i As Integer = 0 To 3
            SendCommand(cmdstr(i))
        Next

    End Function

    ''' <summary>
    ''' Stores the window corners and sends them at once if connected. They are also kept for the
    ''' BAI command in StartBackgroundImageTransfers.
    ''' </summary>
    Public Function SetImageWindow(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
        pWindowX1 = X1
        pWindowY1 = Y1
        pWindowX2 = X2
        pWindowY2 = Y2
        SetImageWindow()

    End Function

    ''' <summary>
    ''' Sets the skip counts before delegating, so the BAI command built there carries them.
    ''' </summary>
    Public Function SetImageWindow(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal ImageResolution As ResolutionType) As Integer
        pSkipRows = ImageResolution
        pSkipCols = ImageResolution
        SetImageWindow(X1, Y1, X2, Y2)

    End Function

    ''' <summary>
    ''' Starts the background stream with five commands in this order: B "S", the window (BAI), Bm,
    ''' the colour mode (Bt) and B "+". Any failure, such as sending before Connect, is swallowed,
    ''' and the remaining commands are not sent.
    ''' </summary>
    Public Sub StartBackgroundImageTransfers()
        Dim cmdstr(5) As String
        Try
            cmdstr(0) = cmd_B("S")
            cmdstr(1) = cmd_BAI()
            cmdstr(2) = cmd_Bm()
            cmdstr(3) = cmd_Bt()
            cmdstr(4) = cmd_B("+")
            For i As Integer = 0 To 4
                SendCommand(cmdstr(i))
            Next
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Frames a B command: the start byte &amp;HAA, a length from BinUINT16, the text and a
    ''' carriage return. The length counts everything after itself, including the CR. For example,
    ''' cmd_B("DI") has length 2 + 2 = 4: "B", "D", "I" and CR.
    ''' </summary>
    Private Function cmd_B(ByVal state As String) As String
        cmd_B = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(2 + state.Length) + "B" + state + Chr(13)
    End Function

    ''' <summary>
    ''' Sends the colour mode as one byte after "Bt"; the length 4 counts "Bt", that byte and the
    ''' CR.
    ''' </summary>
    Private Function cmd_Bt() As String
        If Me.SystemColorMode = ColorMode.Color Then
            cmd_Bt = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(4) + "Bt" + OBVODEXCmdBuf.BinUINT8(ColorMode.Color) + Chr(13)
        Else
            cmd_Bt = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(4) + "Bt" + OBVODEXCmdBuf.BinUINT8(ColorMode.GrayScale) + Chr(13)
        End If


    End Function
    ''' <summary>
    ''' Window command: the four corners as BinUINT16 fields, then the row skip, the column skip and
    ''' a third byte that is always 0 (t). By the cmd_B rule, 15 counts "BAI", the seven fields and
    ''' the CR.
    ''' </summary>
    Private Function cmd_BAI() As String
        Dim t As Integer = 0

        cmd_BAI = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(15) + "BAI" + OBVODEXCmdBuf.BinUINT16(pWindowX1) + _
                OBVODEXCmdBuf.BinUINT16(pWindowY1) + _
                OBVODEXCmdBuf.BinUINT16(pWindowX2) + _
                OBVODEXCmdBuf.BinUINT16(pWindowY2) + _
                OBVODEXCmdBuf.BinUINT8(pSkipRows) + _
                OBVODEXCmdBuf.BinUINT8(pSkipCols) + _
                OBVODEXCmdBuf.BinUINT8(t) + Chr(13)

    End Function

    ''' <summary>
    ''' Fixed form of the Bm command with four BinUINT32 arguments: 100, 1, 300 and 0. The length 19
    ''' counts "Bm", the arguments and the CR. The five-argument overload below builds a different
    ''' command text, "BM".
    ''' </summary>
    Private Function cmd_Bm() As String

        cmd_Bm = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(19) + "Bm" + _
            OBVODEXCmdBuf.BinUINT32(100) + _
            OBVODEXCmdBuf.BinUINT32(1) + _
            OBVODEXCmdBuf.BinUINT32(300) + _
            OBVODEXCmdBuf.BinUINT32(0) + Chr(13)

    End Function

    ''' <summary>
    ''' Builds "BAG" with a product ID, a sensor ID and a one-byte type. The length 9 is 3 + 2 + 2 +
    ''' 1 plus 1 for the CR; cmd_BAH below uses the same layout.
    ''' </summary>
    Private Function cmd_BAG(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal GraphType As Integer) As String
        cmd_BAG = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(9) + "BAG" + _
            OBVODEXCmdBuf.BinINT16(ProductID) + _
            OBVODEXCmdBuf.BinINT16(SensorID) + _
            OBVODEXCmdBuf.BinINT8(GraphType) + Chr(13)


    End Function

    Private Function cmd_BAH(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal HistoryType As Integer) As String
        cmd_BAH = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(9) + "BAH" + _
            OBVODEXCmdBuf.BinINT16(ProductID) + _
            OBVODEXCmdBuf.BinINT16(SensorID) + _
            OBVODEXCmdBuf.BinINT8(HistoryType) + Chr(13)


    End Function

    Private Function cmd_Bm(ByVal AutoDisable As Integer, ByVal Mode As Integer, ByVal PriorityLow As Integer, ByVal PriorityHigh As Integer, ByVal SelectionCriteria As Integer) As String
        cmd_Bm = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(8) + "BM" + _
            OBVODEXCmdBuf.BinINT8(AutoDisable) + _
            OBVODEXCmdBuf.BinINT8(Mode) + _
            OBVODEXCmdBuf.BinINT8(PriorityLow) + _
            OBVODEXCmdBuf.BinINT8(PriorityHigh) + _
            OBVODEXCmdBuf.BinINT8(SelectionCriteria) + Chr(13)

    End Function

    Private Function cmd_BDG(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal GraphType As Integer) As String
        cmd_BDG = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(9) + "BAH" + _
            OBVODEXCmdBuf.BinINT16(ProductID) + _
            OBVODEXCmdBuf.BinINT16(SensorID) + _
            OBVODEXCmdBuf.BinINT8(GraphType) + Chr(13)

    End Function

    Private Function cmd_BDH(ByVal ProductID As Integer, ByVal SensorID As Integer, ByVal HistoryType As Integer) As String
        cmd_BDH = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(9) + "BAH" + _
        OBVODEXCmdBuf.BinINT16(ProductID) + _
        OBVODEXCmdBuf.BinINT16(SensorID) + _
        OBVODEXCmdBuf.BinINT8(HistoryType) + Chr(13)

    End Function

    Private Function cmd_BP(ByVal ProductID As Integer) As String
        cmd_BP = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(4) + "BP" + _
        OBVODEXCmdBuf.BinINT16(ProductID) + Chr(13)
    End Function

    Private Function cmd_BS(ByVal HoldImage As Integer) As String
        cmd_BS = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(3) + "BS" + _
        OBVODEXCmdBuf.BinINT8(HoldImage) + Chr(13)

    End Function

    ''' <summary>
    ''' Length 7 is "BT", a 4-byte image ID and the CR.
    ''' </summary>
    Private Function cmd_BTT(ByVal ImageID As Integer) As String
        cmd_BTT = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(7) + "BT" + _
        OBVODEXCmdBuf.BinINT32(ImageID) + Chr(13)
    End Function

    ''' <summary>
    ''' Length 5 is "BY", a 2-byte value and the CR.
    ''' </summary>
    Private Function cmd_BY(ByVal MarkImage As Integer) As String
        cmd_BY = Chr(&HAA) + OBVODEXCmdBuf.BinUINT16(5) + "BY" + _
        OBVODEXCmdBuf.BinINT16(MarkImage) + Chr(13)

    End Function

    Public Sub PlayImages()

    End Sub

    Public Sub StopImages()


    End Sub

    Public Sub SaveImage()

    End Sub

    Public Sub ClearImage()

    End Sub



    ''' <summary>
    ''' String-based parser over pPacketSB. It drops characters up to the next &amp;HAA to
    ''' resynchronise, and it waits while fewer than length + 3 characters are buffered. The Tick
    ''' handler uses ProcessPacket instead.
    ''' </summary>
    Private Sub ProcessPacketOld()
        Dim pHead As Integer
        Dim pTail, pDataLen As Integer
        Dim tmpTime As Date = Date.Now
        Try
            Do While pPacketSB.Length > 4
                If pPacketSB(0) = Chr(&HAA) Then
                    ' this is the start of a packet
                    tmpTime = Date.Now
                    pDataLen = OBVODEXCmdBuf.BinaryToInt(pPacketSB.ToString(1, 2))
                    pTail = OBVODEXCmdBuf.BinaryToInt(pPacketSB.ToString(3, 1))

                    If pPacketSB.Length >= pDataLen + 3 Then
                        pPacketSB = pPacketSB.Remove(0, 1)
                        GetBGLine()
                    Else
                        Exit Do
                    End If
                Else
                    ' This is a bad packet and we need to find the head of the next packet
                    pHead = pPacketSB.ToString.IndexOf(Chr(&HAA))
                    If pHead >= 0 Then
                        pPacketSB = pPacketSB.Remove(0, pHead)
                    Else
                        pPacketSB = pPacketSB.Remove(0, pPacketSB.Length)
                    End If
                End If

            Loop
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Consumes every complete frame in pPacketBuffer. A frame is &amp;HAA, a big-endian length L,
    ''' a type byte, the payload and a CR at offset L + 2, for L + 3 bytes in all. For example, AA
    ''' 00 05 T p p p 0D has L = 5, and its CR sits at head + 7. A partial frame stops the loop and
    ''' stays buffered for the next tick.
    ''' </summary>
    Private Sub ProcessPacket()
        Dim pTail, pDataLen As Integer
        Try

            Do While pPacketBuffer.dataLength > 0

                ' The length and type are read before knowing whether the whole frame has arrived;
                ' the test below decides that.
                If pPacketBuffer.ByteBuffer(pPacketBuffer.head) = &HAA Then
                    ' this is the start of a packet
                    pDataLen = Me.PeekInt16(pPacketBuffer.head + 1)
                    pTail = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 3)

                    ' All three terms are evaluated (And, not AndAlso). They check that enough
                    ' bytes are buffered for the whole frame, that a CR sits where the length says
                    ' the frame ends, and that the frame's last byte lies inside buffersize. If
                    ' any one fails, the frame stays buffered and this pass ends.
                    If pPacketBuffer.dataLength >= pDataLen + 3 And _
                        pPacketBuffer.ByteBuffer(pPacketBuffer.head + pDataLen + 2) = 13 And _
                        pDataLen + pPacketBuffer.head + 2 < pPacketBuffer.buffersize Then
                        ' Skipping the start byte leaves head on the length field. GetBGLine and
                        ' every ProcessBG handler take their offsets from there: the length at
                        ' head, the type at head + 2 and the payload from head + 3.
                        pPacketBuffer.head = pPacketBuffer.head + 1
                        pPacketBuffer.dataLength = pPacketBuffer.dataLength - 1
                        GetBGLine()

                        'Move head forward in case this packet was not removed
                        pPacketBuffer.head = pPacketBuffer.head + pDataLen + 2
                        pPacketBuffer.dataLength = pPacketBuffer.dataLength - pDataLen - 2

                    Else
                        Exit Do
                    End If
                Else

                    ' This is a bad packet and we need to find the head of the next packet
                    pPacketBuffer.head = pPacketBuffer.head + 1
                    pPacketBuffer.dataLength = pPacketBuffer.dataLength - 1
                End If

            Loop
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches one frame on its type byte to the handler that reads it in place. Graph,
    ''' performance and packet-end types are accepted and ignored. Unknown types raise DebugInfo
    ''' with the type and head. ProcessPacket does not read the "-1" result.
    ''' </summary>
    Private Function GetBGLine() As String
        Try

            Select Case pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2)
                Case PacketTypes.PacketHeader
                    Call ProcessBGPacketHeader()
                Case PacketTypes.ImagePacketHeader
                    Call ProcessBGImageHeader()
                Case PacketTypes.ImagePacketDataName
                    Call ProcessBGImageName()
                Case PacketTypes.ImagePacketData
                    Call ProcessBGImageData()
                Case PacketTypes.ImagePacketEndImage
                    Call ProcessBGImageEndImage()
                Case PacketTypes.ImagePacketEnd
                    Call ProcessBGImageEnd()
                Case PacketTypes.GraphPacketHeader
                Case PacketTypes.GraphPacketData
                Case PacketTypes.GraphPacketEndGraph
                Case PacketTypes.PerformancePacketHeader
                Case PacketTypes.PerformancePacketData
                Case PacketTypes.PerformancePacketEndData
                Case PacketTypes.PacketEnd
                Case Else
                    RaiseEvent DebugInfo("GetBGLine->WrongPacket: " & CStr(pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2)) & " head:" & pPacketBuffer.head.ToString)
            End Select

            GetBGLine = -1
        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Searches the string pPacketData for a frame of type PType. It returns the tmpInt - 1
    ''' characters after that frame's type character, or an empty string when none matches.
    ''' </summary>
    Private Function GetBGLine(ByVal PType As PacketTypes) As String
        Dim tmpString As String
        Dim tmpInt As Integer
        Dim pPos As Integer = pPacketData.IndexOf(Chr(&HAA), 0)
        tmpString = String.Empty

        Do While pPos >= 0 And tmpString.Length = 0
            tmpInt = OBVODEXCmdBuf.BinaryToInt(pPacketData.Substring(pPos + 1, 2))
            If pPacketData(pPos + 3) = Chr(PType) Then
                tmpString = pPacketData.Substring(pPos + 4, tmpInt - 1)
                pPacketData.Remove(pPos, tmpInt + 3)
            End If
            pPos = pPacketData.IndexOf(Chr(&HAA), pPos + 1)
        Loop
        GetBGLine = tmpString
    End Function


    ''' <summary>
    ''' Packet header payload, all read big-endian: a 32-bit image ID at head + 3, a 32-bit
    ''' acquisition time at head + 7 and a 16-bit product ID at head + 11.
    ''' </summary>
    Private Function ProcessBGPacketHeader() As String
        t1 = Date.Now

        pCurrentImageID = Me.PeekInt32(pPacketBuffer.head + 3)
        pAcquisitionTime = Me.PeekInt32(pPacketBuffer.head + 7)
        pInspectionProductID = Me.PeekInt16(pPacketBuffer.head + 11)

    End Function

    Private Function ProcessBGGraphData(ByVal Data As String) As String
    End Function

    Private Function ProcessBGPacketPerformanceData(ByVal Data As String) As String
    End Function

    ''' <summary>
    ''' Reads the image header at fixed offsets from head: the image ID, window corners, format and
    ''' plane, acquisition window corners, the mark byte, product result and imager size. The bytes
    ''' between these fields are not read. The window and skip counts give the decoded size, and a
    ''' change in size or colour mode resizes every buffer.
    ''' </summary>
    Private Function ProcessBGImageHeader() As String
        pCurrentImageID = Me.PeekInt32(pPacketBuffer.head + 3)
        pWindowX1 = Me.PeekInt16(pPacketBuffer.head + 7)
        pWindowY1 = Me.PeekInt16(pPacketBuffer.head + 9)
        pWindowX2 = Me.PeekInt16(pPacketBuffer.head + 11)
        pWindowY2 = Me.PeekInt16(pPacketBuffer.head + 13)
        pImageFormat = Me.PeekInt16(pPacketBuffer.head + 16)
        pPlane = Me.PeekInt16(pPacketBuffer.head + 18)

        Dim tempYSize As Integer, tempXSize As Integer
        ' Window spans are inclusive, so 0..479 with pSkipRows 3 gives 480 / 4 = 120 rows. The
        ' skip counts come from this object's own settings, not from the header.
        tempYSize = Math.Floor((pWindowY2 - pWindowY1 + 1) / (pSkipRows + 1))
        tempXSize = Math.Floor((pWindowX2 - pWindowX1 + 1) / (pSkipCols + 1))
        pAcqWindowX1 = Me.PeekInt16(pPacketBuffer.head + 24)
        pAcqWindowY1 = Me.PeekInt16(pPacketBuffer.head + 26)
        pAcqWindowX2 = Me.PeekInt16(pPacketBuffer.head + 28)
        pAcqWindowY2 = Me.PeekInt16(pPacketBuffer.head + 30)
        pMarkImage = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 35)
        pProductResult = PeekInt16(pPacketBuffer.head + 36)
        pCCDWidth = PeekInt16(pPacketBuffer.head + 38)
        pCCDHeight = PeekInt16(pPacketBuffer.head + 40)

        ' The images that arrive set how they are drawn; only the menu commands the sensor.
        Dim tmpMode As ColorMode = pSystemColorMode
        ' Format 1 switches to colour and format 4 to grey-scale; other formats keep the current
        ' mode. Writing the field skips the property setter, so no ReDim or Bt command happens at
        ' this point.
        If pImageFormat = 1 Then
            pSystemColorMode = ColorMode.Color
        ElseIf pImageFormat = 4 Then
            pSystemColorMode = ColorMode.GrayScale
        End If


        ' Resizing only on change keeps pixels already written for the current picture; ReDim
        ' clears the buffers whenever size or mode differs.
        If tempYSize <> pRows Or tempXSize <> pCols Or tmpMode <> pSystemColorMode Then
            pRows = tempYSize
            pCols = tempXSize
            ' For example, 213 columns need 639 bytes. 639 Mod 4 = 3, so the padding is 1 and the
            ' stride is 640.
            pextraBytes = (4 - (pCols * pbytesPerPixel) Mod 4) Mod 4   'padding required for making the data lines same after 4 bytes
            pBMStride = (pbytesPerPixel * pCols) + pextraBytes

            If Me.SystemColorMode = ColorMode.Color Then
                ReDim pImageBuffer(pCols, pRows, 4)
                ReDim pRGBImageBuffer(pCols * pRows * 3)
                ReDim pRImageBuffer(pCols * pRows)
                ReDim pGImageBuffer(pCols * pRows)
                ReDim pBImageBuffer(pCols * pRows)
            Else
                'Now make the RGB buffer
                ReDim pRGBImageBuffer(pCols * pRows * 3)
                ReDim pImageBuffer(pCols, pRows, 1)
                ReDim pRImageBuffer(pCols * pRows)
                ReDim pGImageBuffer(pCols * pRows)
                ReDim pBImageBuffer(pCols * pRows)
            End If

        End If


    End Function

    ''' <summary>
    ''' Name frame: the length is at head, the image ID at head + 3 and the name from head + 7. The
    ''' name has L - 6 bytes once the type byte, the 4-byte ID and the CR are taken off.
    ''' </summary>
    Private Function ProcessBGImageName() As String
        Dim tmpLen As Integer
        tmpLen = Me.PeekInt16(pPacketBuffer.head)

        pCurrentImageID = Me.PeekInt32(pPacketBuffer.head + 3)
        pCurrentImageName = Me.PeekString(pPacketBuffer.head + 7, tmpLen - 6)

    End Function

    ''' <summary>
    ''' Appends one data frame's pixels at the write cursor pCPixLoc. After the type byte come a
    ''' 4-byte image ID and then L - 6 pixel bytes, so the loop runs 0 to L - 7; L = 106 carries 100
    ''' pixels. Formats 1, 2 and 3 go to different channels, and end-of-image frames reset the
    ''' cursor.
    ''' </summary>
    Private Function ProcessBGImageData() As String
        Dim pBGR, tempLen As Integer
        Try
            tempLen = Me.PeekInt16(pPacketBuffer.head)
            pCurrentImageID = Me.PeekInt32(pPacketBuffer.head + 3)

            ' Format 1 fills red (BGR offset 2, channel 0), format 2 green (offset 1, channel 1)
            ' and format 3 blue (offset 0, channel 2). The expression 2 - pBGR maps the BGR offset
            ' onto GetImage's RGB channel order.
            If pImageFormat = 1 Then
                pBGR = 2
            ElseIf pImageFormat = 2 Then
                pBGR = 1
            ElseIf pImageFormat = 3 Then
                pBGR = 0
            Else
                pBGR = 0
            End If

            ' *****************************************************
            ' This Works for 0 Byte Altered Data
            ' *****************************************************
            Dim pBMData As Byte
            ' The test pImageFormat < 4 keeps grey-scale-format frames out of the colour planes.
            If Me.SystemColorMode = ColorMode.Color And pImageFormat < 4 Then
                Dim tmpPos As Integer = pPacketBuffer.head + 7
                For i As Integer = 0 To tempLen - 7
                    pBMData = pPacketBuffer.ByteBuffer(tmpPos + i)
                    pRGBImageBuffer(pCPixLoc * 3 + pBGR) = pBMData
                    pImageBuffer(pCPixLoc Mod pCols, pCPixLoc \ pCols, 2 - pBGR) = Chr(pBMData)
                    pCPixLoc += 1
                Next

            ElseIf Me.SystemColorMode = ColorMode.GrayScale Then
                Dim tmpPos As Integer = pPacketBuffer.head + 7
                For i As Integer = 0 To tempLen - 7
                    pBMData = pPacketBuffer.ByteBuffer(tmpPos + i)
                    pRGBImageBuffer(pCPixLoc) = pBMData
                    pRGBImageBuffer(pCPixLoc + 1) = pBMData
                    pRGBImageBuffer(pCPixLoc + 2) = pBMData
                    ' Here the cursor counts bytes, three per pixel, so the pixel is pCPixLoc \ 3.
                    ' With 160 columns, the 161st byte has pCPixLoc = 480, which gives column 0 of
                    ' row 1.
                    pImageBuffer((pCPixLoc \ 3) Mod pCols, pCPixLoc \ 3 \ pCols, 0) = Chr(pBMData)
                    pCPixLoc += 3
                Next
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' StringBuilder form of the data parser. It pulls the length, type and ID from pPacketSB and
    ''' writes into pRGBImageBuffer in padded rows of pBMStride bytes, using the pCRow and pCCol
    ''' cursors. Finally it removes the L - 6 pixel characters it read.
    ''' </summary>
    Private Function ProcessBGImageDataWorking() As String
        Dim pBGR, tempLen As Integer
        Try
            tempLen = OBVODEXCmdBuf.PullValue(pPacketSB, OBVODEXCmdBuf.ByteSize.UINT16)
            Dim tmpType As Integer = OBVODEXCmdBuf.PullValue(pPacketSB, OBVODEXCmdBuf.ByteSize.UINT8)
            pCurrentImageID = OBVODEXCmdBuf.PullValue(pPacketSB, OBVODEXCmdBuf.ByteSize.UINT32)

            If pImageFormat = 1 Then
                pBGR = 2
            ElseIf pImageFormat = 2 Then
                pBGR = 1
            ElseIf pImageFormat = 3 Then
                pBGR = 0
            Else
                pBGR = 0
            End If

            Dim pBMPos As Integer
            Dim pBMData As Byte
            If Me.SystemColorMode = ColorMode.Color And pImageFormat < 4 Then
                For i As Integer = 0 To tempLen - 7
                    pRGBImageBuffer(pBMStride * pCRow + 3 * pCCol + pBGR) = Asc(pPacketSB.Chars(i))
                    pCCol += 1
                    If pCCol >= pCols Then
                        pCCol = 0
                        pCRow += 1
                    End If
                Next
            ElseIf Me.SystemColorMode = ColorMode.GrayScale Then
                For i As Integer = 0 To tempLen - 7
                    pBMPos = pBMStride * pCRow + 3 * pCCol
                    pBMData = Asc(pPacketSB.Chars(i))
                    pRGBImageBuffer(pBMPos) = pBMData
                    pRGBImageBuffer(pBMPos + 1) = pBMData
                    pRGBImageBuffer(pBMPos + 2) = pBMData

                    pCCol += 1
                    If pCCol >= pCols Then
                        pCCol = 0
                        pCRow += 1
                    End If
                Next
            End If
            pPacketSB = pPacketSB.Remove(0, tempLen - 6)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Older StringBuilder form that stores characters straight into pImageBuffer, using
    ''' pImageFormat - 1 as the channel in colour mode.
    ''' </summary>
    Private Function ProcessBGImageDataOld() As String
        Dim i, tempLen As Integer
        Try
            tempLen = OBVODEXCmdBuf.PullValue(pPacketSB, OBVODEXCmdBuf.ByteSize.UINT16)
            Dim tmpType As Integer = OBVODEXCmdBuf.PullValue(pPacketSB, OBVODEXCmdBuf.ByteSize.UINT8)
            pCurrentImageID = OBVODEXCmdBuf.PullValue(pPacketSB, OBVODEXCmdBuf.ByteSize.UINT32)

            If Me.SystemColorMode = ColorMode.Color Then
                For i = 0 To tempLen - 7
                    pImageBuffer(pCCol, pCRow, pImageFormat - 1) = pPacketSB.Chars(i)
                    pCCol += 1
                    If pCCol >= pCols Then
                        pCCol = 0
                        pCRow += 1
                    End If
                Next
            Else

                For i = 0 To tempLen - 7
                    pImageBuffer(pCCol, pCRow, 0) = pPacketSB.Chars(i)

                    pCCol += 1
                    If pCCol > pCols Then
                        pCCol = 0
                        pCRow += 1
                    End If

                Next
            End If
            pPacketSB = pPacketSB.Remove(0, tempLen - 6)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Resets all three write cursors, so the next data frame starts at the top-left pixel.
    ''' </summary>
    Private Function ProcessBGImageEndImage() As String
        pCurrentImageID = Me.PeekInt32(pPacketBuffer.head + 3)
        pCCol = 0
        pCRow = 0
        pCPixLoc = 0

    End Function

    ''' <summary>
    ''' Listeners are told only when an image-end frame arrives, not after each data or end-of-image
    ''' frame.
    ''' </summary>
    Private Function ProcessBGImageEnd() As String
        pCurrentImageID = Me.PeekInt32(pPacketBuffer.head + 3)

        RaiseEvent OnImage(pCurrentImageID)

    End Function

    ''' <summary>
    ''' Reads the length and type of the current frame without consuming it.
    ''' </summary>
    Private Function GetBGPacketEnd() As String
        Dim tmpLen As Integer
        Dim tmpType As Integer

        tmpLen = PeekInt16(pPacketBuffer.head)
        tmpType = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2)

    End Function


    ''' <summary>
    ''' Renders pImageBuffer as a Bitmap. ImageSize draws the pCols × pRows picture at the origin.
    ''' CCDSize makes a FullWidth × FullHeight bitmap and shifts every pixel by the acquisition
    ''' window's top-left corner, leaving the rest unset. Any exception, such as a pixel falling
    ''' outside the bitmap, makes it return Nothing.
    ''' </summary>
    Public Function GetImage() As Bitmap
        Dim Red, Green, Blue As Integer
        Dim tmpBmp As New Bitmap(Me.ImageWidth, Me.ImageHeight)
        Dim tmpColor As Color
        Dim pCCol, pCRow As Integer
        Try

            Select Case Me.GetImageMode
                Case TransferMode.CCDSize

                    If Me.SystemColorMode = ColorMode.Color Then

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(Me.pImageBuffer(pCCol, pCRow, 0))
                                Green = Asc(pImageBuffer(pCCol, pCRow, 1))
                                Blue = Asc(pImageBuffer(pCCol, pCRow, 2))
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol + pAcqWindowX1, pCRow + pAcqWindowY1, tmpColor)
                            Next
                        Next
                    Else

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(pImageBuffer(pCCol, pCRow, 0))
                                Green = Red
                                Blue = Red
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol + pAcqWindowX1, pCRow + pAcqWindowY1, tmpColor)
                            Next
                        Next

                    End If


                Case TransferMode.ImageSize
                    If Me.SystemColorMode = ColorMode.Color Then
                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(Me.pImageBuffer(pCCol, pCRow, 0))
                                Green = Asc(pImageBuffer(pCCol, pCRow, 1))
                                Blue = Asc(pImageBuffer(pCCol, pCRow, 2))
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol, pCRow, tmpColor)
                            Next
                        Next
                    Else

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(pImageBuffer(pCCol, pCRow, 0))
                                tmpColor = Color.FromArgb(Red, Red, Red)
                                tmpBmp.SetPixel(pCCol, pCRow, tmpColor)
                            Next
                        Next
                    End If

            End Select

            Return tmpBmp


        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Packs the picture into 15-bit 5-5-5 values, rows stored bottom-up: red in bits 10–14, green
    ''' in bits 5–9, blue in bits 0–4. For example, red 255, green 128, blue 0 gives (31 &lt;&lt;
    ''' 10) Or (16 &lt;&lt; 5) = 32256. The largest value, 32767, stays clear of Short's sign bit.
    ''' </summary>
    Public Function GetImageBytes() As Short()
        Dim Red, Green, Blue As Integer
        Dim tmpBmp As New Bitmap(Me.ImageWidth, Me.ImageHeight)
        Dim tmpColor As Color
        Dim tmpImg() As Short
        Dim tmpImg16 As Short
        Dim pCCol, pCRow As Integer
        Try

            Select Case Me.GetImageMode
                Case TransferMode.CCDSize
                    ' ReDim's inclusive bound gives one element beyond width × height.
                    ReDim tmpImg(Me.ImageWidth * Me.ImageHeight)

                    If Me.SystemColorMode = ColorMode.Color Then

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(Me.pImageBuffer(pCCol, pCRow, 0))
                                Green = Asc(pImageBuffer(pCCol, pCRow, 1))
                                Blue = Asc(pImageBuffer(pCCol, pCRow, 2))
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol + pAcqWindowX1, pCRow + pAcqWindowY1, tmpColor)
                                ' Row pCRow + pAcqWindowY1, counted from the top, is stored at row
                                ' ImageHeight - 1 minus that row, so the array runs bottom-up.
                                tmpImg(Me.ImageWidth * (Me.ImageHeight - 1 - pCRow - pAcqWindowY1) + pCCol + pAcqWindowX1) = ((Red >> 3) << 10) Or ((Green >> 3) << 5) Or (Blue >> 3)
                            Next
                        Next
                    Else

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(pImageBuffer(pCCol, pCRow, 0))
                                Green = Red
                                Blue = Red
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol + pAcqWindowX1, pCRow + pAcqWindowY1, tmpColor)
                                tmpImg(Me.ImageWidth * (Me.ImageHeight - 1 - pCRow - pAcqWindowY1) + pCCol + pAcqWindowX1) = ((Red >> 3) << 10) Or ((Red >> 3) << 5) Or (Red >> 3)
                            Next
                        Next

                    End If


                Case TransferMode.ImageSize
                    If Me.SystemColorMode = ColorMode.Color Then

                        Dim pbytesPerPixel As Integer = 2
                        Dim pextraBytes As Integer = (pCols * pbytesPerPixel) Mod 4   'padding required for making the data lines same after 4 bytes
                        Dim pBMStride As Integer = (pbytesPerPixel * pCols) + pextraBytes

                        ReDim tmpImg(pCols * pRows)
                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(Me.pImageBuffer(pCCol, pCRow, 0)) >> 3
                                Green = Asc(pImageBuffer(pCCol, pCRow, 1)) >> 3
                                Blue = Asc(pImageBuffer(pCCol, pCRow, 2)) >> 3
                                tmpImg16 = (Red << 10) Or (Green << 5) Or (Blue << 0) ' 15bit
                                ' Row 0 lands in the last row. With 160 columns and 120 rows,
                                ' pCRow 0 goes to offset 160 × 119 + pCCol.
                                tmpImg((pCols * (pRows - 1 - pCRow)) + pCCol) = tmpImg16
                            Next
                        Next
                    Else

                        Dim pbytesPerPixel As Integer = 2
                        Dim pextraBytes As Integer = (pCols * pbytesPerPixel) Mod 4   'padding required for making the data lines same after 4 bytes
                        Dim pBMStride As Integer = (pbytesPerPixel * pCols) + pextraBytes

                        ReDim tmpImg(pCols * pRows)
                        Dim pBMPos As Integer = 0
                        For pCRow = 0 To pRows - 1
                            For pCCol = 0 To pCols - 1
                                Red = Asc(pImageBuffer(pCCol, pCRow, 0)) >> 3
                                tmpImg16 = (Red << 10) Or (Red << 5) Or (Red << 0)  ' 15bit
                                tmpImg(pCols * (pRows - 1 - pCRow) + pCCol) = tmpImg16
                                pBMPos += 1
                            Next
                        Next
                    End If

            End Select

            Return tmpImg


        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns the live buffer that ProcessBGImageData fills, not a copy. Its contents change as
    ''' later frames arrive, and a header that resizes the buffers replaces it with a new array.
    ''' </summary>
    Public Function GetImage24BPPByteArray() As Byte()
        Return pRGBImageBuffer
    End Function


    ''' <summary>
    ''' Builds a 24-bit byte image. CCDSize paints into a Bitmap and copies out stride × height
    ''' bytes through LockBits. ImageSize writes B, G and R bytes directly into rows padded to a
    ''' multiple of 4, top row first. Any exception makes it return Nothing.
    ''' </summary>
    Public Function GetImage24BPPBytes() As Byte()
        Dim Red, Green, Blue As Integer
        Dim tmpBmp As New Bitmap(Me.ImageWidth, Me.ImageHeight)
        Dim tmpColor As Color
        Dim tmpImg() As Byte
        Dim pCCol, pCRow As Integer
        Try

            Select Case Me.GetImageMode
                Case TransferMode.CCDSize

                    If Me.SystemColorMode = ColorMode.Color Then

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(Me.pImageBuffer(pCCol, pCRow, 0))
                                Green = Asc(pImageBuffer(pCCol, pCRow, 1))
                                Blue = Asc(pImageBuffer(pCCol, pCRow, 2))
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol + pAcqWindowX1, pCRow + pAcqWindowY1, tmpColor)
                            Next
                        Next
                    Else

                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(pImageBuffer(pCCol, pCRow, 0))
                                Green = Red
                                Blue = Red
                                tmpColor = Color.FromArgb(Red, Green, Blue)
                                tmpBmp.SetPixel(pCCol + pAcqWindowX1, pCRow + pAcqWindowY1, tmpColor)
                            Next
                        Next

                    End If
                    ' Locking as Format24bppRgb yields rows of B, G, R bytes with the bitmap's own
                    ' padded stride. The bitmap is unlocked once the copy is done.
                    Dim pBMData As Imaging.BitmapData = tmpBmp.LockBits(New Rectangle(0, 0, tmpBmp.Width, tmpBmp.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format24bppRgb)
                    ReDim tmpImg(pBMData.Stride * tmpBmp.Height)
                    Marshal.Copy(pBMData.Scan0, tmpImg, 0, pBMData.Stride * tmpBmp.Height)
                    tmpBmp.UnlockBits(pBMData)


                Case TransferMode.ImageSize
                    If Me.SystemColorMode = ColorMode.Color Then

                        Dim pbytesPerPixel As Integer = 3
                        ' 160 columns need 480 bytes, already a multiple of 4, so the padding is
                        ' 0; 213 columns need 639, so the padding is 1 and the stride 640.
                        Dim pextraBytes As Integer = (4 - (pCols * pbytesPerPixel) Mod 4) Mod 4   'padding required for making the data lines same after 4 bytes
                        Dim pBMStride As Integer = (pbytesPerPixel * pCols) + pextraBytes

                        ReDim tmpImg(pBMStride * pRows)
                        For pCCol = 0 To pCols - 1
                            For pCRow = 0 To pRows - 1
                                Red = Asc(Me.pImageBuffer(pCCol, pCRow, 0))
                                Green = Asc(pImageBuffer(pCCol, pCRow, 1))
                                Blue = Asc(pImageBuffer(pCCol, pCRow, 2))
                                tmpImg(pBMStride * pCRow + 3 * pCCol) = Blue
                                tmpImg(pBMStride * pCRow + 3 * pCCol + 1) = Green
                                tmpImg(pBMStride * pCRow + 3 * pCCol + 2) = Red
                            Next
                        Next
                    Else

                        Dim pbytesPerPixel As Integer = 3
                        Dim pextraBytes As Integer = (4 - (pCols * pbytesPerPixel) Mod 4) Mod 4   'padding required for making the data lines same after 4 bytes
                        Dim pBMStride As Integer = (pbytesPerPixel * pCols) + pextraBytes

                        ReDim tmpImg(pBMStride * pRows)
                        Dim pBMPos As Integer = 0
                        For pCRow = 0 To pRows - 1
                            For pCCol = 0 To pCols - 1
                                Red = Asc(pImageBuffer(pCCol, pCRow, 0))
                                tmpImg(pBMStride * pCRow + 3 * pCCol) = Red
                                tmpImg(pBMStride * pCRow + 3 * pCCol + 1) = Red
                                tmpImg(pBMStride * pCRow + 3 * pCCol + 2) = Red
                                pBMPos += 1
                            Next
                        Next
                    End If

            End Select

            Return tmpImg


        Catch ex As Exception
        End Try

    End Function

    Private Function RemoveBGLine(ByVal PType As PacketTypes) As String

    End Function


    ''' <summary>
    ''' Runs every 50 ms on the UI thread. It compacts unread bytes to the front, reads what the
    ''' socket holds up to the free space, and then parses complete frames. A tick with nothing
    ''' available does not call ProcessPacket. Exceptions, including those from a closed socket, are
    ''' swallowed, and the next tick tries again.
    ''' </summary>
    Private Sub bgReceiveTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bgReceiveTimer.Tick
        Try
            Dim chanAvailable As Integer
            Dim x As Integer = 0
            Dim y As Integer = 0
            ' Scratch copy of the unread bytes; the inclusive bound gives one spare byte.
            Dim Sbytes(pPacketBuffer.dataLength) As Byte


            chanAvailable = pbgSocket.Available

            ' copy the data to be moved
            System.Buffer.BlockCopy(pPacketBuffer.ByteBuffer, pPacketBuffer.head, Sbytes, 0, pPacketBuffer.dataLength)

            ' Copy data back to the front of the buffer
            System.Buffer.BlockCopy(Sbytes, 0, pPacketBuffer.ByteBuffer, 0, pPacketBuffer.dataLength)

            ' Update buffer information
            pPacketBuffer.head = 0
            ' After compaction, head is 0 and tail equals dataLength, so the free space is one
            ' block from tail to buffersize.
            pPacketBuffer.tail = pPacketBuffer.dataLength
            pPacketBuffer.spaceAvailable = pPacketBuffer.buffersize - pPacketBuffer.dataLength

            If chanAvailable > pPacketBuffer.spaceAvailable Then
                'BufferFull Error
                RaiseEvent DebugInfo("Buffer Full")
                ' Reads one byte less than the free space, so the test below, which needs
                ' chanAvailable < spaceAvailable, still passes. The remainder stays in the socket.
                ' For example, with 63000 bytes unread and 1500 waiting, the space is 1000 and 999
                ' bytes are read.
                chanAvailable = pPacketBuffer.spaceAvailable - 1 ' read what fits
            End If

            If chanAvailable > 0 And chanAvailable < pPacketBuffer.spaceAvailable Then
                If chanAvailable + pPacketBuffer.tail > pPacketBuffer.buffersize Then
                    x = pbgSocket.Receive(pPacketBuffer.ByteBuffer, pPacketBuffer.tail, pPacketBuffer.buffersize - pPacketBuffer.tail, Net.Sockets.SocketFlags.None)
                    y = pbgSocket.Receive(pPacketBuffer.ByteBuffer, 0, chanAvailable - (pPacketBuffer.buffersize - pPacketBuffer.tail), Net.Sockets.SocketFlags.None)
                    pPacketBuffer.tail = y
                Else
                    ' Receive may return fewer bytes than requested, so tail advances by the count
                    ' returned rather than by chanAvailable.
                    x = pbgSocket.Receive(pPacketBuffer.ByteBuffer, pPacketBuffer.tail, chanAvailable, Net.Sockets.SocketFlags.None)
                    pPacketBuffer.tail = pPacketBuffer.tail + x
                End If

                pPacketBuffer.dataLength = pPacketBuffer.dataLength + x + y
                pPacketBuffer.spaceAvailable = pPacketBuffer.buffersize - pPacketBuffer.dataLength

                ProcessPacket()

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Splits a hex text into lines, cutting after each "3F" or "AA", whichever comes first. Text
    ''' after the last cut is not appended. For example, "01AA023F04" gives the lines "01AA" and
    ''' "023F".
    ''' </summary>
    Private Function ParseHexString(ByVal HexStr As String) As String
        Dim pHead, pTail As Integer
        Dim tmpStr As String
        Dim tmpPos1, tmpPos2, tmpPos As Integer
        tmpPos1 = HexStr.IndexOf("A8")
        tmpPos2 = HexStr.IndexOf("A9")
        pHead = HexStr.IndexOf("3F")
        pTail = HexStr.IndexOf("AA")
        Do While pHead >= 0 Or pTail >= 0
            If pTail < pHead And pTail <> -1 Then
                tmpPos = pTail
            Else
                tmpPos = pHead

            End If
            tmpStr = tmpStr & HexStr.Substring(0, tmpPos + 2) + vbCrLf
            HexStr = HexStr.Remove(0, tmpPos + 2)
            tmpPos1 = HexStr.IndexOf("A8")
            tmpPos2 = HexStr.IndexOf("A9")
            pHead = HexStr.IndexOf("3F")
            pTail = HexStr.IndexOf("AA")
        Loop

        ParseHexString = tmpStr

    End Function


    ''' <summary>
    ''' Little-endian: byte startLocation + i is shifted left by 8 × i, so bytes 34 12 with length 2
    ''' give &amp;H1234 = 4660. The Peek functions read the opposite byte order. An index outside
    ''' the array returns 0.
    ''' </summary>
    Public Shared Function BinaryToInt(ByRef BinBytes() As Byte, ByVal startLocation As Integer, ByVal length As Integer) As Integer
        Dim i, j, tempval As Integer
        tempval = 0
        Try
            For i = length - 1 To 0 Step -1
                j = BinBytes(startLocation + i)
                tempval = tempval + (j << (i * 8))
            Next
            BinaryToInt = tempval
        Catch ex As Exception
        End Try

    End Function

    Private Function PullString(ByVal length As Integer) As String
        Dim tempStr As String = System.BitConverter.ToString(pPacketBuffer.ByteBuffer, length)

        pPacketBuffer.head = pPacketBuffer.head + length
        pPacketBuffer.dataLength = pPacketBuffer.dataLength - length
        Return tempStr
    End Function
    ''' <summary>
    ''' Reads the byte at head and consumes it.
    ''' </summary>
    Private Function PullByte() As Byte
        Dim tempValue As Byte = pPacketBuffer.ByteBuffer(pPacketBuffer.head)
        pPacketBuffer.head = pPacketBuffer.head + 1
        pPacketBuffer.dataLength = pPacketBuffer.dataLength - 1
        Return tempValue
    End Function

    Private Function PullInt16() As Int16
        Dim tempValue As Integer
        Try
            tempValue = pPacketBuffer.ByteBuffer(pPacketBuffer.head) + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 1) << 8
            pPacketBuffer.head = pPacketBuffer.head + 2
            pPacketBuffer.dataLength = pPacketBuffer.dataLength - 2
            Return tempValue

        Catch ex As Exception

        End Try
    End Function

    Private Function PullInt32() As Int32
        Dim tempValue As Integer

        tempValue = pPacketBuffer.ByteBuffer(pPacketBuffer.head) + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 1) << 8 + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2) << 16 + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 3) << 24
        pPacketBuffer.head = pPacketBuffer.head + 4
        pPacketBuffer.dataLength = pPacketBuffer.dataLength - 4
        Return tempValue

    End Function

    Private Function PullInt64() As Int64
        Dim tempLow, tempHigh, tempValue As Long

        tempLow = pPacketBuffer.ByteBuffer(pPacketBuffer.head) + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 1) << 8 + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 2) << 16 + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 3) << 24
        tempHigh = pPacketBuffer.ByteBuffer(pPacketBuffer.head + 4) + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 5) << 8 + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 6) << 16 + pPacketBuffer.ByteBuffer(pPacketBuffer.head + 7) << 24

        tempValue = tempLow << (32 + tempHigh)

        Return tempValue


    End Function

    ''' <summary>
    ''' ISO-8859-1 maps each byte to the character with the same code, so names keep every byte
    ''' value.
    ''' </summary>
    Private Function PeekString(ByVal offset As Integer, ByVal length As Integer) As String
        Dim tempStr As String = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(pPacketBuffer.ByteBuffer, offset, length)
        Return tempStr
    End Function

    Private Function PeekByte(ByVal offset As Integer) As Byte
        Dim tempValue As Byte = pPacketBuffer.ByteBuffer(offset)

        Return tempValue
    End Function

    ''' <summary>
    ''' Big-endian read: the two bytes are swapped into tempBuff before BitConverter. On a
    ''' little-endian machine this turns 01 2C into &amp;H012C = 300. An out-of-range offset returns
    ''' 0.
    ''' </summary>
    Private Function PeekInt16(ByVal offset As Integer) As Int16
        Try
            Dim tempBuff(2) As Byte
            Dim tempValue As Int16

            tempBuff(0) = pPacketBuffer.ByteBuffer(offset + 1)
            tempBuff(1) = pPacketBuffer.ByteBuffer(offset)
            tempValue = System.BitConverter.ToInt16(tempBuff, 0)

            Return tempValue

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same swap for four bytes, so 00 00 01 00 gives 256. This function has no Try, so an
    ''' out-of-range offset throws into the caller's handler.
    ''' </summary>
    Private Function PeekInt32(ByVal offset As Integer) As Int32

        Dim tempBuff(4) As Byte
        Dim tempValue As Int32

        tempBuff(0) = pPacketBuffer.ByteBuffer(offset + 3)
        tempBuff(1) = pPacketBuffer.ByteBuffer(offset + 2)
        tempBuff(2) = pPacketBuffer.ByteBuffer(offset + 1)
        tempBuff(3) = pPacketBuffer.ByteBuffer(offset)
        tempValue = System.BitConverter.ToInt32(tempBuff, 0)

        Return tempValue


    End Function

    ''' <summary>
    ''' Same byte reversal for eight bytes, most significant byte first in the buffer.
    ''' </summary>
    Private Function PeekInt64(ByVal offset As Integer) As Int64
        Dim tempBuff(7) As Byte
        Dim tempValue As Int64

        tempBuff(0) = pPacketBuffer.ByteBuffer(offset + 7)
        tempBuff(1) = pPacketBuffer.ByteBuffer(offset + 6)
        tempBuff(2) = pPacketBuffer.ByteBuffer(offset + 5)
        tempBuff(3) = pPacketBuffer.ByteBuffer(offset + 4)
        tempBuff(4) = pPacketBuffer.ByteBuffer(offset + 3)
        tempBuff(5) = pPacketBuffer.ByteBuffer(offset + 2)
        tempBuff(6) = pPacketBuffer.ByteBuffer(offset + 1)
        tempBuff(7) = pPacketBuffer.ByteBuffer(offset)

        tempValue = System.BitConverter.ToInt64(tempBuff, 0)

        Return tempValue
    End Function

    ''' <summary>
    ''' ISO-8859-1 turns each character from 0 to 255 into the same byte value, so the &amp;HAA
    ''' start byte and binary fields survive, where ASCII would replace characters above 127. The
    ''' frame is logged as hex and sent with a blocking Send. The function returns 0 when Send
    ''' completes.
    ''' </summary>
    Private Function SendCommand(ByVal cmdStr As String) As Integer
        Dim cmdBytes() As Byte
        cmdBytes = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(cmdStr)
        Console.WriteLine("SendCommand->cmdStr: " + OBVODEXCmdBuf.BinaryToHex(cmdStr))

        pbgSocket.Send(cmdBytes)

    End Function

    Public Enum ResolutionEnum As Integer
        Full = 0
        Quarter = 1
        Sixteenth = 2
    End Enum

    Enum ImageTypeEnum As Integer
        All = 0
        Pass_Only = 1
        Fail_Warn_Only = 2
        Fail_Only = 3
        All_FIFO = 4
        Pass_Only_FIFO = 5
        Fail_Warn_Only_FIFO = 6
        Fail_Only_FIFO = 7
    End Enum


    Enum CCDSizeEnum As Integer
        CCD_640X480 = 0
        CCD_1280X1024 = 1
    End Enum

    Enum ImageFormatEnum As Integer
        UNCOMPRESSED = 0
        HUFFMAN_1D = 1
        NBIT_RESIDUAL = 2
        FULL_DEPTH = 3
        RUN_LENGTH = 4
        MARKING_IMAGE = 5
        COLOR_IMAGE = 6
    End Enum

End Class
End Namespace
