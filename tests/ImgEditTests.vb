Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports Annotations

Imports Manager
Imports Xunit

''' <summary>
''' A subclass of the control for the tests alone: the licence check asks about Me.GetType(), and
''' a subclass carries no LicenseProvider.
''' </summary>
Public Class EditorUnderTest
    Inherits ImgEdit.ImgEdit

    ''' <summary>Paints the control once, as its window would, so that it knows where the image stands.</summary>
    Public Sub PaintOnce()
        ' The paint goes to an offscreen bitmap of the control's own size, so it runs with no
        ' shown window; both the bitmap and its Graphics are disposed when the Using ends.
        Using b As New Bitmap(Width, Height), g As Graphics = Graphics.FromImage(b)
            OnPaint(New PaintEventArgs(g, ClientRectangle))
        End Using
    End Sub

    ''' <summary>The mouse pressed at one point of the control, moved to another and let go.</summary>
    Public Sub Drag(ByVal button As MouseButtons, ByVal from As Point, ByVal [to] As Point)
        ' A drag is this exact order of events with one button: a press at from, one move straight
        ' to the target, then a release there, so a handler that tracks the pressed button sees
        ' the whole press-to-release sequence.
        OnMouseDown(New MouseEventArgs(button, 1, from.X, from.Y, 0))
        OnMouseMove(New MouseEventArgs(button, 0, [to].X, [to].Y, 0))
        OnMouseUp(New MouseEventArgs(button, 1, [to].X, [to].Y, 0))
    End Sub

    Public Sub MoveMouse(ByVal [to] As Point)
        ' MouseButtons.None makes this a plain hover, so a handler that checks the pressed button
        ' sees no drag.
        OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, [to].X, [to].Y, 0))
    End Sub

    Public Sub DoubleClickAt(ByVal at As Point)
        ' A click count of 2 is what marks the event as a double click to the handler.
        OnMouseDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, at.X, at.Y, 0))
    End Sub

    Public Sub Press(ByVal key As Keys)
        OnKeyDown(New KeyEventArgs(key))
    End Sub
End Class

