Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Finds how far the lines of an image are turned from the horizontal: a Hough transform of the
''' lower edges of its dark parts (a dark pixel above a light one), for angles up to 20 degrees.
''' </summary>
Friend Class ImageDeskew
    Private Const MaxAngle As Double = 20
    Private Const AngleStep As Double = 0.1
    Private cImage As Bitmap

    Friend Sub New(ByVal image As Bitmap)
        cImage = image
    End Sub

    ''' <summary>
    ''' Degrees, positive when the lines fall to the right, that is when the image is turned
    ''' clockwise; the angle of the straight line that gathers the most edge pixels.
    ''' </summary>
    Friend Function GetSkewAngle() As Double
        Dim w As Integer = cImage.Width
        Dim h As Integer = cImage.Height
        Dim dark(,) As Boolean = DarkPixels()
        Dim steps As Integer = CInt(2 * MaxAngle / AngleStep)
        Dim sines(steps), cosines(steps) As Double
        For i As Integer = 0 To steps
            Dim a As Double = (-MaxAngle + i * AngleStep) * Math.PI / 180
            sines(i) = Math.Sin(a)
            cosines(i) = Math.Cos(a)
        Next

        ' Along the line y = x * tan(a) + c the distance y * cos(a) - x * sin(a) stays c * cos(a).
        Dim hough(steps, 2 * (w + h)) As Integer
        Dim best As Integer = 0
        Dim bestStep As Integer = steps \ 2
        For y As Integer = 0 To h - 2
            For x As Integer = 0 To w - 1
                If dark(x, y) AndAlso Not dark(x, y + 1) Then
                    For i As Integer = 0 To steps
                        Dim d As Integer = CInt(y * cosines(i) - x * sines(i)) + w + h
                        hough(i, d) += 1
                        If hough(i, d) > best Then
                            best = hough(i, d)
                            bestStep = i
                        End If
                    Next
                End If
            Next
        Next
        Return -MaxAngle + bestStep * AngleStep
    End Function

    Private Function DarkPixels() As Boolean(,)
        Dim w As Integer = cImage.Width
        Dim h As Integer = cImage.Height
        Dim copy As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(copy)
        g.Clear(Color.White)
        g.DrawImage(cImage, 0, 0, w, h)
        g.Dispose()
        Dim data As BitmapData = copy.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim row(data.Stride - 1) As Byte
        Dim dark(w - 1, h - 1) As Boolean
        For y As Integer = 0 To h - 1
            Marshal.Copy(New IntPtr(data.Scan0.ToInt64 + CLng(y) * data.Stride), row, 0, data.Stride)
            For x As Integer = 0 To w - 1
                dark(x, y) = CInt(row(x * 4)) + row(x * 4 + 1) + row(x * 4 + 2) < 384
            Next
        Next
        copy.UnlockBits(data)
        copy.Dispose()
        Return dark
    End Function
End Class
