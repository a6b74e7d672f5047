Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Annotations
Imports Manager
Imports Xunit

Public Class ManagerTests

    Private ReadOnly folder As String = TempFolder()
    ''' <summary>
    ''' The manager is built with the test object as its caller; the refusal test shows the
    ''' constructor checks the caller's assembly.
    ''' </summary>
    Private WithEvents manager As New clsImgManager(Me)
    Private progress As New List(Of String)

    Private Sub manager_SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer) Handles manager.SaveMultipageProgress
        progress.Add(Pages & "," & Value)
    End Sub

    ''' <summary>
    ''' arrManagment and arrAnnotations are shared and outlive each test, so each new instance
    ''' empties them first.
    ''' </summary>
    Public Sub New()
        clsImgManager.arrManagment.Clear()
        clsImgManager.arrAnnotations.Clear()
    End Sub

    Private Function Loaded(ByVal file As String) As Bitmap
        ' Reading the bytes into memory first keeps GDI+ from holding the file locked while the
        ' bitmap lives.
        Return New Bitmap(New MemoryStream(IO.File.ReadAllBytes(file)))
    End Function

    <Fact>
    Public Sub SavesEachFormatWithItsMimeType()
        Dim cases As New Dictionary(Of clsImgManager.OutputFormatEnum, String) From {
            {clsImgManager.OutputFormatEnum.BMP, "image/bmp"}, {clsImgManager.OutputFormatEnum.TIF, "image/tiff"},
            {clsImgManager.OutputFormatEnum.JPG, "image/jpeg"}, {clsImgManager.OutputFormatEnum.GIF, "image/gif"},
            {clsImgManager.OutputFormatEnum.PNG, "image/x-png"}}
        For Each c As KeyValuePair(Of clsImgManager.OutputFormatEnum, String) In cases
            Dim file As String = Path.Combine(folder, "page." & c.Key.ToString)
            manager.SaveImageFile(file, Solid(Color.Red), c.Key, clsImgManager.CompressionEnum.LZW, 90)
            Dim back As Bitmap = Loaded(file)
            ' The manager's default property returns the MIME type; PNG is reported as
            ' "image/x-png".
            Assert.Equal(c.Value, manager(back))
            Assert.Equal(1, manager.GetPagesCount(back))
            Assert.False(manager.IsMultipage(back))
            Dim px As Color = back.GetPixel(10, 10)
            Assert.True(px.R > 200 AndAlso px.G < 50 AndAlso px.B < 50, c.Key.ToString & " " & px.ToString)
        Next
    End Sub

    <Fact>
    Public Sub TiffCompressionsKeepOrBinarizeThePixels()
        Dim page As Bitmap = Solid(Color.White)
        Using g As Graphics = Graphics.FromImage(page)
            g.FillRectangle(Brushes.DarkBlue, 0, 0, 32, 48)
        End Using
        ' The TIFF Compression tag (259) that each choice writes; RLE is PackBits.
        Dim tags As New Dictionary(Of clsImgManager.CompressionEnum, Integer) From {
            {clsImgManager.CompressionEnum.None, 1}, {clsImgManager.CompressionEnum.LZW, 5},
            {clsImgManager.CompressionEnum.CCITT3, 3}, {clsImgManager.CompressionEnum.CCITT4, 4},
            {clsImgManager.CompressionEnum.RLE, 32773}}
        For Each c As KeyValuePair(Of clsImgManager.CompressionEnum, Integer) In tags
            Dim file As String = Path.Combine(folder, c.Key.ToString & ".tif")
            manager.SaveImageFile(file, page, clsImgManager.OutputFormatEnum.TIF, c.Key)
            Dim back As Bitmap = Loaded(file)
            Assert.Equal(c.Value, BitConverter.ToUInt16(back.GetPropertyItem(259).Value, 0))
            ' CCITT3, CCITT4 and RLE give two-tone pixels, so dark blue comes back black, while
            ' None and LZW keep it exact.
            Dim bitonal As Boolean = c.Value <> 1 And c.Value <> 5
            Assert.Equal(If(bitonal, Color.Black.ToArgb, Color.DarkBlue.ToArgb), back.GetPixel(5, 5).ToArgb)
            Assert.Equal(Color.White.ToArgb, back.GetPixel(50, 5).ToArgb)
        Next
    End Sub

    <Fact>
    Public Sub MultipageTiffTakesTheEditedPagesAndReportsProgress()
        Dim source As New Bitmap(Path.Combine("data", "pages.tif"))
        ' One slot per page: Nothing keeps the source page, and a bitmap replaces it, so page 1
        ' becomes yellow.
        clsImgManager.arrManagment.AddRange(New Object() {Nothing, Solid(Color.Yellow), Nothing})
        Dim file As String = Path.Combine(folder, "out.tif")
        manager.SaveImageFile(file, source, clsImgManager.OutputFormatEnum.TIF, clsImgManager.CompressionEnum.LZW)

        Assert.Equal(New String() {"2,0", "2,1", "2,2"}, progress.ToArray)
        ' After the save, the replaced slot is empty again.
        Assert.Null(clsImgManager.arrManagment(1))
        Dim back As Bitmap = Loaded(file)
        Assert.True(manager.IsMultipage(back))
        Assert.Equal(3, manager.GetPagesCount(back))
        Assert.Equal("image/tiff", manager.GetMimeType(back))
        Dim expected() As Color = {Color.Red, Color.Yellow, Color.Blue}
        For i As Integer = 0 To 2
            Assert.Equal(expected(i).ToArgb, manager.GetSpecificPage(back, i).GetPixel(3, 3).ToArgb)
        Next
    End Sub

    <Fact>
    Public Sub GetImageNumberGivesTheNextFreeName()
        Assert.Equal("", manager.GetImageNumber(Path.Combine(folder, "missing")))
        ' A missing folder gives "", and an empty folder starts at IMG000000.
        Assert.Equal("IMG000000", manager.GetImageNumber(folder))
        For i As Integer = 1 To 30
            File.WriteAllText(Path.Combine(folder, "IMG" & i.ToString("000000") & ".tif"), "")
        Next
        ' With IMG000001 to IMG000030 present, the next free name is IMG000031.
        Assert.Equal("IMG000031", manager.GetImageNumber(folder))
    End Sub

    <Fact>
    Public Sub AnnotationSideFilesAreWrittenReadAndDeleted()
        Dim notes As New GraphicObjectCollection
        notes.Add(New HideGraphic(New Point(4, 5), New Size(6, 7), Me))
        ' Nothing and an empty collection write no side file, so only pages 0 and 3 get .an0 and
        ' .an3.
        clsImgManager.arrAnnotations.AddRange(New Object() {notes, Nothing, New GraphicObjectCollection, notes})
        Dim file As String = Path.Combine(folder, "scan.png")
        manager.SaveImageFile(file, Solid(Color.Red), clsImgManager.OutputFormatEnum.PNG, clsImgManager.CompressionEnum.None)

        Assert.True(IO.File.Exists(file & ".an0"))
        Assert.False(IO.File.Exists(file & ".an1"))
        Assert.False(IO.File.Exists(file & ".an2"))
        Using s As New FileStream(file & ".an3", FileMode.Open)
            Dim back As GraphicObjectCollection = CType(New BinaryFormatter().Deserialize(s), GraphicObjectCollection)
            Assert.Equal(New Rectangle(4, 5, 6, 7), New Rectangle(back(0).GetPosition, back(0).GetSize))
        End Using

        ' Deleting the annotations removes the side files but keeps the image file.
        manager.Delete_Annotations(file)
        Assert.False(IO.File.Exists(file & ".an0"))
        Assert.False(IO.File.Exists(file & ".an3"))
        Assert.True(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub RefusesACallerSignedWithAnotherKey()
        ' FactAttribute comes from the xUnit assembly, which is signed with a different key.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New clsImgManager(New FactAttribute))
        Assert.Equal("Error recognizing assembly. Unrecognized assembly.", ex.Message)
        Assert.Throws(Of Exception)(Function() New clsImgManager(Nothing))
        ' An object from the framework is no component of the suite.
        Assert.Throws(Of Exception)(Function() New clsImgManager(New Bitmap(1, 1)))
    End Sub

End Class
