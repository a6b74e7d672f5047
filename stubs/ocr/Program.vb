' Stand-in for the OCR engine that ImgEdit's OCR_Image runs as "ocr.exe <image> <base>" in its
' folder, expecting the text in <base>.txt. It hands the work to Debian's tesseract-ocr, which
' takes the same two arguments and writes <base>.txt.
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ocr <image> <base of the text file>")
            Return 2
        End If
        Dim start As New ProcessStartInfo("tesseract", """" & args(0) & """ """ & args(1) & """")
        start.UseShellExecute = False
        Using tesseract As Process = Process.Start(start)
            tesseract.WaitForExit()
            Return tesseract.ExitCode
        End Using
    End Function

End Module
