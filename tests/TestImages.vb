Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Pictures the tests start from, made here so that no test depends on another.
''' </summary>
Friend Module TestImages

    Function TempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "bardecoder-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function Solid(ByVal c As Color, Optional ByVal width As Integer = 64, Optional ByVal height As Integer = 48) As Bitmap
        Dim b As New Bitmap(width, height, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(c)
        End Using
        Return b
    End Function

End Module
