' Stand-in for the GDIInternals helpers that Form1 credits to OpenNETCF (no registry serves them).
' Compiled into RenmeDex: an InMemoryBitmap's context is a DVTGDI handle.
Option Explicit On

Imports RenmeDex.OBVODEXSensors.GDI

Namespace Global.GDIInternals.OpenNETCF.GDIInternals

Public Class InMemoryBitmap
    Public hMemoryDC As Integer
    Public cx As Integer
    Public cy As Integer
    Friend Surface As Bitmap
End Class

Public Class BitmapHandler

    ' A context with that very Bitmap selected; deleting the context leaves the Bitmap alive.
    Public Shared Function GetInMemoryBitmap(ByVal bmp As Bitmap) As InMemoryBitmap
        Return New InMemoryBitmap With {.hMemoryDC = DVTGDI.CreateMemoryDC(bmp), .cx = bmp.Width, .cy = bmp.Height, .Surface = bmp}
    End Function

    ' Pixels as 15-bit RGB (5 bits each, red highest), rows bottom up.
    Public Shared Sub SetBitmap(ByVal bm As InMemoryBitmap, ByVal Pixels() As Short)
        For y As Integer = 0 To bm.cy - 1
            For x As Integer = 0 To bm.cx - 1
                Dim v As Integer = Pixels(bm.cx * (bm.cy - 1 - y) + x)
                bm.Surface.SetPixel(x, y, Color.FromArgb(((v >> 10) And 31) << 3, ((v >> 5) And 31) << 3, (v And 31) << 3))
            Next
        Next
    End Sub

End Class
End Namespace
