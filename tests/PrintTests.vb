Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Annotations
Imports Manager
Imports Xunit

''' <summary>
''' Printing to Debian's cups-pdf, the default queue "PDF", which writes each job as a PDF file
''' under ~/PDF; .ci/run starts cupsd. The print dialog is confirmed as a user would, by its OK
''' button.
''' </summary>
Public Class PrintTests
    Implements IDisposable

    Private ReadOnly output As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
    Private ReadOnly edit As New EditorUnderTest

    Private Sub confirm_Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.Modal AndAlso f.AcceptButton IsNot Nothing Then CType(f.AcceptButton, Button).PerformClick()
        Next
    End Sub

    Public Sub New()
        Directory.CreateDirectory(output)
        Dim file As String = Path.Combine(TempFolder(), "pages.tif")
        IO.File.Copy(Path.Combine("data", "pages.tif"), file)
        edit.FileName = file
        edit.Display()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        edit.Dispose()
    End Sub

    ''' <summary>The pages of the PDF file that the printer writes for the job that print starts.</summary>
    Private Function PrintedPages(ByVal print As Action) As Integer
        For Each old As String In Directory.GetFiles(output, "*.pdf")
            IO.File.Delete(old)
        Next
        ' Printed on a thread of its own, so that a print that never ends fails the test; the
        ' dialog's timer ticks on the thread that shows it.
        Dim printing As New Threading.Thread(
            Sub()
                Using confirm As New Timer With {.Interval = 300}
                    AddHandler confirm.Tick, AddressOf confirm_Tick
                    confirm.Start()
                    print()
                End Using
            End Sub)
        printing.Start()
        If Not printing.Join(60000) Then
            printing.Abort()
            Throw New TimeoutException("Printing did not end")
        End If
        Dim deadline As Date = Now.AddSeconds(60)
        Do While Now < deadline
            Dim files() As String = Directory.GetFiles(output, "*.pdf")
            If files.Length = 1 Then
                Threading.Thread.Sleep(1000)
                Try
                    Return PdfSharp.Pdf.IO.PdfReader.Open(files(0), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount
                Catch ex As Exception
                    ' Still being written.
                End Try
            End If
            Threading.Thread.Sleep(500)
        Loop
        Throw New TimeoutException("The printer wrote no PDF file under " & output)
    End Function

    ''' <summary>The colour at (x, y) of the first picture in the PDF file that the printer wrote.</summary>
    Private Function PrintedColour(ByVal x As Integer, ByVal y As Integer) As Color
        Dim file As String = Directory.GetFiles(output, "*.pdf")(0)
        Dim doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(file, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        Dim picture As PdfSharp.Pdf.PdfDictionary = doc.Internals.GetAllObjects.OfType(Of PdfSharp.Pdf.PdfDictionary).First(Function(d) d.Elements.GetName("/Subtype") = "/Image")
        Dim rgb() As Byte = picture.Stream.UnfilteredValue
        Dim i As Integer = (y * picture.Elements.GetInteger("/Width") + x) * 3
        Return Color.FromArgb(rgb(i), rgb(i + 1), rgb(i + 2))
    End Function

    <Fact>
    Public Sub PrintsEveryPageOrTheSelectedOneWithOrWithoutAnnotations()
        Dim note As New GraphicObjectCollection
        note.Add(New HideGraphic(New Point(2, 2), New Size(20, 20), Me))
        clsImgManager.arrAnnotations(0) = note
        Assert.Equal(3, PrintedPages(Sub() edit.Print(False)))
        Assert.Equal(3, PrintedPages(Sub() edit.Print(True)))
        edit.Page = 2
        Assert.Equal(1, PrintedPages(Sub() edit.PrintSelectedPage(False)))
        ' The blue page 2 is printed with its own annotation, whose edge stands at x = 30, and
        ' without page 0's, whose edge stands at x = 2.
        Dim own As New GraphicObjectCollection
        own.Add(New HideGraphic(New Point(30, 2), New Size(20, 20), Me))
        clsImgManager.arrAnnotations(2) = own
        Assert.Equal(1, PrintedPages(Sub() edit.PrintSelectedPage(True)))
        Assert.Equal(Color.Black.ToArgb, PrintedColour(30, 12).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PrintedColour(2, 12).ToArgb)
        ' A page that cannot be drawn, here for a note without a font, ends the job.
        Dim broken As New GraphicObjectCollection
        broken.Add(New TextGraphic(New Point(2, 2), "no font", Nothing, Color.Black, Me))
        clsImgManager.arrAnnotations(1) = broken
        Assert.Equal(2, PrintedPages(Sub() edit.Print(True)))
    End Sub

End Class
