Imports FreeImageAPI

''' <summary>
''' Tells an image file's format and reads the formats that GDI+ does not, through FreeImage.
''' </summary>
Friend Class FIManager

    ''' <summary>FreeImage's format numbers; a file of another format keeps its number.</summary>
    Friend Enum FIF
        FIF_UNKNOWN = FREE_IMAGE_FORMAT.FIF_UNKNOWN
        FIF_BMP = FREE_IMAGE_FORMAT.FIF_BMP
        FIF_JPEG = FREE_IMAGE_FORMAT.FIF_JPEG
        FIF_PNG = FREE_IMAGE_FORMAT.FIF_PNG
        FIF_TIFF = FREE_IMAGE_FORMAT.FIF_TIFF
        FIF_GIF = FREE_IMAGE_FORMAT.FIF_GIF
    End Enum

    Friend Function Get_FreeImage_Format(ByVal file As String) As FIF
        Return CType(FreeImage.GetFileType(file, 0), FIF)
    End Function

    ''' <summary>The image of the file, handed over as a PNG; Nothing when FreeImage cannot read it.</summary>
    Friend Function Bitmap_From_File(ByVal file As String) As Bitmap
        Dim dib As UInt32 = FreeImage.Load(FreeImage.GetFileType(file, 0), file, 0)
        If dib = 0 Then Return Nothing
        Dim temp As String = IO.Path.GetTempFileName()
        Dim saved As Boolean = FreeImage.Save(FREE_IMAGE_FORMAT.FIF_PNG, dib, temp, 0)
        FreeImage.Unload(dib)
        If saved Then Bitmap_From_File = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(temp)))
        IO.File.Delete(temp)
    End Function

End Class
