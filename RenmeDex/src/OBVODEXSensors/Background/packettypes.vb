Namespace OBVODEXSensors.Background
Partial Public Class BackGroundChannel
    ''' <summary>
    ''' Codes are grouped by value rather than listed in order. Image codes sit in the &amp;H1x
    ''' range, graph codes in &amp;H2x, and performance data is &amp;H30. The end-of-image code
    ''' &amp;H11 falls between the image header &amp;H10 and image data &amp;H12.
    ''' </summary>
    Public Enum PacketTypes As Byte
        PacketHeader = &H0
        ImagePacketHeader = &H10
        ImagePacketData = &H12
        ImagePacketDataName = &H14
        ImagePacketEndImage = &H11
        ImagePacketEnd = &H15
        PerformancePacketHeader = &H2
        PerformancePacketData = &H30
        PerformancePacketEndData = &H3
        GraphPacketHeader = &H20
        GraphPacketData = &H22
        GraphPacketEndGraph = &H21
        PacketEnd = &H1
    End Enum

    ''' <summary>
    ''' No member uses the values 3, 4 or 5.
    ''' </summary>
    Public Enum PerformancePacketTypes As Byte
        ProductCounts = 0
        SensorCounts = 1
        SensorSpecificOutput = 2
        ProductStatus = 6
        SensorStatus = 7
        IOHistoryData = 8
        CurrentIOState = 9
    End Enum

    Public Enum GraphPacketTypes As Byte
        PixelIntensityGraph = 0
        IntensityHistogramGraph = 1
        PixelGradientGraph = 2
    End Enum

    Public Enum ColorMode As Byte
        GrayScale = 0
        Color = 1
    End Enum

    Public Enum TransferMode As Byte
        CCDSize = 0
        ImageSize = 1
    End Enum

    ''' <summary>
    ''' The values are 0, 1, 3 and 7, not a plain count. A direct cast from ImageSizeEnum therefore
    ''' fails for EighthSize: its value 2 is not a member here.
    ''' </summary>
    Public Enum ResolutionType As Byte
        Full = 0
        Quarter = 1
        Sixteenth = 3
        SixtyFourth = 7
    End Enum

    ''' <summary>
    ''' Some members share a value: UINT8 and INT8 are both 1, and the 16- and 32-bit pairs also
    ''' match. ToString on such a value may return either name, so code should compare values rather
    ''' than names. rSTRING has size 0.
    ''' </summary>
    Public Enum ByteSize As Byte
        UINT8 = 1
        UINT16 = 2
        UINT32 = 4
        INT16 = 2
        INT32 = 4
        INT8 = 1
        rSTRING = 0
    End Enum

    ''' <summary>
    ''' This is a Structure, so assigning or passing it ByVal copies head, tail and the counts. The
    ''' copy still shares the same ByteBuffer array, so index changes made on a copy never reach the
    ''' original.
    ''' </summary>
    Public Structure PacketBuffer
        Dim ByteBuffer() As Byte
        Dim head As Integer
        Dim tail As Integer
        Dim buffersize As Integer
        Dim dataLength As Integer
        Dim spaceAvailable As Integer
        Dim pBytes As IntPtr
    End Structure

    Enum InspectModeEnum As Integer
        Running = 0
        Stopped = 1
    End Enum

    Public Enum ImagerType As Byte
        p640x480 = 0
        p1280x1024 = 1
    End Enum

    Enum ImageSizeEnum As Integer
        FullSize = 0
        QuarterSize = 1
        EighthSize = 2
    End Enum

    Enum ImageQPriorityEnum As Integer
        LIFO_Priority = 0
        FIFO_Priority = 1
    End Enum

    ''' <summary>
    ''' These values start at 1, while ColorMode uses GrayScale = 0. Converting between the two
    ''' enums needs a mapping, not a cast.
    ''' </summary>
    Enum ColorModeEnum As Integer
        obvodexGrayScale = 1
        obvodexColor = 2
    End Enum

    Enum ColorPlaneEnum As Integer
        RedPlane = 1
        BluePlane = 2
        GreenPlane = 3
        Intensity = 4
        MarkingPlane = 5
    End Enum

    Public Enum MirrorEnum As Integer
        No = 0
        LongAxis = 1
        ShortAxis = 2
    End Enum

    Public Enum OrientationEnum As Integer
        ZeroDegrees = 0
        NinetyDegrees = 1
        OneEightyDegrees = 2
        TwoSeventyDegrees = 3
    End Enum

    ''' <summary>
    ''' Both members are negative, so the default value 0 of a MarkingEnum variable matches neither.
    ''' </summary>
    Public Enum MarkingEnum As Integer
        Images_Only = -1
        Sensor_Marking = -2
    End Enum

    Public Enum TriggerModeEnum As Integer
        External = 0
        Internal = 1
    End Enum

End Class
End Namespace
