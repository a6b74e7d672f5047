Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Global.Interop

    ''' <summary>
    ''' Bitonal conversion for the CCITT and RLE TIFF saves and for OCR, in managed code.
    ''' </summary>
    Public Class Unmanaged

        ''' <summary>
        ''' A 1bpp copy of the image: a pixel whose luminance is below the middle of the scale
        ''' becomes black, any other white. The resolution is kept.
        ''' </summary>
        Public Shared Function CopyTo1bb(ByVal image As Image) As Bitmap
            Dim w As Integer = image.Width
            Dim h As Integer = image.Height
            Dim source As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Dim g As Graphics = Graphics.FromImage(source)
            g.Clear(Color.White)
            g.DrawImage(image, 0, 0, w, h)
            g.Dispose()

            Dim result As New Bitmap(w, h, PixelFormat.Format1bppIndexed)
            ' Under Mono a bitmap made in memory has no resolution: it gets the 96 dpi it has on Windows.
            If image.HorizontalResolution > 0 Then
                result.SetResolution(image.HorizontalResolution, image.VerticalResolution)
            Else
                result.SetResolution(96, 96)
            End If
            Dim srcData As BitmapData = source.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim dstData As BitmapData = result.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed)
            Dim srcRow(srcData.Stride - 1) As Byte
            Dim dstRow(dstData.Stride - 1) As Byte

            For y As Integer = 0 To h - 1
                Marshal.Copy(New IntPtr(srcData.Scan0.ToInt64 + CLng(y) * srcData.Stride), srcRow, 0, srcData.Stride)
                Array.Clear(dstRow, 0, dstRow.Length)
                For x As Integer = 0 To w - 1
                    Dim i As Integer = x * 4
                    Dim luminance As Integer = (299 * srcRow(i + 2) + 587 * srcRow(i + 1) + 114 * srcRow(i)) \ 1000
                    ' Palette entry 1 of a new 1bpp bitmap is white.
                    If luminance >= 128 Then dstRow(x >> 3) = dstRow(x >> 3) Or CByte(&H80 >> (x And 7))
                Next
                Marshal.Copy(dstRow, 0, New IntPtr(dstData.Scan0.ToInt64 + CLng(y) * dstData.Stride), dstData.Stride)
            Next

            source.UnlockBits(srcData)
            result.UnlockBits(dstData)
            source.Dispose()
            Return result
        End Function

    End Class

End Namespace
