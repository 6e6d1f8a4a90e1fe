Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Sets a bitmap's pixels in a buffer of its locked 32-bit ARGB bits, far faster than
''' Bitmap.SetPixel.
''' </summary>
Public Class FastPixel
    Private ReadOnly Bmp As Bitmap
    Private Data As BitmapData
    Private Pixels() As Integer

    Public Sub New(bitmap As Bitmap)
        Bmp = bitmap
    End Sub

    Public Sub Lock()
        Data = Bmp.LockBits(New Rectangle(0, 0, Bmp.Width, Bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        ReDim Pixels(Bmp.Width * Bmp.Height - 1)
        Marshal.Copy(Data.Scan0, Pixels, 0, Pixels.Length)
    End Sub

    Public Sub SetPixel(x As Integer, y As Integer, color As Color)
        Pixels(y * Bmp.Width + x) = color.ToArgb
    End Sub

    Public Sub Unlock(setPixels As Boolean)
        If setPixels Then Marshal.Copy(Pixels, 0, Data.Scan0, Pixels.Length)
        Bmp.UnlockBits(Data)
    End Sub
End Class