''' <summary>
''' xUnit makes a new instance of this class for each test, so edit and events start fresh every
''' time, and Dispose frees the control after the test.
''' </summary>
Public Class ImgEditTests
    Implements IDisposable

    Private ReadOnly folder As String = TempFolder()
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the control's ImageModified and
    ''' SaveMultipageProgress events.
    ''' </summary>
    Private WithEvents edit As New EditorUnderTest
    ''' <summary>
    ''' Events are kept as text in the order they arrive, and tests compare the whole array, so both
    ''' the order and the exact wording matter, e.g. "modified 0 False" or "saved 1 of 2".
    ''' </summary>
    Private events As New List(Of String)

    Private Sub edit_ImageModified(ByVal Page As Integer, ByVal IsNew As Boolean) Handles edit.ImageModified
        ' The Boolean turns into "True" or "False" when it is joined to the string.
        events.Add("modified " & Page & " " & IsNew)
    End Sub

    Private Sub edit_SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer) Handles edit.SaveMultipageProgress
        ' Value comes before Pages, so a report with Value 1 and Pages 2 reads "saved 1 of 2".
        events.Add("saved " & Value & " of " & Pages)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        edit.Dispose()
    End Sub

    ''' <summary>A 40x30 red picture with a 10x10 blue square in its upper left corner.</summary>
    Private Shared Function Marked() As Bitmap
        Dim b As Bitmap = Solid(Color.Red, 40, 30)
        Using g As Graphics = Graphics.FromImage(b)
            ' The blue square covers x and y from 0 to 9, so (3,3) is blue and (30,20) is red; the
            ' rotation test follows where this square goes.
            g.FillRectangle(Brushes.Blue, 0, 0, 10, 10)
        End Using
        Return b
    End Function

    Private Function Shown(ByVal file As String) As Bitmap
        ' The helper returns what the control shows after loading the file, not the file read back
        ' from disk.
        edit.FileName = file
        edit.Display()
        Return edit.GetDisplayedImage
    End Function

    Private Shared Sub AssertColour(ByVal expected As Color, ByVal actual As Color)
        ' Each channel may be off by at most 39, so lossy JPEG and GIF output still passes:
        ' expected red (255,0,0) accepts (220,30,10) but not (200,0,0). The Integer conversion
        ' lets a difference go negative before Math.Abs.
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) < 40 AndAlso Math.Abs(CInt(expected.G) - actual.G) < 40 AndAlso Math.Abs(CInt(expected.B) - actual.B) < 40, expected.ToString & " <> " & actual.ToString)
    End Sub

    <Fact>
    Public Sub TheControlAndTheAnnotationsAreRefusedByTheirLicences()
        ' This creates the base control, not the subclass, so the licence check applies.
        ' Record.Exception returns Nothing when nothing is thrown, which is why the result is
        ' checked for NotNull.
        Dim ex As Exception = Record.Exception(Function() New ImgEdit.ImgEdit)
        Assert.NotNull(ex)
        ' ex.ToString includes inner exceptions, so the licence name may appear anywhere in the
        ' chain of causes.
        Assert.Contains("ImgEditLicense", ex.ToString)
        ex = Record.Exception(Function() New ImgEdit.ImgAnnotations)
        Assert.NotNull(ex)
        Assert.Contains("ImgAnnotationsLicense", ex.ToString)
    End Sub

    <Fact>
    Public Sub DisplaysEachGdiFormatAndOneThatOnlyFreeImageReads()
        Dim formats() As ImageFormat = {ImageFormat.Bmp, ImageFormat.Jpeg, ImageFormat.Gif, ImageFormat.Png, ImageFormat.Tiff}
        For Each f As ImageFormat In formats
            ' For these built-in formats f.ToString gives the format's name, e.g. "Png", so each
            ' one gets its own file.
            Dim file As String = Path.Combine(folder, "marked." & f.ToString)
            Marked().Save(file, f)
            Dim b As Bitmap = Shown(file)
            Assert.Equal(New Size(40, 30), b.Size)
            AssertColour(Color.Blue, b.GetPixel(3, 3))
            AssertColour(Color.Red, b.GetPixel(30, 20))
        Next
        ' The .pcx file in the data folder holds the same marked picture, so the same size and
        ' colour checks apply to it.
        Dim pcx As Bitmap = Shown(Path.Combine("data", "red.pcx"))
        Assert.Equal(New Size(40, 30), pcx.Size)
        AssertColour(Color.Blue, pcx.GetPixel(3, 3))
        AssertColour(Color.Red, pcx.GetPixel(30, 20))
        ' Cast(Of String) lets Assert.Contains search Image_Information's lines as strings.
        Assert.Contains("Width: 40 pixels", edit.Image_Information.Cast(Of String))
    End Sub

    <Fact>
    Public Sub WalksThePagesOfAMultipageTiff()
        ' As the asserts below show, pages.tif has three pages: page 0 red, page 1 lime, page 2
        ' blue.
        Shown(Path.Combine("data", "pages.tif"))
        Assert.Equal(3, edit.Number_Pages)
        AssertColour(Color.Red, edit.GetDisplayedImage.GetPixel(5, 5))
        edit.NextPage()
        ' Two steps from page 0 reach page 2, the blue one.
        edit.NextPage()
        AssertColour(Color.Blue, edit.GetDisplayedImage.GetPixel(5, 5))
        ' NextPage on the last page stays where it is: Page is still 2.
        edit.NextPage()
        Assert.Equal(2, edit.Page)
        ' One step back from page 2 gives page 1, which is lime.
        edit.PreviousPage()
        AssertColour(Color.Lime, edit.GetDisplayedImage.GetPixel(5, 5))
        edit.Page = 0
        AssertColour(Color.Red, edit.GetDisplayedImage.GetPixel(5, 5))
        ' A page that the file does not have leaves the shown page and Page as they were.
        edit.Page = 7
        Assert.Equal(0, edit.Page)
        edit.NextPage()
        ' First NextPage moves from 0 to 1; then -1 is out of range just as 7 was, so Page stays
        ' 1.
        edit.Page = -1
        Assert.Equal(1, edit.Page)
        ' Going back from page 1 reaches page 0, the red one.
        edit.PreviousPage()
        AssertColour(Color.Red, edit.GetDisplayedImage.GetPixel(5, 5))
    End Sub

    <Fact>
    Public Sub FitsAndZooms()
        Dim file As String = Path.Combine(folder, "big.png")
        Solid(Color.Gray, 390, 190).Save(file, ImageFormat.Png)
        Shown(file)
        ' The size is set after the image is shown; the fits below depend on this client size.
        edit.Size = New Size(200, 100)
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        ' At original size the scroll width equals the image width of 390.
        Assert.Equal(390, edit.AutoScrollMinSize.Width)
        edit.MoreZoom()
        ' One zoom step multiplies by 1.5 (390 × 1.5 = 585), and LessZoom undoes it exactly here.
        Assert.Equal(585, edit.AutoScrollMinSize.Width)
        edit.LessZoom()
        Assert.Equal(390, edit.AutoScrollMinSize.Width)
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.BestFit, True)
        ' The expected best-fit scale is the smaller of 200/400 and client height/200, measured
        ' against the image plus a margin of 10 on each axis. With a client height of 100 both
        ' ratios are 0.5, giving 195.
        Assert.Equal(CInt(390 * Math.Min(200 / 400.0, edit.ClientSize.Height / 200.0)), edit.AutoScrollMinSize.Width, 1)
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.FitToWidth, True)
        ' The expected fit-to-width scale is client width over 440. With a client width of 200
        ' this gives 390 × 200 / 440 ≈ 177.
        Assert.Equal(CInt(390 * edit.ClientSize.Width / 440.0), edit.AutoScrollMinSize.Width, 1)
    End Sub

    <Fact>
    Public Sub RotatesFlipsAndMirrors()
        Dim file As String = Path.Combine(folder, "marked.png")
        Marked().Save(file, ImageFormat.Png)
        Shown(file)
        ' A 24-bit image, drawn as the window draws it before it is turned.
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.BestFit, True)
        ' Painting once first lets the control work out where the image stands before it is
        ' turned.
        edit.PaintOnce()
        edit.RotateRight()
        ' A right turn maps (x,y) to (29−y, x), so the 40x30 picture becomes 30x40 and the square
        ' moves to x 20..29, y 0..9.
        Assert.Equal(New Size(30, 40), edit.GetDisplayedImage.Size)
        AssertColour(Color.Blue, edit.GetDisplayedImage.GetPixel(26, 3))
        edit.RotateLeft()
        ' One right turn plus two left turns is one net left turn, (x,y) → (y, 39−x), which puts
        ' the square at x 0..9, y 30..39.
        edit.RotateLeft()
        AssertColour(Color.Blue, edit.GetDisplayedImage.GetPixel(3, 36))
        edit.RotateRight()
        ' After turning back to 40x30, the test expects Flip to carry the square into the opposite
        ' corner, x 30..39, y 20..29. The second Flip restores it.
        edit.Flip()
        AssertColour(Color.Blue, edit.GetDisplayedImage.GetPixel(36, 26))
        edit.Flip()
        edit.Mirror()
        ' Mirror only swaps left and right: the square moves to x 30..39 at the top, and (3,3)
        ' turning red shows it moved rather than being copied.
        AssertColour(Color.Blue, edit.GetDisplayedImage.GetPixel(36, 3))
        AssertColour(Color.Red, edit.GetDisplayedImage.GetPixel(3, 3))
    End Sub

    <Fact>
    Public Sub CropsResizesAndRemovesBorders()
        Dim page As Bitmap = Solid(Color.White, 100, 80)
        Using g As Graphics = Graphics.FromImage(page)
            ' A black 30x40 block sits at (20,10) on a white 100x80 page. The ranges below allow a
            ' pixel or two of slack on each side of the crop.
            g.FillRectangle(Brushes.Black, 20, 10, 30, 40)
        End Using
        Dim file As String = Path.Combine(folder, "page.png")
        page.Save(file, ImageFormat.Png)
        Shown(file)
        edit.AutoCropImage()
        Assert.InRange(edit.GetDisplayedImage.Width, 28, 31)
        Assert.InRange(edit.GetDisplayedImage.Height, 38, 41)
        ' A page with nothing on it has nothing to crop to.
        Dim blank As String = Path.Combine(folder, "blank.png")
        Solid(Color.White, 100, 80).Save(blank, ImageFormat.Png)
        Shown(blank)
        edit.AutoCropImage()
        ' With nothing dark on the page the size stays 100x80.
        Assert.Equal(New Size(100, 80), edit.GetDisplayedImage.Size)

        ' Reloading the file starts the resizes from the uncropped 100x80 page.
        Shown(file)
        edit.ResizeImage(0.5F)
        ' A factor of 0.5 halves both sides: 100x80 becomes 50x40.
        Assert.Equal(New Size(50, 40), edit.GetDisplayedImage.Size)
        ' Giving both sides sets the size exactly, without keeping the aspect ratio.
        edit.ResizeImage(70, 20)
        Assert.Equal(New Size(70, 20), edit.GetDisplayedImage.Size)

        ' The black frame is 6 pixels wide at left and right and 4 at top and bottom, which leaves
        ' 88x72 of white inside. The black square inside must not stop the border removal at the
        ' frame.
        Dim framed As Bitmap = Solid(Color.Black, 100, 80)
        Using g As Graphics = Graphics.FromImage(framed)
            g.FillRectangle(Brushes.White, 6, 4, 88, 72)
            g.FillRectangle(Brushes.Black, 30, 30, 10, 10)
        End Using
        file = Path.Combine(folder, "framed.png")
        framed.Save(file, ImageFormat.Png)
        Shown(file)
        edit.RemoveBorders()
        Assert.Equal(New Size(88, 72), edit.GetDisplayedImage.Size)
        ' A white corner shows the frame itself is gone.
        AssertColour(Color.White, edit.GetDisplayedImage.GetPixel(0, 0))
    End Sub

    <Fact>
    Public Sub DeskewStraightensAPage()
        Dim page As New Bitmap(900, 700)
        Using g As Graphics = Graphics.FromImage(page)
            g.Clear(Color.White)
            g.TranslateTransform(450, 350)
            g.RotateTransform(4)
            Dim code As New Bitmap(Path.Combine("data", "barcodes", "code128.png"))
            ' Integer division centres the code across the page's centre, and the whole drawing is
            ' turned 4° about (450,350).
            g.DrawImage(code, -code.Width \ 2, -60, code.Width, code.Height)
        End Using
        Dim file As String = Path.Combine(folder, "turned.png")
        page.Save(file, ImageFormat.Png)
        Shown(file)
        edit.DeskewImage()
        ' Straightened, the bars stand upright: a bar's column is dark at the top and bottom of the code.
        Dim straight As Bitmap = edit.GetDisplayedImage
        ' The turned page is read back from disk so it can be compared with the straightened one.
        Dim turned As Bitmap = New Bitmap(file)
        ' Straightening must give more than 10 extra upright columns; the message shows both
        ' counts.
        Assert.True(Upright(straight) > Upright(turned) + 10, Upright(straight) & " " & Upright(turned))
    End Sub

    ' Columns that are dark both 30 pixels above and 30 below the middle row of the page.
    Private Shared Function Upright(ByVal b As Bitmap) As Integer
        Dim n As Integer = 0
        For x As Integer = 0 To b.Width - 1
            ' A column counts only if both rows are dark. At 4° a bar shifts about 60 × tan 4° ≈ 4
            ' pixels between rows 60 apart, so many tilted bars fail the test.
            If b.GetPixel(x, 320).GetBrightness < 0.5 AndAlso b.GetPixel(x, 380).GetBrightness < 0.5 Then n += 1
        Next
        Return n
    End Function

    Private Function Filtered(ByVal apply As Action, ByVal ParamArray values() As Color) As Bitmap
        ' Each colour becomes one pixel of a single row. The 24-bit format has no alpha, so
        ' results compare exactly by ToArgb.
        Dim b As New Bitmap(values.Length, 1, PixelFormat.Format24bppRgb)
        For i As Integer = 0 To values.Length - 1
            b.SetPixel(i, 0, values(i))
        Next
        edit.Display(b)
        ' The filter runs after Display, so it acts on the image that was just shown.
        apply()
        Return edit.GetDisplayedImage
    End Function

    <Fact>
    Public Sub ExactFiltersGiveTheirRule()
        Dim c As Color = Color.FromArgb(10, 100, 200)
        ' Inverting takes each channel from 255: (10,100,200) becomes (245,155,55).
        Assert.Equal(Color.FromArgb(245, 155, 55).ToArgb, Filtered(Sub() edit.Filter_Invert(), c).GetPixel(0, 0).ToArgb)
        ' 0.299 × 10 + 0.587 × 100 + 0.114 × 200 = 84.49, which rounds to 84.
        Dim grey As Integer = CInt(Math.Round(0.299 * 10 + 0.587 * 100 + 0.114 * 200))
        Assert.Equal(Color.FromArgb(grey, grey, grey).ToArgb, Filtered(Sub() edit.Filter_GrayScale(), c).GetPixel(0, 0).ToArgb)
        Assert.Equal(Color.FromArgb(60, 150, 250).ToArgb, Filtered(Sub() edit.Filter_Brightness(50), c).GetPixel(0, 0).ToArgb)
        ' Brightness −10 takes 10 down to 0 and no lower, and 255 becomes 245.
        Assert.Equal(Color.FromArgb(0, 150, 245).ToArgb, Filtered(Sub() edit.Filter_Brightness(-10), Color.FromArgb(10, 160, 255)).GetPixel(0, 0).ToArgb)
        ' Per-channel offsets: 10+20 = 30, 100−10 = 90, and 200+100 = 300, which is clamped to
        ' 255.
        Assert.Equal(Color.FromArgb(30, 90, 255).ToArgb, Filtered(Sub() edit.Filter_Color(20, -10, 100), c).GetPixel(0, 0).ToArgb)
    End Sub

    <Fact>
    Public Sub ToneFiltersMoveValuesTheWayTheirNameSays()
        Dim dark As Color = Color.FromArgb(100, 100, 100)
        Dim light As Color = Color.FromArgb(200, 200, 200)
        ' Positive contrast pushes the two greys apart; the negative value below pulls them toward
        ' each other.
        Dim b As Bitmap = Filtered(Sub() edit.Filter_Contrast(50), dark, light)
        Assert.True(b.GetPixel(0, 0).R < 100 AndAlso b.GetPixel(1, 0).R > 200)
        b = Filtered(Sub() edit.Filter_Contrast(-50), dark, light)
        Assert.True(b.GetPixel(0, 0).R > 100 AndAlso b.GetPixel(1, 0).R < 200)
        b = Filtered(Sub() edit.Filter_Gama(2, 2, 2), dark)
        ' Gamma 2 is expected to raise to the power 1/2: 255 × √(100/255) ≈ 159.7, which rounds to
        ' 160.
        Assert.Equal(CInt(Math.Round(255 * (100 / 255.0) ^ 0.5)), CInt(b.GetPixel(0, 0).R))
    End Sub

    ''' <summary>A 30x30 picture: black left half, white right half, one white speck in the black.</summary>
    Private Function Edge(ByVal apply As Action) As Bitmap
        Dim b As Bitmap = Solid(Color.White, 30, 30)
        Using g As Graphics = Graphics.FromImage(b)
            ' Columns 0..14 are black and 15..29 are white, so the edge lies between x = 14 and x
            ' = 15.
            g.FillRectangle(Brushes.Black, 0, 0, 15, 30)
        End Using
        ' The single white speck at (5,5) is what the median filter has to remove.
        b.SetPixel(5, 5, Color.White)
        edit.Display(b)
        apply()
        Return edit.GetDisplayedImage
    End Function

    <Fact>
    Public Sub NeighbourhoodFiltersSoftenSharpenAndFindEdges()
        ' Smoothing greys the edge; sharpening keeps it hard; the median takes the speck away.
        For Each soften As Action In New Action() {Sub() edit.Filter_Smooth(), Sub() edit.Filter_GaussianBlur()}
            Dim b As Bitmap = Edge(soften)
            ' The edge pixel must turn grey somewhere between 20 and 235, while (2,20), far from
            ' the edge, stays exactly black.
            Assert.InRange(CInt(b.GetPixel(14, 20).R), 20, 235)
            Assert.Equal(0, CInt(b.GetPixel(2, 20).R))
        Next
        For Each harden As Action In New Action() {Sub() edit.Filter_Sharpen(), Sub() edit.Filter_MeanRemoval()}
            Dim b As Bitmap = Edge(harden)
            ' Sharpening keeps both sides of the edge at their exact extremes, 0 and 255.
            Assert.Equal(0, CInt(b.GetPixel(14, 20).R))
            Assert.Equal(255, CInt(b.GetPixel(15, 20).R))
        Next
        Assert.Equal(0, CInt(Edge(Sub() edit.Filter_Median(4)).GetPixel(5, 5).R))

        ' Edge finders: black where the picture is even, light on the edge.
        For Each find As Action In New Action() {Sub() edit.Filter_EdgeKirsh(50), Sub() edit.Filter_EdgePrewitt(50), Sub() edit.Filter_EdgeSobell(50),
                                                 Sub() edit.Filter_EdgeHomogenity(50), Sub() edit.Filter_EdgeDifference(50)}
            Dim b As Bitmap = Edge(find)
            ' Even areas on both sides go to 0. The edge may light up on either neighbouring
            ' column, so either one passing is enough.
            Assert.Equal(0, CInt(b.GetPixel(25, 20).R))
            Assert.Equal(0, CInt(b.GetPixel(2, 20).R))
            Assert.True(b.GetPixel(15, 20).R > 100 OrElse b.GetPixel(14, 20).R > 100)
        Next
        Dim enhanced As Bitmap = Edge(Sub() edit.Filter_EdgeEnhance(50))
        ' Edge enhancement brightens the dark side of the edge to full white but leaves even black
        ' alone.
        Assert.Equal(255, CInt(enhanced.GetPixel(14, 20).R))
        Assert.Equal(0, CInt(enhanced.GetPixel(2, 20).R))

        ' Embossing and gradients: middle grey where the picture is even.
        For Each relief As Action In New Action() {Sub() edit.Filter_EmbossLaplacian(), Sub() edit.Filter_EdgeDetectQuick(), Sub() edit.Filter_EdgeHorizontal()}
            ' Where the picture is even these filters give a middle value of 127.
            Assert.Equal(127, CInt(Edge(relief).GetPixel(25, 20).R))
        Next
        Dim vertical As Bitmap = Edge(Sub() edit.Filter_EdgeVertical())
        Assert.Equal(127, CInt(vertical.GetPixel(25, 20).R))
        ' The vertical gradient lights the first white column to full 255.
        Assert.Equal(255, CInt(vertical.GetPixel(15, 20).R))
    End Sub

    <Fact>
    Public Sub DisplacementFiltersMovePixelsOnly()
        Dim rings As Bitmap = Solid(Color.White, 60, 60)
        Using g As Graphics = Graphics.FromImage(rings)
            ' Rings of radius 5, 15 and 25 around (30,30), drawn with a 3-pixel pen, give every
            ' filter detail to move.
            For r As Integer = 5 To 30 Step 10
                g.DrawEllipse(New Pen(Color.Black, 3), 30 - r, 30 - r, 2 * r, 2 * r)
            Next
            g.FillRectangle(Brushes.Red, 0, 0, 20, 20)
        End Using
        Dim filters As New Dictionary(Of String, Action) From {
            {"jitter", Sub() edit.Filter_RandomJitter()}, {"swirl", Sub() edit.Filter_Swirl(True)},
            {"sphere", Sub() edit.Filter_Sphere()}, {"timewarp", Sub() edit.Filter_TimeWrap()},
            {"moire", Sub() edit.Filter_Moire()}, {"water", Sub() edit.Filter_Water()},
            {"pixelate", Sub() edit.Filter_Pixelate(True)}}
        For Each f As KeyValuePair(Of String, Action) In filters
            ' A fresh clone each time keeps rings unchanged as the reference for the comparison.
            edit.Display(CType(rings.Clone, Bitmap))
            f.Value.Invoke()
            Dim b As Bitmap = edit.GetDisplayedImage
            Dim changed As Integer = 0
            For y As Integer = 0 To 59
                For x As Integer = 0 To 59
                    If b.GetPixel(x, y).ToArgb <> rings.GetPixel(x, y).ToArgb Then changed += 1
                Next
            Next
            ' At least 51 of the 3600 pixels must change.
            Assert.True(changed > 50, f.Key & " changed " & changed)
        Next
        ' Pixelate makes blocks of 15 with a black grid between them; the block from (15, 15)
        ' keeps the red of its first pixel.
        Dim blocks As Bitmap = edit.GetDisplayedImage
        ' (15,7) lies on the grid line at column 15, which is black.
        Assert.Equal(Color.Black.ToArgb, blocks.GetPixel(15, 7).ToArgb)
        Assert.Equal(Color.Red.ToArgb, blocks.GetPixel(16, 16).ToArgb)
        Assert.Equal(blocks.GetPixel(16, 16).ToArgb, blocks.GetPixel(29, 29).ToArgb)
    End Sub

    <Fact>
    Public Sub UndoAndRedoStepThroughTheStoredImages()
        ' Showing a bitmap with Display raises no event; only the invert records "modified 0
        ' False".
        Dim b As Bitmap = Filtered(Sub() edit.Filter_Invert(), Color.FromArgb(10, 100, 200))
        Assert.Equal(245, CInt(b.GetPixel(0, 0).R))
        Assert.Equal(New String() {"modified 0 False"}, events.ToArray)
        edit.Undo()
        Assert.Equal(10, CInt(edit.GetDisplayedImage.GetPixel(0, 0).R))
        edit.Redo()
        Assert.Equal(245, CInt(edit.GetDisplayedImage.GetPixel(0, 0).R))
        ' After an undo, each later edit is undone to the one before it.
        edit.Undo()
        edit.Filter_Invert()
        edit.Filter_Invert()
        edit.Undo()
        Assert.Equal(245, CInt(edit.GetDisplayedImage.GetPixel(0, 0).R))
    End Sub

    <Fact>
    Public Sub TheHistoryKeepsItsBoundAndTellsWhatCanBeUndoneOrRedone()
        Dim history As New ImgEdit.UndoRedo With {.MaxValues = 5}
        For i As Integer = 1 To 5
            history.Store(0, Solid(Color.Red, 2, 2))
        Next
        Assert.True(history.CanUndo)
        Assert.False(history.CanRedo)
        For i As Integer = 1 To 3
            ' After five stores, three undos still leave room to undo, and the fourth reaches the
            ' first image.
            history.Undo()
        Next
        Assert.True(history.CanUndo)
        Assert.True(history.CanRedo)
        history.Undo()
        Assert.False(history.CanUndo)
        For i As Integer = 1 To 4
            ' Four redos come back to the newest image, so there is nothing left to redo.
            history.Redo()
        Next
        Assert.True(history.CanUndo)
        Assert.False(history.CanRedo)
        ' A full history stays at its bound when an undone step is stored again.
        history.Undo()
        history.Store(0, Solid(Color.Red, 2, 2))
        history.Store(0, Solid(Color.Red, 2, 2))
        ' arrImages is read through the type, so it is shared; after an undo and two more stores
        ' it still holds exactly 5.
        Assert.Equal(5, ImgEdit.UndoRedo.arrImages.Count)
    End Sub

    <Fact>
    Public Sub SavesEachFormatAndEveryPageWithItsSideFiles()
        Dim file As String = Path.Combine(folder, "marked.png")
        Marked().Save(file, ImageFormat.Png)
        ' Every value of OutputFormat is saved in turn, and its name is used as the file
        ' extension.
        For Each f As ImgEdit.ImgEdit.OutputFormat In [Enum].GetValues(GetType(ImgEdit.ImgEdit.OutputFormat))
            Shown(file)
            Dim saved As String = Path.Combine(folder, "saved." & f.ToString)
            edit.SaveImageAs(saved, f, ImgEdit.ImgEdit.CompressionEnum.LZW, False, 90)
            Dim back As New Bitmap(saved)
            Assert.Equal(New Size(40, 30), back.Size)
            AssertColour(Color.Blue, back.GetPixel(3, 3))
        Next

        Dim multipage As String = Path.Combine(folder, "pages.tif")
        ' Working on a copy keeps the data file unchanged.
        IO.File.Copy(Path.Combine("data", "pages.tif"), multipage)
        Shown(multipage)
        Dim note As New GraphicObjectCollection
        note.Add(New HideGraphic(New Point(1, 2), New Size(3, 4), Me))
        ' Annotations are kept per page index; this note belongs to page 1.
        clsImgManager.arrAnnotations(1) = note
        edit.NextPage()
        ' Inverting page 1 turns lime (0,255,0) into magenta (255,0,255).
        edit.Filter_Invert()
        Dim all As String = Path.Combine(folder, "all.tif")
        events.Clear()
        edit.SaveImageAs(all, ImgEdit.ImgEdit.OutputFormat.TIF, ImgEdit.ImgEdit.CompressionEnum.LZW)
        ' Progress arrives three times with Pages 2 and Value 0, 1 and 2, and then one "modified 0
        ' True" event.
        Assert.Equal(New String() {"saved 0 of 2", "saved 1 of 2", "saved 2 of 2", "modified 0 True"}, events.ToArray)
        ' Page 1's note is written beside the file with the suffix .an1.
        Assert.True(IO.File.Exists(all & ".an1"))
        Assert.Equal(3, edit.Number_Pages)
        ' After saving, the control shows the new file.
        Assert.Equal(all, edit.FileName)
        edit.Page = 1
        AssertColour(Color.Magenta, edit.GetDisplayedImage.GetPixel(3, 3))
        Assert.Equal(New Point(1, 2), CType(clsImgManager.arrAnnotations(1), GraphicObjectCollection)(0).GetPosition)

        Dim one As String = Path.Combine(folder, "one.png")
        ' The final True saves only the shown page, page 1, as one frame.
        edit.SaveImageAs(one, ImgEdit.ImgEdit.OutputFormat.PNG, ImgEdit.ImgEdit.CompressionEnum.None, True)
        Dim page As New Bitmap(one)
        Assert.Equal(1, page.GetFrameCount(FrameDimension.Page))
        AssertColour(Color.Magenta, page.GetPixel(3, 3))
    End Sub

    ''' <summary>The colours of the file's pages, as letters: R red, G lime, B blue.</summary>
    Private Function PageColours(ByVal file As String) As String
        Shown(file)
        Dim letters As String = ""
        For i As Integer = 0 To edit.Number_Pages - 1
            edit.Page = i
            Dim c As Color = edit.GetDisplayedImage.GetPixel(3, 3)
            ' Red is checked first, then green, so magenta would also count as R.
            letters &= If(c.R > 128, "R", If(c.G > 128, "G", "B"))
        Next
        Return letters
    End Function

    <Fact>
    Public Sub EditsThePagesOfAMultipageFile()
        Dim file As String = Path.Combine(folder, "pages.tif")
        Dim other As String = Path.Combine(folder, "other.tif")
        IO.File.Copy(Path.Combine("data", "pages.tif"), file)
        IO.File.Copy(Path.Combine("data", "pages.tif"), other)
        Shown(file)
        ' Going by the result RGBB, this adds page 2 (blue) of the other file at the end.
        edit.AppendPage(other, 2, 2)
        ' The history of the pages shown before is gone: there is nothing to undo or redo.
        edit.Undo()
        edit.Redo()
        Assert.Equal(4, edit.GetPageCount(file))
        Assert.Equal(4, clsImgManager.arrAnnotations.Count)
        Assert.Equal("RGBB", PageColours(file))
        ' Page 1's annotation moves with it when one page is put before it.
        Dim note As New GraphicObjectCollection
        note.Add(New HideGraphic(New Point(1, 2), New Size(3, 4), Me))
        clsImgManager.arrAnnotations(1) = note
        ' Inserting one red page before page 1 shifts the note to index 2, so it is saved as .an2.
        edit.InsertPage(other, 0, 0, 1)
        Assert.True(IO.File.Exists(file & ".an2"))
        Assert.Equal("RRGBB", PageColours(file))
        ' Pages 1..2 of the other file (G, B) go in at index 1: R + GB + RGBB gives RGBRGBB.
        edit.InsertPage(other, 1, 2, 1)
        Assert.Equal("RGBRGBB", PageColours(file))
        ' Deleting page 0 leaves GBRGBB.
        edit.DeletePage(0)
        Assert.Equal(6, edit.Number_Pages)
        ' Page 6 does not exist among the six pages 0..5, so nothing changes.
        edit.Page = 6
        Assert.Equal("GBRGBB", PageColours(file))
        ' The red page at index 2 moves to the front: GBRGBB becomes RGBGBB.
        edit.MovePage(2, 0)
        Assert.Equal("RGBGBB", PageColours(file))
    End Sub

    <Fact>
    Public Sub ExportsToPdfInItsThreeForms()
        Dim file As String = Path.Combine(folder, "pages.tif")
        IO.File.Copy(Path.Combine("data", "pages.tif"), file)
        Shown(file)
        edit.NextPage()
        edit.Filter_Invert()
        Dim whole As String = Path.Combine(folder, "whole.pdf")
        ' True writes one PDF holding all pages, including the unsaved edit.
        edit.Export_To_PDF(whole, True, False)
        Assert.Equal(3, PdfSharp.Pdf.IO.PdfReader.Open(whole, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount)
        ' The edited page is kept, not read again from the file.
        edit.Page = 0
        edit.Page = 1
        AssertColour(Color.Magenta, edit.GetDisplayedImage.GetPixel(3, 3))

        Dim perPage As String = Path.Combine(folder, "pdf")
        Directory.CreateDirectory(perPage)
        ' False writes one PDF per page into the folder; the path therefore ends with a separator.
        edit.Export_To_PDF(perPage & Path.DirectorySeparatorChar, False, False)
        Dim files() As String = Directory.GetFiles(perPage, "*.pdf")
        Assert.Equal(3, files.Length)
        For Each f As String In files
            Assert.Equal(1, PdfSharp.Pdf.IO.PdfReader.Open(f, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount)
        Next
        edit.Page = 0
        edit.Page = 1
        AssertColour(Color.Magenta, edit.GetDisplayedImage.GetPixel(3, 3))

        Dim selected As String = Path.Combine(folder, "selected.pdf")
        ' The extra True exports only the shown page.
        edit.Export_To_PDF(selected, True, False, True)
        Assert.Equal(1, PdfSharp.Pdf.IO.PdfReader.Open(selected, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount)
    End Sub

End Class
