Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Filters

    ''' <summary>
    ''' The pixels of a 24bpp bitmap as bytes (blue, green, red), read once and written back once.
    ''' </summary>
    Friend Class Canvas
        ''' <summary>
        ''' Data holds Stride * Height bytes, row padding included; GDI+ rounds each row up to a
        ''' multiple of four bytes, so a width of 5 takes 16 bytes a row, not 15.
        ''' </summary>
        Friend ReadOnly Width, Height, Stride As Integer
        Friend ReadOnly Data() As Byte

        Friend Sub New(ByVal b As Bitmap)
            Width = b.Width
            Height = b.Height
            ' Locking as Format24bppRgb makes GDI+ hand the pixels over as 3 bytes each, whatever
            ' format b has, so every filter can index them the same way.
            Dim d As BitmapData = b.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Stride = d.Stride
            ReDim Data(Stride * Height - 1)
            Marshal.Copy(d.Scan0, Data, 0, Data.Length)
            b.UnlockBits(d)
        End Sub

        ''' <summary>
        ''' Data.Length bytes are copied into the locked area of the same size, so b must be at
        ''' least as large as the bitmap this canvas was read from.
        ''' </summary>
        Friend Sub Store(ByVal b As Bitmap)
            Dim d As BitmapData = b.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Marshal.Copy(Data, 0, d.Scan0, Data.Length)
            b.UnlockBits(d)
        End Sub

        ''' <summary>Where channel c (0 blue, 1 green, 2 red) of pixel (x, y) stands, the edges repeated.</summary>
        Friend Function At(ByVal x As Integer, ByVal y As Integer, ByVal c As Integer) As Integer
            ' Coordinates outside the image are clamped, so neighbours beyond an edge repeat the
            ' edge pixel: x = -1 reads column 0, and x = Width reads column Width - 1. The filters
            ' rely on this and do no bounds checks of their own.
            x = Math.Min(Math.Max(x, 0), Width - 1)
            y = Math.Min(Math.Max(y, 0), Height - 1)
            Return y * Stride + x * 3 + c
        End Function
    End Class

    ''' <summary>
    ''' The image filters of ImgEdit. Each works on a 24bpp bitmap in place and returns True when
    ''' it changed it.
    ''' </summary>
    Friend Class BitmapFilters

        ''' <summary>
        ''' RandomJitter uses this one shared generator for every instance.
        ''' </summary>
        Private Shared ReadOnly Random As New Random

        Friend Sub New(ByVal owner As Object)
        End Sub

        ''' <summary>
        ''' Math.Round rounds halves to even by default, and the limits follow: 300 gives 255, -4
        ''' gives 0, 2.5 gives 2.
        ''' </summary>
        Private Shared Function Clamp(ByVal v As Double) As Byte
            Return CByte(Math.Min(255, Math.Max(0, Math.Round(v))))
        End Function

        ''' <summary>Each channel value through a table made by map(channel, value).</summary>
        Private Shared Function Map(ByVal b As Bitmap, ByVal f As Func(Of Integer, Integer, Double)) As Boolean
            ' The table calls f only 3 x 256 times, whatever the size of the image; each byte is
            ' then looked up by its channel and old value.
            Dim table(2, 255) As Byte
            For c As Integer = 0 To 2
                For v As Integer = 0 To 255
                    table(c, v) = Clamp(f(c, v))
                Next
            Next
            Dim p As New Canvas(b)
            For y As Integer = 0 To p.Height - 1
                For x As Integer = 0 To p.Width - 1
                    For c As Integer = 0 To 2
                        Dim i As Integer = p.At(x, y, c)
                        p.Data(i) = table(c, p.Data(i))
                    Next
                Next
            Next
            p.Store(b)
            Return True
        End Function

        Friend Function Invert(ByVal b As Bitmap) As Boolean
            Return Map(b, Function(c, v) 255 - v)
        End Function

        Friend Function Brightness(ByVal b As Bitmap, ByVal value As Integer) As Boolean
            ' The sum is clamped, so with value 50 a value of 230 becomes 255, not 280.
            Return Map(b, Function(c, v) v + value)
        End Function

        ''' <summary>value from -100 to 100 spreads the values away from the middle grey or draws them to it.</summary>
        Friend Function Contrast(ByVal b As Bitmap, ByVal value As Integer) As Boolean
            ' k is 1 at value 0, so nothing changes; it is 4 at 100. At -100 it is 0, and every
            ' value becomes 127.5, which rounds to 128.
            Dim k As Double = ((100.0 + value) / 100.0) ^ 2
            Return Map(b, Function(c, v) ((v / 255.0 - 0.5) * k + 0.5) * 255)
        End Function

        Friend Function Gamma(ByVal b As Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean
            ' The array follows the byte order of the canvas, blue first, so g(c) matches channel
            ' c. Values above 1 brighten: with g = 2, v = 64 gives 255 * 0.251 ^ 0.5, about 128.
            Dim g() As Double = {blue, green, red}
            Return Map(b, Function(c, v) 255 * (v / 255.0) ^ (1 / g(c)))
        End Function

        Friend Function Color(ByVal b As Bitmap, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Boolean
            Dim add() As Integer = {blue, green, red}
            Return Map(b, Function(c, v) v + add(c))
        End Function

        Friend Function GrayScale(ByVal b As Bitmap) As Boolean
            Dim p As New Canvas(b)
            For y As Integer = 0 To p.Height - 1
                For x As Integer = 0 To p.Width - 1
                    Dim i As Integer = p.At(x, y, 0)
                    ' The luma weights are applied in byte order (blue, green, red), so pure red
                    ' (0, 0, 255) becomes grey 76.
                    Dim grey As Byte = Clamp(0.114 * p.Data(i) + 0.587 * p.Data(i + 1) + 0.299 * p.Data(i + 2))
                    p.Data(i) = grey
                    p.Data(i + 1) = grey
                    p.Data(i + 2) = grey
                Next
            Next
            p.Store(b)
            Return True
        End Function

        ''' <summary>Each pixel from the 3x3 around it, weighted by k, divided by the sum of k (or 1), plus offset.</summary>
        Private Shared Function Convolve(ByVal b As Bitmap, ByVal k(,) As Integer, Optional ByVal offset As Integer = 0) As Boolean
            ' The kernel is divided by the sum of its weights, which keeps flat areas at their
            ' level. Kernels whose weights add to zero, such as the edge detectors, divide by 1
            ' instead, and their offset of 127 lifts a flat area to middle grey.
            Dim sum As Integer = 0
            For Each w As Integer In k
                sum += w
            Next
            If sum = 0 Then sum = 1
            ' Both canvases read the same pixels, but all reads come from src, so a value already
            ' written never feeds a later neighbour.
            Dim src As New Canvas(b)
            Dim dst As New Canvas(b)
            For y As Integer = 0 To src.Height - 1
                For x As Integer = 0 To src.Width - 1
                    For c As Integer = 0 To 2
                        Dim v As Integer = 0
                        For j As Integer = -1 To 1
                            For i As Integer = -1 To 1
                                ' The first index of k runs down and the second across, so a
                                ' kernel written as rows of literals lies on the image the way it
                                ' reads.
                                v += k(j + 1, i + 1) * src.Data(src.At(x + i, y + j, c))
                            Next
                        Next
                        ' VB's / divides as Double, so Clamp rounds the result. For example,
                        ' Smooth with weight 1 averages 9 pixels.
                        dst.Data(dst.At(x, y, c)) = Clamp(v / sum + offset)
                    Next
                Next
            Next
            dst.Store(b)
            Return True
        End Function

        Friend Function Smooth(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            Return Convolve(b, New Integer(,) {{1, 1, 1}, {1, weight, 1}, {1, 1, 1}})
        End Function

        Friend Function GaussianBlur(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            Return Convolve(b, New Integer(,) {{1, 2, 1}, {2, weight, 2}, {1, 2, 1}})
        End Function

        Friend Function MeanRemoval(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            ' With weight 9 the sum is 1. A flat area gives 9c - 8c = c, so only differences from
            ' the neighbours are strengthened.
            Return Convolve(b, New Integer(,) {{-1, -1, -1}, {-1, weight, -1}, {-1, -1, -1}})
        End Function

        Friend Function Sharpen(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            ' With weight 11 the sum is 3. A flat area gives (11c - 8c) / 3 = c.
            Return Convolve(b, New Integer(,) {{0, -2, 0}, {-2, weight, -2}, {0, -2, 0}})
        End Function

        Friend Function EmbossLaplacian(ByVal b As Bitmap) As Boolean
            ' The kernel's weights add to zero, so the sum falls back to 1 and 127 keeps flat
            ' areas grey instead of black; the three edge detectors below do the same.
            Return Convolve(b, New Integer(,) {{-1, 0, -1}, {0, 4, 0}, {-1, 0, -1}}, 127)
        End Function

        Friend Function EdgeDetectQuick(ByVal b As Bitmap) As Boolean
            Return Convolve(b, New Integer(,) {{-1, -1, -1}, {0, 0, 0}, {1, 1, 1}}, 127)
        End Function

        Friend Function EdgeDetectHorizontal(ByVal b As Bitmap) As Boolean
            Return Convolve(b, New Integer(,) {{-1, -2, -1}, {0, 0, 0}, {1, 2, 1}}, 127)
        End Function

        Friend Function EdgeDetectVertical(ByVal b As Bitmap) As Boolean
            Return Convolve(b, New Integer(,) {{-1, 0, 1}, {-2, 0, 2}, {-1, 0, 1}}, 127)
        End Function

        ''' <summary>
        ''' type 1 Kirsh, 2 Prewitt, 3 Sobel: the larger of the horizontal and vertical gradients,
        ''' kept where it reaches threshold, else black.
        ''' </summary>
        Friend Function EdgeDetectConvolution(ByVal b As Bitmap, ByVal type As Integer, ByVal threshold As Integer) As Boolean
            ' Each kernel is written with its weights changing from top to bottom. An unknown type
            ' returns False and leaves the bitmap untouched.
            Dim h(,) As Integer
            Select Case type
                Case 1
                    h = New Integer(,) {{5, 5, 5}, {-3, 0, -3}, {-3, -3, -3}}
                Case 2
                    h = New Integer(,) {{1, 1, 1}, {0, 0, 0}, {-1, -1, -1}}
                Case 3
                    h = New Integer(,) {{1, 2, 1}, {0, 0, 0}, {-1, -2, -1}}
                Case Else
                    Return False
            End Select
            Return Neighbourhood(b, Function(p, x, y, c)
                                        Dim gx As Integer = 0
                                        Dim gy As Integer = 0
                                        For j As Integer = -1 To 1
                                            For i As Integer = -1 To 1
                                                gy += h(j + 1, i + 1) * p.Data(p.At(x + i, y + j, c))
                                                ' h(i + 1, j + 1) is the kernel turned on its
                                                ' diagonal, so gx measures change across where gy
                                                ' measures change down.
                                                gx += h(i + 1, j + 1) * p.Data(p.At(x + i, y + j, c))
                                            Next
                                        Next
                                        ' Black above white with Sobel: the top row gives 0 and
                                        ' the bottom row gives -4 * 255, so gy is -1020. Its
                                        ' magnitude is clamped to 255 later.
                                        Dim v As Integer = Math.Max(Math.Abs(gx), Math.Abs(gy))
                                        Return If(v >= threshold, v, 0)
                                    End Function)
        End Function

        ''' <summary>The largest difference between a pixel and its eight neighbours, kept where it reaches threshold.</summary>
        Friend Function EdgeDetectHomogenity(ByVal b As Bitmap, ByVal threshold As Integer) As Boolean
            Return Neighbourhood(b, Function(p, x, y, c)
                                        Dim v As Integer = 0
                                        Dim centre As Integer = p.Data(p.At(x, y, c))
                                        For j As Integer = -1 To 1
                                            For i As Integer = -1 To 1
                                                ' The centre is compared with itself too, which adds
                                                ' only 0; v starts at 0, so it is never negative.
                                                v = Math.Max(v, Math.Abs(centre - p.Data(p.At(x + i, y + j, c))))
                                            Next
                                        Next
                                        Return If(v >= threshold, v, 0)
                                    End Function)
        End Function

        ''' <summary>The largest difference across the pixel (between opposite neighbours), kept where it reaches threshold.</summary>
        Friend Function EdgeDetectDifference(ByVal b As Bitmap, ByVal threshold As Integer) As Boolean
            Return Neighbourhood(b, Function(p, x, y, c)
                                        Dim v As Integer = Across(p, x, y, c)
                                        Return If(v >= threshold, v, 0)
                                    End Function)
        End Function

        ''' <summary>Where the difference across a pixel reaches threshold and outshines it, the pixel takes it.</summary>
        Friend Function EdgeEnhance(ByVal b As Bitmap, ByVal threshold As Integer) As Boolean
            Return Neighbourhood(b, Function(p, x, y, c)
                                        Dim v As Integer = Across(p, x, y, c)
                                        Dim own As Integer = p.Data(p.At(x, y, c))
                                        ' The result is never below the pixel's own value, so the
                                        ' filter only brightens edges.
                                        Return If(v >= threshold, Math.Max(v, own), own)
                                    End Function)
        End Function

        Private Shared Function Across(ByVal p As Canvas, ByVal x As Integer, ByVal y As Integer, ByVal c As Integer) As Integer
            Dim v As Integer = 0
            ' Each offset is paired with its opposite, -d, so the four offsets cover both
            ' diagonals, the vertical and the horizontal. CInt makes the subtraction Integer, so
            ' it can go below zero before Abs.
            For Each d As Point In New Point() {New Point(-1, -1), New Point(0, -1), New Point(1, -1), New Point(-1, 0)}
                v = Math.Max(v, Math.Abs(CInt(p.Data(p.At(x + d.X, y + d.Y, c))) - p.Data(p.At(x - d.X, y - d.Y, c))))
            Next
            Return v
        End Function

        ''' <summary>
        ''' Like Convolve, it reads only from src, so results already written never feed later
        ''' pixels; each value f returns is clamped to a byte.
        ''' </summary>
        Private Shared Function Neighbourhood(ByVal b As Bitmap, ByVal f As Func(Of Canvas, Integer, Integer, Integer, Integer)) As Boolean
            Dim src As New Canvas(b)
            Dim dst As New Canvas(b)
            For y As Integer = 0 To src.Height - 1
                For x As Integer = 0 To src.Width - 1
                    For c As Integer = 0 To 2
                        dst.Data(dst.At(x, y, c)) = Clamp(f(src, x, y, c))
                    Next
                Next
            Next
            dst.Store(b)
            Return True
        End Function

        ''' <summary>
        ''' Each pixel takes the colour found where source(x, y) points; between pixels the four
        ''' around are blended when antiAlias is set, else the nearest is taken.
        ''' </summary>
        Private Shared Function Displace(ByVal b As Bitmap, ByVal source As Func(Of Integer, Integer, PointF), ByVal antiAlias As Boolean) As Boolean
            Dim src As New Canvas(b)
            Dim dst As New Canvas(b)
            For y As Integer = 0 To src.Height - 1
                For x As Integer = 0 To src.Width - 1
                    ' The source point is taken once per pixel and shared by all three channels.
                    ' For RandomJitter this keeps the colours of a pixel together.
                    Dim s As PointF = source(x, y)
                    For c As Integer = 0 To 2
                        If antiAlias Then
                            ' Bilinear blend: for s = (2.25, 3.5), fx is 0.25 and fy is 0.5, so
                            ' each row is a quarter of the way to x = 3, and the result is halfway
                            ' between the rows. At clamps points beyond an edge to the edge
                            ' colour.
                            Dim x0 As Integer = CInt(Math.Floor(s.X))
                            Dim y0 As Integer = CInt(Math.Floor(s.Y))
                            Dim fx As Double = s.X - x0
                            Dim fy As Double = s.Y - y0
                            Dim top As Double = src.Data(src.At(x0, y0, c)) * (1 - fx) + src.Data(src.At(x0 + 1, y0, c)) * fx
                            Dim bottom As Double = src.Data(src.At(x0, y0 + 1, c)) * (1 - fx) + src.Data(src.At(x0 + 1, y0 + 1, c)) * fx
                            dst.Data(dst.At(x, y, c)) = Clamp(top * (1 - fy) + bottom * fy)
                        Else
                            ' Math.Round rounds halves to even, so 2.5 takes pixel 2 and 3.5 takes
                            ' pixel 4.
                            dst.Data(dst.At(x, y, c)) = src.Data(src.At(CInt(Math.Round(s.X)), CInt(Math.Round(s.Y)), c))
                        End If
                    Next
                Next
            Next
            dst.Store(b)
            Return True
        End Function

        ''' <summary>Polar displacement about the centre: f(radius, angle) gives the source's radius and angle.</summary>
        Private Shared Function Polar(ByVal b As Bitmap, ByVal f As Func(Of Double, Double, PointF), ByVal antiAlias As Boolean) As Boolean
            ' The centre can fall between pixels: a width of 5 gives cx = 2.5.
            Dim cx As Double = b.Width / 2.0
            Dim cy As Double = b.Height / 2.0
            Return Displace(b, Function(x, y)
                                   Dim r As Double = Math.Sqrt((x - cx) ^ 2 + (y - cy) ^ 2)
                                   Dim a As Double = Math.Atan2(y - cy, x - cx)
                                   Dim s As PointF = f(r, a)
                                   ' f's PointF carries the source radius in X and the angle in
                                   ' radians in Y; they are turned back into a point around the
                                   ' centre.
                                   Return New PointF(CSng(cx + s.X * Math.Cos(s.Y)), CSng(cy + s.X * Math.Sin(s.Y)))
                               End Function, antiAlias)
        End Function

        Friend Function RandomJitter(ByVal b As Bitmap, ByVal degree As Integer) As Boolean
            ' Random.Next excludes its upper bound, so each offset runs from -degree to degree,
            ' and degree 0 changes nothing. degree must not be negative, as Random.Next throws
            ' when the lower bound exceeds the upper one.
            Return Displace(b, Function(x, y) New PointF(x + Random.Next(-degree, degree + 1), y + Random.Next(-degree, degree + 1)), False)
        End Function

        ''' <summary>The farther from the centre, the more a pixel is turned: degree radians a pixel.</summary>
        Friend Function Swirl(ByVal b As Bitmap, ByVal degree As Double, ByVal antiAlias As Boolean) As Boolean
            ' With degree 0.01, a pixel 100 away from the centre takes its colour from 1 radian
            ' further round.
            Return Polar(b, Function(r, a) New PointF(CSng(r), CSng(a + degree * r)), antiAlias)
        End Function

        ''' <summary>The picture as seen on a ball that fills the shorter side.</summary>
        Friend Function Sphere(ByVal b As Bitmap, ByVal antiAlias As Boolean) As Boolean
            Dim radius As Double = Math.Min(b.Width, b.Height) / 2.0
            ' Inside the ball the source radius is r * r / radius, so the middle is magnified.
            ' With radius 100, r = 50 reads from 25, and at the rim the two radii meet.
            Return Polar(b, Function(r, a) New PointF(CSng(If(r < radius, r * r / radius, r)), CSng(a)), antiAlias)
        End Function

        Friend Function TimeWarp(ByVal b As Bitmap, ByVal factor As Integer, ByVal antiAlias As Boolean) As Boolean
            ' The source radius is sqrt(r) * factor. With factor 10, r = 100 is unchanged, r = 25
            ' reads from 50 and r = 400 reads from 200.
            Return Polar(b, Function(r, a) New PointF(CSng(Math.Sqrt(r) * factor), CSng(a)), antiAlias)
        End Function

        ''' <summary>Rings about the centre, turned back and forth by degree radians.</summary>
        Friend Function Moire(ByVal b As Bitmap, ByVal degree As Double) As Boolean
            ' Math.Sin(r) takes the radius as radians, so the turn repeats every 2 pi, about 6.3
            ' pixels outward.
            Return Polar(b, Function(r, a) New PointF(CSng(r), CSng(a + degree * Math.Sin(r))), False)
        End Function

        Friend Function Water(ByVal b As Bitmap, ByVal wave As Integer, ByVal antiAlias As Boolean) As Boolean
            ' Each wave is 128 pixels long. The horizontal shift depends on the row and the
            ' vertical shift on the column, each up to wave pixels.
            Return Displace(b, Function(x, y) New PointF(CSng(x + wave * Math.Sin(2 * Math.PI * y / 128.0)), CSng(y + wave * Math.Cos(2 * Math.PI * x / 128.0))), antiAlias)
        End Function

        ''' <summary>Blocks of size pixels take the colour of their first pixel; grid leaves a black line between them.</summary>
        Friend Function Pixelate(ByVal b As Bitmap, ByVal size As Integer, ByVal grid As Boolean) As Boolean
            Dim p As New Canvas(b)
            ' A second canvas is needed because a block's first pixel is overwritten, and with
            ' grid set it turns black. Reading from p would then spread black over the block.
            Dim source As New Canvas(b)
            For y As Integer = 0 To p.Height - 1
                For x As Integer = 0 To p.Width - 1
                    For c As Integer = 0 To 2
                        ' Integer Mod by zero throws, so size must be at least 1. Grid lines fall
                        ' on every multiple of size, row 0 and column 0 included.
                        If grid AndAlso (x Mod size = 0 OrElse y Mod size = 0) Then
                            p.Data(p.At(x, y, c)) = 0
                        Else
                            ' x - x Mod size is the first column of the block: with size 4, x = 6
                            ' reads column 4.
                            p.Data(p.At(x, y, c)) = source.Data(source.At(x - x Mod size, y - y Mod size, c))
                        End If
                    Next
                Next
            Next
            p.Store(b)
            Return True
        End Function

    End Class

    ''' <summary>Each pixel takes the median of the Size x Size square around it, channel by channel.</summary>
    Friend Class MedianFilter
        ''' <summary>
        ''' The window is 2 * (Size \ 2) + 1 wide, so an even Size is rounded up (4 gives 5 x 5),
        ''' and 1 or 0 leaves each pixel as it is.
        ''' </summary>
        Friend Size As Integer = 3

        Friend Sub New(ByVal owner As Object)
        End Sub

        Friend Function Apply(ByVal image As Bitmap) As Bitmap
            ' The filter works on a new 24bpp copy with the same resolution and returns that copy;
            ' the image passed in is not changed.
            Dim result As New Bitmap(image.Width, image.Height, PixelFormat.Format24bppRgb)
            result.SetResolution(image.HorizontalResolution, image.VerticalResolution)
            Dim g As Graphics = Graphics.FromImage(result)
            g.DrawImage(image, 0, 0, image.Width, image.Height)
            g.Dispose()
            Dim src As New Canvas(result)
            Dim dst As New Canvas(result)
            Dim half As Integer = Size \ 2
            Dim values((2 * half + 1) * (2 * half + 1) - 1) As Byte
            For y As Integer = 0 To src.Height - 1
                For x As Integer = 0 To src.Width - 1
                    For c As Integer = 0 To 2
                        Dim n As Integer = 0
                        For j As Integer = -half To half
                            For i As Integer = -half To half
                                values(n) = src.Data(src.At(x + i, y + j, c))
                                n += 1
                            Next
                        Next
                        ' n always equals the length of values, so the median sits at n \ 2: index
                        ' 4 of 9 values for a 3 x 3 window.
                        Array.Sort(values, 0, n)
                        dst.Data(dst.At(x, y, c)) = values(n \ 2)
                    Next
                Next
            Next
            dst.Store(result)
            Return result
        End Function
    End Class

End Namespace
