Option Explicit On

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace OBVODEXSensors.GDI
''' <summary>
''' The gdi32 calls Form1 makes, done over System.Drawing, since gdi32 is not there under Mono.
''' A handle names a device context or a bitmap kept here; 0 names none.
''' </summary>
Public Module DVTGDI

    Public Structure MBitmap
        Dim bmWidth As Integer
        Dim bmHeight As Integer
    End Structure

    Private Class DeviceContext
        Public Selected As Integer      ' handle of the selected bitmap, 0 for none
        Public Surface As Bitmap        ' what is drawn from and into
    End Class

    Private ReadOnly pObjects As New Dictionary(Of Integer, Object)
    Private pLastHandle As Integer
    Private pScreenDC As Integer

    Private Function AddObject(ByVal Value As Object) As Integer
        pLastHandle += 1
        pObjects(pLastHandle) = Value
        Return pLastHandle
    End Function

    ' The screen's context: one for the whole program, never released.
    Public Function GetDC(ByVal hWnd As Integer) As Integer
        If pScreenDC = 0 Then pScreenDC = AddObject(New DeviceContext)
        Return pScreenDC
    End Function

    Public Function CreateCompatibleDC(ByVal hdc As Integer) As Integer
        Return AddObject(New DeviceContext)
    End Function

    ' A context that draws straight into Surface, which stays the caller's.
    Friend Function CreateMemoryDC(ByVal Surface As Bitmap) As Integer
        Return AddObject(New DeviceContext With {.Surface = Surface})
    End Function

    Public Function CreateCompatibleBitmap(ByVal hdc As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) As Integer
        Return AddObject(New Bitmap(nWidth, nHeight, PixelFormat.Format24bppRgb))
    End Function

    ' 24 bits a pixel: B,G,R bytes, rows top down, each row padded to an even byte count.
    Public Function CreateBitmap(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nPlanes As Integer, ByVal nBitCount As Integer, ByVal lpBits() As Byte) As Integer
        Dim bmp As New Bitmap(nWidth, nHeight, PixelFormat.Format24bppRgb)
        Dim rowBytes As Integer = (nWidth * nBitCount \ 8 + 1) And Not 1
        Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, nWidth, nHeight), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
        Try
            For y As Integer = 0 To nHeight - 1
                Marshal.Copy(lpBits, y * rowBytes, IntPtr.Add(data.Scan0, y * data.Stride), nWidth * 3)
            Next
        Finally
            bmp.UnlockBits(data)
        End Try
        Return AddObject(bmp)
    End Function

    ' Puts the bitmap into the context; returns the handle of the one it replaced.
    Public Function SelectObject(ByVal hdc As Integer, ByVal hObject As Integer) As Integer
        Dim dc As DeviceContext = pObjects(hdc)
        SelectObject = dc.Selected
        dc.Selected = hObject
        dc.Surface = If(hObject = 0, Nothing, pObjects(hObject))
    End Function

    ' SRCCOPY: the source rectangle scaled onto the destination rectangle, pixel by nearest pixel.
    Public Function StretchBlt(ByVal hdcDest As Integer, ByVal nXOriginDest As Integer, ByVal nYOriginDest As Integer, ByVal nWidthDest As Integer, ByVal nHeightDest As Integer, _
                               ByVal hdcSrc As Integer, ByVal nXOriginSrc As Integer, ByVal nYOriginSrc As Integer, ByVal nWidthSrc As Integer, ByVal nHeightSrc As Integer, ByVal dwRop As Integer) As Boolean
        Dim src As Bitmap = CType(pObjects(hdcSrc), DeviceContext).Surface
        Dim dest As Bitmap = CType(pObjects(hdcDest), DeviceContext).Surface
        Dim srcData As BitmapData = src.LockBits(New Rectangle(nXOriginSrc, nYOriginSrc, nWidthSrc, nHeightSrc), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim destData As BitmapData = dest.LockBits(New Rectangle(nXOriginDest, nYOriginDest, nWidthDest, nHeightDest), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Try
            Dim srcRow(nWidthSrc - 1) As Integer
            Dim destRow(nWidthDest - 1) As Integer
            For y As Integer = 0 To nHeightDest - 1
                Marshal.Copy(IntPtr.Add(srcData.Scan0, (y * nHeightSrc \ nHeightDest) * srcData.Stride), srcRow, 0, nWidthSrc)
                For x As Integer = 0 To nWidthDest - 1
                    destRow(x) = srcRow(x * nWidthSrc \ nWidthDest)
                Next
                Marshal.Copy(destRow, 0, IntPtr.Add(destData.Scan0, y * destData.Stride), nWidthDest)
            Next
        Finally
            src.UnlockBits(srcData)
            dest.UnlockBits(destData)
        End Try
        Return True
    End Function

    Public Function DeleteObject(ByVal hObject As Integer) As Boolean
        Dim bmp As Object = Nothing
        If Not pObjects.TryGetValue(hObject, bmp) Then Return False
        CType(bmp, Bitmap).Dispose()
        Return pObjects.Remove(hObject)
    End Function

    ' Frees the context only; what it holds stays.
    Public Function DeleteDC(ByVal hdc As Integer) As Boolean
        Return pObjects.Remove(hdc)
    End Function

End Module
End Namespace
