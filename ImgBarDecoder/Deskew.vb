' Estimates how far a page image is rotated. From one-third of the height down, it finds the first
' row with more than a tenth of its pixels black. It then measures the skew of a band starting
' there, or of the whole page when no row qualifies, and returns that angle with its sign flipped.
' Rows are read as packed 1-bit pixels through a most-significant-bit-first mask. Start disposes
' the bitmap it is given.
Imports System.Drawing
Imports System
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Friend Class Deskew
    Private cBitMask() As Byte = New Byte(7) {}
    Private cScanRow() As Byte
    Dim FoundData As Boolean = False
    Friend Function Start(ByVal bmp As Bitmap) As Double
        ' A row found on an earlier page does not count for this one.
        FoundData = False
        CreateBitMask()
        ' Scan returns 0 and leaves FoundData False when no row qualifies.
        Dim yy As Integer = Scan(bmp)
        Dim angle As Double = 0
        If FoundData Then
            ' The band is full width and a third of the height below the found row.
            Dim band As Bitmap = Me.CropImage(bmp, 0, yy)
            Dim imageDeskew As New ImageDeskew(band)
            Dim skewAngle As Double = imageDeskew.GetSkewAngle()
            band.Dispose()
            ' The negated angle is what the caller gets back.
            angle = -skewAngle
        Else
            Dim imageDeskew As New ImageDeskew(bmp)
            Dim skewAngle As Double = imageDeskew.GetSkewAngle()
            angle = -skewAngle
        End If
        ' The caller's bitmap is disposed here and can't be used after Start returns.
        bmp.Dispose()
        bmp = Nothing
        GC.WaitForPendingFinalizers()
        GC.Collect()

        Return angle
    End Function
    Friend Function Scan(ByVal bmp As Bitmap) As Integer

        Dim BlackPixel As Integer = 0
        ' The bitmap keeps its own pixel format, while CalcBlackPixel reads each byte as eight
        ' 1-bit pixels.
        Dim bmd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, bmp.PixelFormat)
        Dim line() As Byte
        Dim x As Integer
        Dim Y1 As Integer
        Try
            ReDim line(bmd.Stride - 1)

            ' The Double start converts to Integer, so a height of 1000 starts at row 333.
            For Y1 = bmp.Height / 3 To bmp.Height - 1
                For x = 0 To bmd.Stride - 1
                    line(x) = Marshal.ReadByte(bmd.Scan0, bmd.Stride * Y1 + x)
                Next x
                BlackPixel = CalcBlackPixel(line, 0, bmp.Width, Y1)
                ' For a width of 2480 the row needs more than 248 black pixels.
                If BlackPixel > (CInt(bmp.Width / 10)) Then
                    FoundData = True
                    ' Later rows are not examined once one qualifies.
                    Scan = Y1
                    Exit For
                End If
            Next
        Finally
            bmp.UnlockBits(bmd)
            GC.WaitForPendingFinalizers()
            GC.Collect()

        End Try
    End Function

    Private Function CalcBlackPixel(ByVal ScanRow() As Byte, _
        ByVal offset As Integer, ByVal Length As Integer, ByVal y As Integer) As Integer

        cScanRow = ScanRow
        Dim BlackPixel As Integer = 0
        For x As Integer = 0 To Length - 1
            ' Shares the bit layout and black-on-clear-bit rule of the barcode scanner.
            Dim nBlack As Boolean = IsBlack(offset + x)
            If (nBlack) Then BlackPixel += 1
        Next
        Return BlackPixel
    End Function

    Default Friend ReadOnly Property IsBlack(ByVal x As Integer) As Boolean
        Get
            Return (cScanRow(x \ 8) And cBitMask(x Mod 8)) = 0
        End Get
    End Property

    Private Sub CreateBitMask()
        Dim m As Byte = 1
        Dim i As Integer
        For i = 0 To 7
            cBitMask(7 - i) = m
            If (i < 7) Then
                m = m * 2
            End If
        Next i
    End Sub

    Private Function CropImage(ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer) As Bitmap
        If bmp Is Nothing Then
            Return Nothing
        End If

        ' Example: height 3000 and y 1200 give a band 600 rows high; the Max keeps at least one
        ' row when y is the last row.
        Dim cropedImage As New Bitmap(bmp.Width, Math.Max(1, CInt(System.Math.Round(CDec(bmp.Height - y)) / 3)))
        cropedImage.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(cropedImage)
        g.DrawImage(bmp, New Rectangle(0, 0, cropedImage.Width, cropedImage.Height), x, y, cropedImage.Width, _
            cropedImage.Height, GraphicsUnit.Pixel)
        g.Dispose()
        ' A clone is returned so the drawing surface can be disposed here.
        CropImage = CType(cropedImage.Clone(), Bitmap)
        cropedImage.Dispose()
        cropedImage = Nothing
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Function
End Class
