Imports System
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.VisualBasic

''' <summary>
''' Shared helpers for MIME types and multipage images. The frame helpers always use the image's
''' first frame dimension.
''' </summary>
Friend Class clsImgManager

    Public Shared arrManagment As New ArrayList

    Private Const MIME_JPEG As String = "image/jpeg"
    Private Const MIME_PJPEG As String = "image/pjpeg"
    Private Const MIME_GIF As String = "image/gif"
    Private Const MIME_BMP As String = "image/bmp"
    Private Const MIME_TIFF As String = "image/tiff"
    ''' <summary>
    ''' PNG is listed as "image/x-png", so ImageFormatFromMimeType throws for "image/png".
    ''' </summary>
    Private Const MIME_PNG As String = "image/x-png"

    Public Shared ScannerOutputDirectory As String = ""

    Public Shared RegVisible As Boolean = False
    Public Shared RegCode As String = "Error"

    ''' <summary>
    ''' "image/pjpeg" maps to JPEG one way only, because MimeTypeFromImageFormat never returns it.
    ''' </summary>
    Public Shared supportedMimeTypes As String() = New String() {MIME_GIF, _
                                           MIME_JPEG, MIME_PJPEG, MIME_TIFF, MIME_PNG, _
                                           MIME_BMP}

    Public Enum OutputFormatEnum
        BMP
        TIF
        JPG
        GIF
        PNG
    End Enum
    Public Enum CompressionEnum
        None
        CCITT3
        CCITT4
        LZW
        JPG
    End Enum

    Public Shared OriginalBitmap As Bitmap
    Public Shared DisplayedBitmap As Bitmap

    Public Shared arrImageDirectory As ArrayList

    Private ImageMask As String = "000000"

    Public Event SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer)

    ''' <summary>
    ''' Returns mime-type for the image.
    ''' </summary>
    ''' <param name="bmImage">Current Bitmap object.</param>
    ''' <returns>Mime-type as string.</returns>
    Default Public ReadOnly Property GetMimeType(ByVal bmImage As Bitmap) As String
        Get
            ' Unlisted formats, including the MemoryBmp format of bitmaps built in memory, come
            ' back as BMP.
            Dim reVal As String = ""
            reVal = MimeTypeFromImageFormat(bmImage.RawFormat)
            Return reVal
        End Get
    End Property

    ''' <summary>
    ''' Returns True if image contains more then one pages.
    ''' </summary>
    ''' <param name="bmImage">Current Bitmap object.</param>
    ''' <returns>True if image contains more then one pages.</returns>
    Public ReadOnly Property [IsMultipage](ByVal bmImage As Bitmap) As Boolean
        Get
            Dim intCnt As Integer = 1
            intCnt = GetPagesCount(bmImage)
            ' Any count other than 1, including 0, counts as multipage.
            If intCnt = 1 Then Return False Else Return True
        End Get
    End Property

    ''' <summary>
    ''' Return specific page from Multipage image.
    ''' </summary>
    ''' <param name="Imagem">Multipage Image</param>
    ''' <param name="PageNumber">Page Number to retreive</param>
    ''' <returns>Bitmap Page</returns>
    Public Function GetSpecificPage(ByVal Imagem As Image, ByVal PageNumber As Integer) As Bitmap

        ' PageNumber is zero-based. The page is saved as BMP into this stream and reloaded as a
        ' separate bitmap, and GDI+ needs the stream for that bitmap's lifetime, so it is not
        ' closed.
        Dim t As New MemoryStream
        Dim frameDimension As FrameDimension

        'get the frame dimension of the image of the file.
        Dim frameGuid As Guid = Imagem.FrameDimensionsList(0)
        frameDimension = New FrameDimension(frameGuid)

        'select the active frame to be displayed.
        Imagem.SelectActiveFrame(frameDimension, PageNumber)
        ' SelectActiveFrame leaves Imagem positioned on this page.
        Imagem.Save(t, System.Drawing.Imaging.ImageFormat.Bmp)

        Dim bm As Bitmap = Bitmap.FromStream(t)
        t.Flush()
        t = Nothing
        Return bm
    End Function

    ''' <summary>
    '''Returns number of pages contained in Multipage image.
    ''' </summary>
    Public Function GetPagesCount(ByVal Imagem As Image) As Integer
        ' A single-frame image returns 1.
        Dim frameDimension As FrameDimension
        Dim frameGuid As Guid
        Dim intCount As Integer = 0

        'get the frame dimension of the image of the file.
        frameGuid = Imagem.FrameDimensionsList(0)
        frameDimension = New FrameDimension(frameGuid)

        'Gets the total number of frames in the .tiff file.
        intCount = Imagem.GetFrameCount(frameDimension)

        Return intCount
    End Function

    ''' <summary>
    ''' Returns ImageFormat object for the MIME type.
    ''' </summary>
    ''' <param name="mimeType">MIME type</param>
    ''' <returns>ImageFormat object</returns>
    Private Shared Function ImageFormatFromMimeType(ByVal mimeType As String) As ImageFormat

        ' Any string other than these throws ArgumentException.
        Select Case mimeType
            Case MIME_JPEG, MIME_PJPEG
                Return ImageFormat.Jpeg
            Case MIME_GIF
                Return ImageFormat.Gif
            Case MIME_BMP
                Return ImageFormat.Bmp
            Case MIME_TIFF
                Return ImageFormat.Tiff
            Case MIME_PNG
                Return ImageFormat.Png
            Case Else
                Throw New ArgumentException("Unsupported MIME type '" + mimeType + "'", "mimeType")
        End Select
    End Function

    ''' <summary>
    ''' Returns mime type from image format.
    ''' </summary>
    ''' <param name="format">Current ImageFormat object.</param>
    ''' <returns>MIME type as string</returns>
    Private Shared Function MimeTypeFromImageFormat(ByVal format As ImageFormat) As String
        ' ImageFormat.Equals compares the format Guid, not the object.
        If format.Equals(ImageFormat.Jpeg) Then
            Return MIME_JPEG
        ElseIf format.Equals(ImageFormat.Gif) Then
            Return MIME_GIF
        ElseIf format.Equals(ImageFormat.Bmp) Then
            Return MIME_BMP
        ElseIf format.Equals(ImageFormat.Tiff) Then
            Return MIME_TIFF
        ElseIf format.Equals(ImageFormat.Png) Then
            Return MIME_PNG
        Else
            Return MIME_BMP
        End If
    End Function

End Class
