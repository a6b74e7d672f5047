Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports Annotations
Imports Manager
Imports Xunit
Imports Annotation_Type = ImgEdit.ImgAnnotations.Annotation_Type

''' <summary>
''' A subclass of the annotation settings for the tests alone, which its licence check does not
''' ask about.
''' </summary>
Public Class AnnotationsUnderTest
    Inherits ImgEdit.ImgAnnotations
End Class

''' <summary>
''' The mouse through the control: a 100x80 image shown at its size in a 200x150 control stands at
''' (50, 35), so image point (x, y) is control point (x + 50, y + 35).
''' </summary>
Public Class MouseTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance, so TempFolder gives each one a fresh GUID-named folder
    ''' under the temp path, and files saved by one test never meet another's.
    ''' </summary>
    Private ReadOnly folder As String = TempFolder()
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause below receives the editor's
    ''' Annotations_EditStatus event.
    ''' </summary>
    Private WithEvents edit As New EditorUnderTest
    Private edited As New List(Of String)

    Private Sub edit_Annotations_EditStatus(ByVal AnnotationType As Annotation_Type, ByVal Annotation As GraphicObject) Handles edit.Annotations_EditStatus
        ' Records each event as "type:class", for example "Hide:HideGraphic", so that a test can
        ' compare the whole sequence of events with one array.
        edited.Add(AnnotationType.ToString & ":" & Annotation.GetType.Name)
    End Sub

    ''' <summary>
    ''' The page is black on x 0 to 49 and white on x 50 to 99, so a test can tell which half a
    ''' pixel lies on; OriginalSize keeps one image pixel per control pixel, which the At mapping
    ''' relies on.
    ''' </summary>
    Public Sub New()
        edit.Size = New Size(200, 150)
        Dim page As Bitmap = Solid(Color.Black, 100, 80)
        Using g As Graphics = Graphics.FromImage(page)
            g.FillRectangle(Brushes.White, 50, 0, 50, 80)
        End Using
        Dim file As String = Path.Combine(folder, "page.png")
        page.Save(file, ImageFormat.Png)
        edit.FileName = file
        edit.Display()
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        edit.PaintOnce()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' a_init is shared across instances, and tests set it to 2 before adding annotations;
        ' putting it back to 0 gives the next test the value under which a drag adds no
        ' annotation, which the first check of EachAnnotationIsAddedByADragWithTheSettings relies
        ' on.
        ImgEdit.ImgEdit.a_init = 0
        edit.Dispose()
    End Sub

    Private Shared Function At(ByVal x As Integer, ByVal y As Integer) As Point
        ' For example, At(10, 10) gives the control point (60, 45).
        Return New Point(x + 50, y + 35)
    End Function

    <Fact>
    Public Sub SelectionIsClearedOrCroppedTo()
        edit.SetSelection = True
        edit.Drag(MouseButtons.Left, At(10, 10), At(29, 19))
        ' Both corners of the drag turn white and the pixels just past them stay black, so the
        ' cleared area runs from (10, 10) to (29, 19) inclusive, all on the black half.
        edit.ClearSelection()
        Dim b As Bitmap = edit.GetDisplayedImage
        Assert.Equal(Color.White.ToArgb, b.GetPixel(10, 10).ToArgb)
        Assert.Equal(Color.White.ToArgb, b.GetPixel(29, 19).ToArgb)
        Assert.Equal(Color.Black.ToArgb, b.GetPixel(31, 10).ToArgb)
        Assert.Equal(Color.Black.ToArgb, b.GetPixel(10, 21).ToArgb)

        edit.SetSelection = True
        edit.SetCropSelection = True
        ' The drag runs backwards, from bottom right to top left; the crop still spans both
        ' corners inclusively, 60 - 40 + 1 = 21 by 50 - 40 + 1 = 11, with its top left (image
        ' point 40, 40) black and its bottom right (60, 50) white.
        edit.Drag(MouseButtons.Left, At(60, 50), At(40, 40))
        Assert.Equal(New Size(21, 11), edit.GetDisplayedImage.Size)
        Assert.Equal(Color.Black.ToArgb, edit.GetDisplayedImage.GetPixel(0, 0).ToArgb)
        Assert.Equal(Color.White.ToArgb, edit.GetDisplayedImage.GetPixel(20, 10).ToArgb)
    End Sub

    <Fact>
    Public Sub TheGlassMagnifiesWhatIsUnderTheMouse()
        ' A picture whose colours tell where they stand: red is twice x, green twice y.
        Dim coordinates As New Bitmap(100, 80, PixelFormat.Format24bppRgb)
        For x As Integer = 0 To 99
            For y As Integer = 0 To 79
                ' Values reach at most 2 * 99 = 198, within a channel's 255, so halving a channel
                ' gives the coordinate back.
                coordinates.SetPixel(x, y, Color.FromArgb(2 * x, 2 * y, 0))
            Next
        Next
        edit.Display(coordinates)
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        edit.PaintOnce()
        edit.EnabledGlass = True
        edit.OpenGlass()
        ' Single fails the test unless opening the glass added exactly one glass form to the
        ' editor's controls.
        Dim glass As Manager.frmGlass = edit.Controls.OfType(Of Manager.frmGlass).Single
        ' At its starting zoom and magnified three times, the point under the mouse stands at the
        ' glass's centre, within about ten pixels of the glass.
        edit.MoveMouse(At(50, 40))
        For Each zoom As Integer In {1, 3}
            ' The tolerance, 12 / zoom, narrows from 12 pixels at zoom 1 to 4 at zoom 3.
            glass.Controls.OfType(Of NumericUpDown).Single.Value = zoom
            Dim centre As Color = CType(glass.pic.Image, Bitmap).GetPixel(glass.pic.Width \ 2, glass.pic.Height \ 2)
            Assert.InRange(centre.R / 2, 50 - 12 / zoom, 50 + 12 / zoom)
            Assert.InRange(centre.G / 2, 40 - 12 / zoom, 40 + 12 / zoom)
        Next
        ' Closing must both dispose the glass form and switch EnabledGlass off.
        edit.CloseGlass()
        Assert.True(glass.IsDisposed)
        Assert.False(edit.EnabledGlass)
    End Sub

    <Fact>
    Public Sub EachAnnotationIsAddedByADragWithTheSettings()
        Dim picture As String = Path.Combine(folder, "picture.png")
        Solid(Color.Green, 8, 8).Save(picture, ImageFormat.Png)
        Dim settings As New AnnotationsUnderTest
        settings.Ann_LineColor = Color.Red
        settings.Ann_FillColor = Color.Yellow
        settings.Ann_NoteText = "Hello"
        settings.Ann_StampText = "PAID"
        settings.Ann_ImageFilename = picture

        edit.Add_Annotation(Annotation_Type.Highlight)
        edit.Drag(MouseButtons.Left, At(10, 10), At(50, 40))
        ' With a_init at 0, as Dispose leaves it, the drag adds nothing.
        Assert.Equal(0, edit.drawingObjects.Count)

        ImgEdit.ImgEdit.a_init = 2
        Dim kinds As New Dictionary(Of Annotation_Type, Type) From {
            {Annotation_Type.Note, GetType(TextGraphic)}, {Annotation_Type.Stamp, GetType(StampGraphic)},
            {Annotation_Type.Line, GetType(LineGraphic)}, {Annotation_Type.Arrow, GetType(ArrowGraphic)},
            {Annotation_Type.Highlight, GetType(HighlightGraphic)}, {Annotation_Type.Hide, GetType(HideGraphic)},
            {Annotation_Type.Elipse, GetType(EllipseGraphic)}, {Annotation_Type.Image, GetType(EmbeddedImageGraphic)}}
        For Each k As KeyValuePair(Of Annotation_Type, Type) In kinds
            edit.Add_Annotation(k.Key)
            edit.Drag(MouseButtons.Left, At(10, 10), At(50, 40))
            Dim added As GraphicObject = edit.drawingObjects(edit.drawingObjects.Count - 1)
            Assert.IsType(k.Value, added)
            ' Positions are in image points, so a drag starting at control point (60, 45) gives
            ' (10, 10).
            Assert.Equal(New Point(10, 10), added.GetPosition)
        Next
        Assert.Equal(kinds.Count, edit.drawingObjects.Count)
        Assert.Equal("Hello", CType(edit.drawingObjects(0), TextGraphic).Text)
        Assert.Equal("PAID", CType(edit.drawingObjects(1), StampGraphic).Text)
        Assert.Equal(New Point(50, 40), CType(edit.drawingObjects(2), LineGraphic).GetEndPosition)
        Dim highlight As HighlightGraphic = CType(edit.drawingObjects(4), HighlightGraphic)
        ' The drag from (10, 10) to (50, 40) spans 50 - 10 = 40 by 40 - 10 = 30.
        Assert.Equal(New Size(40, 30), highlight.GetSize)
        Assert.Equal(Color.Red.ToArgb, highlight.LineColor.ToArgb)
        Assert.Equal(Color.Yellow.ToArgb, highlight.FillColor.ToArgb)
        Assert.Equal(Color.Green.ToArgb, CType(CType(edit.drawingObjects(7), EmbeddedImageGraphic).Image, Bitmap).GetPixel(1, 1).ToArgb)
    End Sub

    ''' <summary>
    ''' Adds a hide from image point (10, 10) to (30, 20), on the black half, and returns it as the
    ''' last drawing object.
    ''' </summary>
    Private Function AddHide() As GraphicObject
        ImgEdit.ImgEdit.a_init = 2
        edit.Add_Annotation(Annotation_Type.Hide)
        edit.Drag(MouseButtons.Left, At(10, 10), At(30, 20))
        Return edit.drawingObjects(edit.drawingObjects.Count - 1)
    End Function

    <Fact>
    Public Sub AnnotationsAreSelectedMovedTurnedAndDeleted()
        ImgEdit.ImgEdit.a_init = 2
        edit.Add_Annotation(Annotation_Type.Hide)
        ' This first hide lies from (60, 50) to (80, 70) on the white half, clear of the one that
        ' AddHide puts at (10, 10).
        edit.Drag(MouseButtons.Left, At(60, 50), At(80, 70))
        Dim hide As GraphicObject = AddHide()
        edit.Edit_Annotations()
        ' In edit mode, double-clicking inside the second hide raises exactly one EditStatus
        ' event.
        edit.DoubleClickAt(At(15, 15))
        Assert.Equal(New String() {"Hide:HideGraphic"}, edited.ToArray)

        ' Dragging the selected hide by (30, 10) moves its corner from (10, 10) to (40, 20); it
        ' stays at index 1 of page 0's collection, after the first hide.
        edit.Drag(MouseButtons.Left, At(15, 15), At(45, 25))
        Assert.Equal(New Point(40, 20), hide.GetPosition)
        Assert.Same(hide, CType(clsImgManager.arrAnnotations(0), GraphicObjectCollection)(1))

        ' Turned about its corner (40, 20), from the right of it to below it: 90 degrees.
        edit.Drag(MouseButtons.Right, At(50, 20), At(40, 30))
        Assert.Equal(90.0F, hide.Rotation)

        ' A box round both selects the top one; Delete removes it, and burning leaves its place,
        ' x 30 to 40 of the black half, as it was.
        edit.Drag(MouseButtons.Left, At(60, 60), At(61, 61))
        ' After the turn, the moved hide covers x 30 to 40 and y 20 to 40; the box from (2, 2) to
        ' (95, 75) encloses it and the first hide.
        edit.Drag(MouseButtons.Left, At(2, 2), At(95, 75))
        edit.Press(Keys.Delete)
        Assert.Equal(1, edit.drawingObjects.Count)
        edit.Burn_Annotations()
        Dim burned As Bitmap = edit.GetDisplayedImage
        ' Columns 32 to 49 must be black in every row: the deleted hide leaves nothing there on
        ' burning, and the hide that remains lies on the white half.
        For x As Integer = 32 To 49
            For y As Integer = 0 To 79
                Assert.Equal(Color.Black.ToArgb, burned.GetPixel(x, y).ToArgb)
            Next
        Next
    End Sub

    <Fact>
    Public Sub AnnotationsAreBurnedSavedLoadedAndTurnedWithTheImage()
        AddHide()
        edit.Burn_Annotations()
        Assert.Equal(0, edit.drawingObjects.Count)
        ' Burning puts the hide into the pixels and empties drawingObjects, so the pixel at (20,
        ' 15), inside the hide, is no longer the page's black.
        Assert.NotEqual(Color.Black.ToArgb, edit.GetDisplayedImage.GetPixel(20, 15).ToArgb)

        Dim hide As GraphicObject = AddHide()
        ' A text and a picture come back too, with the font, colour and bitmap that they hold.
        edit.drawingObjects.Add(New TextGraphic(New Point(5, 5), "Note", New Font(FontFamily.GenericSansSerif, 9), Color.Red, Me))
        edit.drawingObjects.Add(New EmbeddedImageGraphic(New Point(5, 5), Solid(Color.Green), Me))
        Dim saved As String = Path.Combine(folder, "saved.png")
        ' The annotations are written beside the image, in a file named after it with ".an0"
        ' appended.
        edit.SaveImageAs(saved, ImgEdit.ImgEdit.OutputFormat.PNG, ImgEdit.ImgEdit.CompressionEnum.None)
        Assert.True(IO.File.Exists(saved & ".an0"))
        edit.FileName = saved
        ' Displaying the saved file reads that file back, so the hide and the two objects added
        ' after it return in that order.
        edit.Display()
        Assert.Equal(3, edit.drawingObjects.Count)
        Assert.Equal(Color.Red, CType(edit.drawingObjects(1), TextGraphic).Color)
        Assert.Equal(New Point(10, 10), edit.drawingObjects(0).GetPosition)

        edit.RotateRight()
        ' Turning the 100 by 80 image right makes it 80 wide; the hide's corner (10, 10) goes to
        ' (80 - 10, 10) = (70, 10), and the hide turns with it by 90 degrees.
        Assert.Equal(New Point(80 - 10, 10), edit.drawingObjects(0).GetPosition)
        Assert.Equal(90.0F, edit.drawingObjects(0).Rotation)
    End Sub

End Class
