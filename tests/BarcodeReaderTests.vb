Imports System.Drawing
Imports System.IO
Imports ImgBarDecoder
Imports ImgBarDecoder.BarcodeReader
Imports Xunit

''' <summary>
''' The barcodes under data/barcodes were made by zint, an independent generator, with the texts
''' below; a test lays them on a white page as a scanner would give it. The reader keeps the check
''' characters that zint adds to Code 11 (52) and the EAN and UPC check digits, and drops Code
''' 93's two check characters and Codabar's start and stop letters.
''' </summary>
Public Class BarcodeReaderTests

    ''' <summary>
    ''' Each Scan_Result adds "type:text" to results, and each Scan_Finished adds one to finished.
    ''' The tests expect one Scan_Finished for each ReadBarcodes call.
    ''' </summary>
    Private WithEvents reader As New BarcodeReader
    Private results As New List(Of String)
    Private finished As Integer

    Private Sub reader_Scan_Result(ByVal BarcodeType As String, ByVal Result As String) Handles reader.Scan_Result
        results.Add(BarcodeType & ":" & Result)
    End Sub

    Private Sub reader_Scan_Finished(ByVal Sucess As Boolean) Handles reader.Scan_Finished
        finished += 1
    End Sub

    ''' <summary>
    ''' Each row gives a file under data/barcodes, the symbology to ask for, and the text the reader
    ''' must report for it.
    ''' </summary>
    Public Shared ReadOnly Property Symbols() As IEnumerable(Of Object())
        Get
            Return New Object()() {
                New Object() {"code11.png", Barcode_Type.Code11, "123-4552"},
                New Object() {"code39.png", Barcode_Type.Code39, "BAR39"},
                New Object() {"code93.png", Barcode_Type.Code93, "CODE93"},
                New Object() {"code93x.png", Barcode_Type.Code93, "CODE93X"},
                New Object() {"code128.png", Barcode_Type.Code128, "Code128"},
                New Object() {"ean8.png", Barcode_Type.EAN8, "96385074"},
                New Object() {"ean13.png", Barcode_Type.EAN13, "5901234123457"},
                New Object() {"upca.png", Barcode_Type.UPCA, "036000291452"},
                New Object() {"i2of5.png", Barcode_Type.Interleaved2of5, "12345678"},
                New Object() {"codabar.png", Barcode_Type.Codabar, "40+56"}}
        End Get
    End Property

    ''' <summary>A white page with each barcode on it, one under the other, turned by angle degrees.</summary>
    Private Shared Function Page(ByVal angle As Single, ByVal ParamArray files() As String) As Bitmap
        ' The origin moves to the page's centre before the turn, so the barcodes turn about (450,
        ' 350). Unturned, the first barcode starts 50 pixels from the top, centred across the
        ' page, and each next one starts 60 pixels below the one before. With no files, the page
        ' stays blank.
        Dim result As New Bitmap(900, 700)
        Using g As Graphics = Graphics.FromImage(result)
            g.Clear(Color.White)
            g.TranslateTransform(450, 350)
            g.RotateTransform(angle)
            Dim y As Integer = -300
            For Each file As String In files
                Dim code As New Bitmap(Path.Combine("data", "barcodes", file))
                g.DrawImage(code, -code.Width \ 2, y, code.Width, code.Height)
                y += code.Height + 60
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Relies on the events being raised while ReadBarcodes runs, so results is complete when
    ''' ReadBarcodes returns.
    ''' </summary>
    Private Function Read(ByVal image As Bitmap, ByVal type As Barcode_Type, ByVal direction As ScanDirection) As String()
        results.Clear()
        reader.BarcodeType = type
        reader.BarcodeDirection = direction
        reader.ReadBarcodes(image)
        Return results.ToArray
    End Function

    <Theory, MemberData(NameOf(Symbols))>
    Public Sub ReadsEachSymbologyByItsTypeAndByAuto(ByVal file As String, ByVal type As Barcode_Type, ByVal text As String)
        Dim image As Bitmap = Page(0, file)
        ' Asked for its own type, the reader must give exactly this one result. Under Auto the
        ' right result only has to be among the results. Two reads make finished 2.
        Assert.Equal(New String() {type.ToString & ":" & text}, Read(image, type, ScanDirection.LeftToRight))
        Assert.Contains(type.ToString & ":" & text, Read(image, Barcode_Type.Auto, ScanDirection.LeftToRight))
        Assert.Equal(2, finished)
    End Sub

    <Fact>
    Public Sub ReadsATurnedBarcodeInItsDirectionAndWithAll()
        ' The page is turned clockwise on screen, so at 90 degrees the bars are read from top to
        ' bottom and at 270 from bottom to top.
        Dim turns As New Dictionary(Of ScanDirection, Single) From {
            {ScanDirection.LeftToRight, 0}, {ScanDirection.TopToBottom, 90},
            {ScanDirection.RightToLeft, 180}, {ScanDirection.BottomToTop, 270}}
        For Each t As KeyValuePair(Of ScanDirection, Single) In turns
            Dim image As Bitmap = Page(t.Value, "code39.png")
            Assert.Equal(New String() {"Code39:BAR39"}, Read(image, Barcode_Type.Code39, t.Key))
            ' ScanDirection.All must still report the barcode only once, not once for each
            ' direction tried.
            Assert.Equal(New String() {"Code39:BAR39"}, Read(image, Barcode_Type.Code39, ScanDirection.All))
            ' A turned barcode must not be found by the left-to-right scan alone, including the
            ' one turned by 180 degrees.
            If t.Value <> 0 Then Assert.Empty(Read(image, Barcode_Type.Code39, ScanDirection.LeftToRight))
        Next
    End Sub

    <Fact>
    Public Sub ACodeNearTheRightEdgeBehindAMarkIsRead()
        ' A line left of the code, and a quiet zone of 24 pixels, narrower than 25, up to the edge.
        Dim code As New Bitmap(Path.Combine("data", "barcodes", "code93.png"))
        ' The barcode starts at x 60, 47 white pixels after the 3-pixel bar at x 10, and ends 24
        ' pixels from the right edge.
        Dim image As New Bitmap(60 + code.Width + 24, 400)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Black, 10, 0, 3, 400)
            g.DrawImage(code, 60, 80, code.Width, code.Height)
        End Using
        Assert.Equal(New String() {"Code93:CODE93"}, Read(image, Barcode_Type.Code93, ScanDirection.LeftToRight))
    End Sub

    <Fact>
    Public Sub StopOnFirstResultGivesOneHitOfTwo()
        ' Two barcodes on one page give two results under Auto. With StopOnFirstResult only the
        ' first is reported, and each read still finishes exactly once.
        Dim image As Bitmap = Page(0, "code39.png", "code128.png")
        Assert.Equal(2, Read(image, Barcode_Type.Auto, ScanDirection.LeftToRight).Length)
        reader.StopOnFirstResult = True
        Assert.Equal(1, Read(image, Barcode_Type.Auto, ScanDirection.LeftToRight).Length)
        Assert.Equal(2, finished)
    End Sub

    <Fact>
    Public Sub DeskewStraightensATurnedBarcode()
        ' The measured angle, between -5 and -3, has the opposite sign of the 4 degrees given to
        ' RotateTransform. Deskew.Start is given a one-bit copy of the page.
        Dim image As Bitmap = Page(4, "code128.png")
        reader.Deskew = True
        Assert.Equal(New String() {"Code128:Code128"}, Read(image, Barcode_Type.Code128, ScanDirection.LeftToRight))
        Dim angle As Double = New Deskew().Start(Interop.Unmanaged.CopyTo1bb(image))
        Assert.InRange(angle, -5.0, -3.0)
    End Sub

    <Fact>
    Public Sub APageWithoutBarcodeOnlyFinishes()
        ' Text without any barcode, scanned in all directions under Auto, must give no result and
        ' exactly one Scan_Finished.
        Dim image As Bitmap = Page(0)
        Using g As Graphics = Graphics.FromImage(image)
            g.DrawString("No barcode here", New Font(FontFamily.GenericSansSerif, 30), Brushes.Black, 50, 50)
        End Using
        Assert.Empty(Read(image, Barcode_Type.Auto, ScanDirection.All))
        Assert.Equal(1, finished)
    End Sub

End Class
