Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Raw pixel bytes of a stored bitmap in its three sizes (slots 0, 1 and 2 for the BitmapStore
''' variants 0, 1 and -1): B, G, R per pixel for an RGB cache, A per pixel for an alpha cache,
''' row by row.
''' </summary>
Public Class SimpleByteCache
    Public Id As Integer = -1
    Public Width(2) As Integer
    Public Height(2) As Integer
    Public Bytes(2)() As Byte

    Public Sub SetMultiRGBCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmp2 As Bitmap, ByVal tid As Integer)
        Id = tid
        Fill(New Bitmap() {bmp0, bmp1, bmp2}, New Integer() {0, 1, 2})
    End Sub

    Public Sub SetSingleAlphaCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmp2 As Bitmap)
        Fill(New Bitmap() {bmp0, bmp1, bmp2}, New Integer() {3})
    End Sub

    Public Sub SetSingleSolreniaAlphaCache(ByVal bmp0 As Bitmap, ByVal bmp1 As Bitmap, ByVal bmp2 As Bitmap, ByVal tid As Integer)
        Id = tid
        SetSingleAlphaCache(bmp0, bmp1, bmp2)
    End Sub

    ''' <summary>Copies the given channels (0 B, 1 G, 2 R, 3 A of 32bpp ARGB) of each bitmap.</summary>
    Private Sub Fill(ByVal bmps() As Bitmap, ByVal channels() As Integer)
        For n As Integer = 0 To 2
            If IsNothing(bmps(n)) Then Continue For
            Dim w As Integer = bmps(n).Width
            Dim h As Integer = bmps(n).Height
            Dim bd As BitmapData = bmps(n).LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim raw(bd.Stride * h - 1) As Byte
            Marshal.Copy(bd.Scan0, raw, 0, raw.Length)
            bmps(n).UnlockBits(bd)
            Dim result(w * h * channels.Length - 1) As Byte
            Dim k As Integer = 0
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    For Each c As Integer In channels
                        result(k) = raw(y * bd.Stride + x * 4 + c)
                        k += 1
                    Next
                Next
            Next
            Width(n) = w
            Height(n) = h
            Bytes(n) = result
        Next
    End Sub
End Class
