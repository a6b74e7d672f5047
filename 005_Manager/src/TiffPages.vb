Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Writes TIFF pages. Mono's GDI+ (libgdiplus) writes every TIFF uncompressed, writes no 1bpp
''' TIFF and has no Image.SaveAdd, so the pages go through Debian's FreeImage library instead,
''' with the compression asked for.
''' </summary>
Friend Module TiffPages

    Private Const FIF_BMP As Integer = 0
    Private Const FIF_TIFF As Integer = 18
    Private Const FreeImageLibrary As String = "libfreeimage.so.3"

    <DllImport(FreeImageLibrary)> Private Function FreeImage_Load(ByVal format As Integer, ByVal filename As String, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport(FreeImageLibrary)> Private Function FreeImage_Save(ByVal format As Integer, ByVal dib As IntPtr, ByVal filename As String, ByVal flags As Integer) As Boolean
    End Function
    <DllImport(FreeImageLibrary)> Private Sub FreeImage_Unload(ByVal dib As IntPtr)
    End Sub
    <DllImport(FreeImageLibrary)> Private Function FreeImage_OpenMultiBitmap(ByVal format As Integer, ByVal filename As String, ByVal createNew As Boolean, ByVal [readOnly] As Boolean, ByVal keepCacheInMemory As Boolean, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport(FreeImageLibrary)> Private Sub FreeImage_AppendPage(ByVal pages As IntPtr, ByVal dib As IntPtr)
    End Sub
    <DllImport(FreeImageLibrary)> Private Function FreeImage_CloseMultiBitmap(ByVal pages As IntPtr, ByVal flags As Integer) As Boolean
    End Function

    ''' <summary>The file holds the page alone.</summary>
    Sub Save(ByVal file As String, ByVal page As Image, ByVal compression As clsImgManager.CompressionEnum)
        Dim dib As IntPtr = Load(page)
        Dim saved As Boolean = FreeImage_Save(FIF_TIFF, dib, file, Flags(compression))
        FreeImage_Unload(dib)
        If Not saved Then Throw New IO.IOException("The TIFF file " & file & " could not be written.")
    End Sub

    ''' <summary>The page goes behind the pages the file holds.</summary>
    Sub Append(ByVal file As String, ByVal page As Image, ByVal compression As clsImgManager.CompressionEnum)
        Dim dib As IntPtr = Load(page)
        Dim pages As IntPtr = FreeImage_OpenMultiBitmap(FIF_TIFF, file, False, False, True, 0)
        FreeImage_AppendPage(pages, dib)
        Dim saved As Boolean = FreeImage_CloseMultiBitmap(pages, Flags(compression))
        FreeImage_Unload(dib)
        If Not saved Then Throw New IO.IOException("The TIFF file " & file & " could not be written.")
    End Sub

    Private Function Load(ByVal page As Image) As IntPtr
        Dim temp As String = IO.Path.GetTempFileName()
        page.Save(temp, ImageFormat.Bmp)
        Load = FreeImage_Load(FIF_BMP, temp, 0)
        IO.File.Delete(temp)
    End Function

    ' FreeImage's TIFF save flags; RLE is its PackBits run-length coding.
    Private Function Flags(ByVal compression As clsImgManager.CompressionEnum) As Integer
        Select Case compression
            Case clsImgManager.CompressionEnum.CCITT3
                Return &H1000
            Case clsImgManager.CompressionEnum.CCITT4
                Return &H2000
            Case clsImgManager.CompressionEnum.LZW
                Return &H4000
            Case clsImgManager.CompressionEnum.RLE
                Return &H100
            Case Else
                Return &H800
        End Select
    End Function

End Module
