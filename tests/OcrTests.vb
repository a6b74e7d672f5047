Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' OCR through ocr.exe and Debian's tesseract. The control works in the program's folder,
''' Application.StartupPath, which here is the test host's: ocr.exe, built beside the tests, is
''' put there too, as it stands beside BarDecoder.exe.
''' </summary>
Public Class OcrTests
    Implements IDisposable

    Private ReadOnly window As New Form
    Private WithEvents edit As New EditorUnderTest
    Private ReadOnly done As New ManualResetEvent(False)
    Private text As String

    Private Sub edit_OCR_Completed(ByVal Results As String) Handles edit.OCR_Completed
        text = Results
        done.Set()
    End Sub

    Public Sub New()
        File.Copy("ocr.exe", Path.Combine(Application.StartupPath, "ocr.exe"), True)
        window.ClientSize = New Size(700, 300)
        edit.Dock = DockStyle.Fill
        window.Controls.Add(edit)
        window.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        window.Dispose()
    End Sub

    Private Function Recognised() As String
        done.Reset()
        edit.OCR_Image()
        Assert.True(done.WaitOne(60000), "no OCR_Completed")
        Return text
    End Function

    <Fact>
    Public Sub ReadsThePageAndThenTheSelection()
        Dim page As Bitmap = Solid(Color.White, 640, 200)
        Using g As Graphics = Graphics.FromImage(page)
            Dim font As New Font(FontFamily.GenericSansSerif, 28)
            g.DrawString("HELLO WORLD", font, Brushes.Black, 20, 20)
            g.DrawString("SECOND LINE", font, Brushes.Black, 20, 110)
        End Using
        edit.Display(page)
        edit.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        edit.PaintOnce()
        Dim all As String = Recognised()
        Assert.Contains("HELLO WORLD", all)
        Assert.Contains("SECOND LINE", all)

        ' The selection holds the second line only.
        Dim at As New Point((edit.ClientSize.Width - 640) \ 2, (edit.ClientSize.Height - 200) \ 2)
        edit.SetSelection = True
        edit.Drag(MouseButtons.Left, New Point(at.X + 5, at.Y + 100), New Point(at.X + 630, at.Y + 190))
        Dim part As String = Recognised()
        Assert.Contains("SECOND LINE", part)
        Assert.DoesNotContain("HELLO", part)
    End Sub

End Class
