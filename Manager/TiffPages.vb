Imports System.Drawing
Imports System.Drawing.Imaging
Imports FreeImageAPI

''' <summary>
''' Writes TIFF pages. Mono's GDI+ (libgdiplus) writes every TIFF uncompressed, writes no 1bpp
''' TIFF and has no Image.SaveAdd, so the pages go through FreeImage instead, with the
''' compression asked for.
''' </summary>
Friend Module TiffPages

    ''' <summary>The file holds the page alone.</summary>
    Sub Save(ByVal file As String, ByVal page As Image, ByVal compression As clsImgManager.CompressionEnum)
        Dim dib As UInt32 = Load(page)
        Dim saved As Boolean = FreeImage.Save(FREE_IMAGE_FORMAT.FIF_TIFF, dib, file, Flags(compression))
        FreeImage.Unload(dib)
        If Not saved Then Throw New IO.IOException("The TIFF file " & file & " could not be written.")
    End Sub

    ''' <summary>The page goes behind the pages the file holds.</summary>
    Sub Append(ByVal file As String, ByVal page As Image, ByVal compression As clsImgManager.CompressionEnum)
        Dim dib As UInt32 = Load(page)
        Dim pages As UInt32 = FreeImage.OpenMultiBitmap(FREE_IMAGE_FORMAT.FIF_TIFF, file, False, False, True, 0)
        FreeImage.AppendPage(pages, dib)
        Dim saved As Boolean = FreeImage.CloseMultiBitmap(pages, Flags(compression))
        FreeImage.Unload(dib)
        If Not saved Then Throw New IO.IOException("The TIFF file " & file & " could not be written.")
    End Sub

    Private Function Load(ByVal page As Image) As UInt32
        Dim temp As String = IO.Path.GetTempFileName()
        page.Save(temp, ImageFormat.Bmp)
        Load = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_BMP, temp, 0)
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
