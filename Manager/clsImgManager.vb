' Loads pages from single- and multipage images and saves a bitmap as TIFF, JPEG, GIF, BMP or PNG,
' writing the page annotations beside each saved file. SaveImageFile is the entry point: it clones
' the bitmap and dispatches by OutputFormatEnum to one private writer, and every writer ends by
' calling Save_Annotations. Shared lists carry state between callers: arrManagment holds edited
' pages by index, which the multipage TIFF writer uses in place of source frames and then clears,
' and arrAnnotations holds one annotation collection per page. The constructor throws unless both
' the assembly of its argument and the calling assembly carry this assembly's public key token.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Interop


''' <summary>
''' The lists, bitmaps and directory fields are Shared, so every instance reads and writes the same
''' page edits and annotations; only ImageMask belongs to each instance.
''' </summary>
Public Class clsImgManager

#Region " MimeType constants "

    Private Const MIME_JPEG As String = "image/jpeg"
    Private Const MIME_PJPEG As String = "image/pjpeg"
    Private Const MIME_GIF As String = "image/gif"
    Private Const MIME_BMP As String = "image/bmp"
    Private Const MIME_TIFF As String = "image/tiff"
    Private Const MIME_PNG As String = "image/x-png"

#End Region

#Region "Type "

    ''' <summary>
    ''' None and LZW keep each page's pixel format when saving TIFF; with any of the other four, the
    ''' TIFF writers first turn every page that is not 1 bpp into a bitonal one.
    ''' </summary>
    Public Enum CompressionEnum
        None = 0
        CCITT3 = 1
        CCITT4 = 2
        LZW = 3
        RLE = 4
        JPG = 5
    End Enum

    ''' <summary>
    ''' Picks the writer in SaveImageFile; only TIF makes use of the compression argument.
    ''' </summary>
    Public Enum OutputFormatEnum
        BMP = 0
        TIF = 1
        JPG = 2
        GIF = 3
        PNG = 4

    End Enum

    Public Shared OriginalBitmap As Bitmap
    Public Shared DisplayedBitmap As Bitmap

    ''' <summary>
    ''' Edited pages, indexed by zero-based page number; SaveMultipageTiffFile reads entry i for
    ''' page i and sets it to Nothing afterwards, so the list needs at least as many entries as the
    ''' image has pages.
    ''' </summary>
    Public Shared arrManagment As New ArrayList

    Public Shared arrImageDirectory As ArrayList

    ''' <summary>
    ''' One collection per page; Save_Annotations writes entry x to a file ending in .an followed by
    ''' x, but only when the entry is not Nothing and holds at least one item.
    ''' </summary>
    Public Shared arrAnnotations As New ArrayList

    ''' <summary>
    ''' Paths written by the latest Save_Annotations, cleared at its start; Delete_Annotations
    ''' removes exactly these.
    ''' </summary>
    Public Shared arrAnnotations_Filename As New ArrayList

    ''' <summary>
    ''' Number returned by GetImageNumber when the directory has no IMG files yet.
    ''' </summary>
    Dim ImageMask As String = "000000"
    Public Shared ScannerOutputDirectory As String = ""

    Private Shared supportedMimeTypes As String() = {MIME_GIF, MIME_JPEG, MIME_PJPEG, MIME_TIFF, MIME_PNG, MIME_BMP}

#End Region

#Region " Start "

    Public Event SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer)


    <System.Security.Permissions.StrongNameIdentityPermission(System.Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000" & _
"010001009d6b63880a5a794e1dbd07c5abe84701be96132954" & _
"b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300b" & _
"d7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0" & _
"d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dc" & _
"d2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da6" & _
"6e08ded75256b7")> _
    Public Sub New(ByVal f As Object)

        ' Two assemblies are checked: the one that defines f's type and the nearest caller outside
        ' this assembly. The Throw on a mismatch sits inside the Try, so it is caught and
        ' rewrapped, and a failed check surfaces as "Error recognizing assembly. Unrecognized
        ' assembly.".
        Try

            Dim al As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(f.GetType)
            ' The code that calls, the first frame of the stack outside this assembly, is checked as f is.
            Dim caller As System.Reflection.Assembly = New StackTrace().GetFrames().Select(Function(s) s.GetMethod.DeclaringType.Assembly).First(Function(a) a IsNot GetType(clsImgManager).Assembly)
            If CheckAssembly(al) = False OrElse CheckAssembly(caller) = False Then Throw New Exception("Unrecognized assembly.")

        Catch ex As Exception
            Throw New Exception("Error recognizing assembly. " & ex.Message)
        End Try


    End Sub

    Private Function CheckAssembly(ByVal compAssembly As Reflection.Assembly) As Boolean

        Try
            Dim ff_ As String = compAssembly.FullName
            Dim accA As String = System.Reflection.Assembly.GetCallingAssembly.FullName
            Dim idx_ As Integer = accA.LastIndexOf("PublicKeyToken")
            Dim idx__ As Integer = ff_.LastIndexOf("PublicKeyToken")
            ' Thirty-one characters are "PublicKeyToken=" (15) plus the token's 16 hex digits. An
            ' unsigned assembly's name ends in "PublicKeyToken=null", too short for 31 characters,
            ' so Substring throws and the Catch returns False; a name without the key gives -1
            ' from LastIndexOf and throws too.
            Dim part1 As String = accA.Substring(idx_, 31)
            Dim part2 As String = ff_.Substring(idx__, 31)

            ' GetCallingAssembly names this assembly, whose constructor calls CheckAssembly: the
            ' component must carry the same token.
            Return part1.Equals(part2)
        Catch
            Return False
        End Try


    End Function



#End Region

#Region " Properties "

    ''' <summary>
    ''' As the Default property it is read as manager(bitmap); formats other than the five known
    ''' ones come back as the BMP type.
    ''' </summary>
    Default Public ReadOnly Property GetMimeType(ByVal bmImage As Bitmap) As String

        Get

            Return MimeTypeFromImageFormat(bmImage.RawFormat)

        End Get

    End Property

    Public ReadOnly Property IsMultipage(ByVal bmImage As Bitmap) As Boolean

        Get

            Dim pagesCount As Integer = GetPagesCount(bmImage)
            ' Any count other than 1 counts as multipage, 0 included.
            If pagesCount = 1 Then Return False Else Return True


        End Get

    End Property

#End Region

#Region " Supports images Save\Load methods "

    ''' <summary>
    ''' PageNumber is zero-based and leaves Imagem with that frame active. The frame is encoded as
    ''' BMP into memory and decoded again, giving a standalone one-frame bitmap that no longer
    ''' follows the source's frame selection.
    ''' </summary>
    Public Function GetSpecificPage(ByVal Imagem As Image, ByVal PageNumber As Integer) As Bitmap

        Dim MStream As New System.IO.MemoryStream
        Dim c_FrameDimension As System.Drawing.Imaging.FrameDimension
        Dim C_guid As System.Guid = Imagem.FrameDimensionsList(0)
        c_FrameDimension = New System.Drawing.Imaging.FrameDimension(C_guid)
        Imagem.SelectActiveFrame(c_FrameDimension, PageNumber)
        Imagem.Save(MStream, System.Drawing.Imaging.ImageFormat.Bmp)
        Dim page As System.Drawing.Image = System.Drawing.Image.FromStream(MStream)
        ' Under Mono the page read back from BMP has no resolution: it takes the source's, or the
        ' 96 dpi that a bitmap has on Windows.
        If page.HorizontalResolution = 0 Then CType(page, Bitmap).SetResolution(If(Imagem.HorizontalResolution > 0, Imagem.HorizontalResolution, 96), If(Imagem.VerticalResolution > 0, Imagem.VerticalResolution, 96))

        MStream.Flush()
        ' The stream is dropped, not closed: an image made by Image.FromStream needs its stream
        ' open for as long as the image lives.
        MStream = Nothing

        Return page


    End Function

    Public Function GetPagesCount(ByVal Imagem As Image) As Integer

        ' Counts frames along the first dimension GDI+ reports, which is pages for TIFF and time
        ' for an animated GIF; a plain still image gives 1.
        Dim C_guid As System.Guid = Imagem.FrameDimensionsList(0)
        Dim c_FrameDimension As New System.Drawing.Imaging.FrameDimension(C_guid)
        Return Imagem.GetFrameCount(c_FrameDimension)

    End Function

    Public Function SaveImageFile(ByVal FileName As String, ByVal bmImage As Bitmap, ByVal CurrentFormat As OutputFormatEnum, ByVal Compression As CompressionEnum, Optional ByVal JPGQuality As Integer = 100, Optional ByVal s_Page As Integer = -1) As Boolean


        ' An empty name returns False and writes nothing.
        If FileName = "" Then Exit Function

        ' The writers work on a clone that is disposed at the end, so the caller's bitmap keeps
        ' its own active frame and stays usable.
        Dim FImage As Bitmap = CType(bmImage.Clone, Bitmap)

        'Check file format and Save File
        If CurrentFormat = OutputFormatEnum.TIF Then
            ' A one-frame image goes to the single-page writer; anything else is written page by
            ' page, taking edited pages from arrManagment.
            Dim TifCount As Integer = GetPagesCount(FImage)
            If TifCount = 1 Then
                SaveSinglePageTiffFile(FileName, FImage, Compression, s_Page)
            Else
                SaveMultipageTiffFile(FileName, FImage, TifCount, Compression)
            End If
        End If
        If CurrentFormat = OutputFormatEnum.JPG Then
            SaveJPGImageFile(FileName, FImage, JPGQuality)
        End If
        If CurrentFormat = OutputFormatEnum.GIF Then
            SaveGIFImageFile(FileName, FImage)
        End If

        If CurrentFormat = OutputFormatEnum.BMP Then
            SaveBMPImageFile(FileName, FImage)
        End If

        If CurrentFormat = OutputFormatEnum.PNG Then
            SavePNGImageFile(FileName, FImage)
        End If
        FImage.Dispose()

        ' True once the image is written in one of the five formats; a failed save throws.
        Return [Enum].IsDefined(GetType(OutputFormatEnum), CurrentFormat)
    End Function

    Private Function SaveMultipageTiffFile(ByVal Filename As String, ByVal bmpImage As Bitmap, ByVal N_Pages As Integer, ByVal Compression As CompressionEnum) As Boolean


        Dim frame As Integer = 0
        Dim page As System.Drawing.Image = Nothing
        Dim firstPage As System.Drawing.Image = Nothing

        For frame = 0 To N_Pages - 1

            ' A stored edit for this index replaces the source frame; otherwise the frame is
            ' selected and copied into a new Bitmap so that it no longer depends on the source's
            ' active frame.
            If arrManagment.Item(frame) Is Nothing Then

                bmpImage.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, frame)
                page = New Bitmap(bmpImage)
            Else
                page = CType(arrManagment.Item(frame).clone, Image)
            End If

            ' convert to bitonal
            If Compression <> CompressionEnum.LZW And Compression <> CompressionEnum.None Then
                If page.PixelFormat <> System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                    Dim colour As System.Drawing.Image = page
                    page = Unmanaged.CopyTo1bb(colour)
                    colour.Dispose()
                End If
            End If



            ' save the page
            If frame = 0 Then

                ' set-up for a multiframe tiff.
                firstPage = page
                ' The save of the first page writes the file. Each later page is appended to
                ' it by TiffPages.Append: Mono's GDI+ has no SaveAdd.
                TiffPages.Save(Filename, firstPage, Compression)

            Else

                ' add to a multiframe tiff.
                TiffPages.Append(Filename, page, Compression)
                page.Dispose()

            End If

            ' Clearing the slot stops this edit from being reused by a later save.
            arrManagment.Item(frame) = Nothing

            ' Called once per page, and each call rewrites the same annotation files from
            ' arrAnnotations.
            Save_Annotations(Filename)

            ' For a 3-page image the events are (2,0), (2,1) and (2,2), so the last one has Value
            ' equal to Pages.
            RaiseEvent SaveMultipageProgress(N_Pages - 1, frame)


        Next


        'Dispose images to delete from HDD

        If Not (page Is Nothing) Then
            page.Dispose()
            page = Nothing
        End If

        ' firstPage stays undisposed through the whole loop and is released only here.
        If Not (firstPage Is Nothing) Then
            firstPage.Dispose()
            firstPage = Nothing
        End If


        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()


    End Function

    Private Function SaveSinglePageTiffFile(ByVal Filename As String, ByVal TifImage As Bitmap, ByVal Compression As CompressionEnum, Optional ByVal s_Page As Integer = -1) As Boolean

        Dim img As System.Drawing.Image

        ' LZW and None keep colour, so a clone is saved; other compressions save a 1 bpp copy,
        ' cloning only when the page is already 1 bpp. Cloning keeps the Dispose below from
        ' touching TifImage.
        If Compression = CompressionEnum.LZW Or Compression = CompressionEnum.None Then
            img = TifImage.Clone
        Else
            ' convert to bitonal
            If TifImage.PixelFormat <> System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then

                img = Unmanaged.CopyTo1bb(TifImage)
            Else
                img = TifImage.Clone
            End If
        End If

        ' save the page
        TiffPages.Save(Filename, img, Compression)
        img.Dispose()
        Save_Annotations(Filename)
    End Function

    Private Function SaveJPGImageFile(ByVal Filename As String, ByVal jpgImage As Bitmap, ByVal Quality As Integer) As Boolean

        Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)
        ' Quality goes in as a Long, the type the GDI+ quality parameter takes; SaveImageFile
        ' passes 100 unless told otherwise.
        Dim myEncoderParameter As New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(Quality))
        myEncoderParameters.Param(0) = myEncoderParameter
        Dim codecs() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()

        jpgImage.Save(Filename, codecs(1), myEncoderParameters)
        Save_Annotations(Filename)
    End Function

    Private Function SaveGIFImageFile(ByVal Filename As String, ByVal gifImage As Bitmap) As Boolean

        gifImage.Save(Filename, Imaging.ImageFormat.Gif)
        Save_Annotations(Filename)


    End Function

    Private Function SaveBMPImageFile(ByVal Filename As String, ByVal bmpImage As Bitmap) As Boolean

        bmpImage.Save(Filename, Imaging.ImageFormat.Bmp)
        Save_Annotations(Filename)
    End Function

    Private Function SavePNGImageFile(ByVal Filename As String, ByVal bmpImage As Bitmap) As Boolean

        bmpImage.Save(Filename, Imaging.ImageFormat.Png)
        Save_Annotations(Filename)
    End Function

#End Region

#Region " Supports Annotations load/save "

    ''' <summary>
    ''' Writes each page's annotations with BinaryFormatter next to the image: entry 2 saved with
    ''' scan.tif becomes scan.tif.an2. Empty and Nothing entries are skipped, so the suffixes can
    ''' have gaps, and the path list is rebuilt on every call.
    ''' </summary>
    Sub Save_Annotations(ByVal Filename As String)
        Dim x As Integer = 0

        arrAnnotations_Filename.Clear()
        Dim stream As System.IO.FileStream
        Dim formatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        For x = 0 To arrAnnotations.Count - 1
            If Not arrAnnotations.Item(x) Is Nothing Then
                ' count is late-bound, so each entry must be an object with a Count member.
                If arrAnnotations.Item(x).count > 0 Then
                    formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    stream = New System.IO.FileStream(Filename & ".an" & x, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                    Try
                        formatter.Serialize(stream, arrAnnotations.Item(x))
                        stream.Flush()
                    Finally
                        stream.Close()
                    End Try
                    stream.Dispose()
                    stream = Nothing
                    formatter = Nothing

                    arrAnnotations_Filename.Add(Filename & ".an" & x)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Deletes the files recorded by the latest Save_Annotations and skips those already gone; a
    ''' failed delete is ignored and the loop goes on.
    ''' </summary>
    Sub Delete_Annotations(ByVal Filename As String)
        Dim x As Integer = 0
        For x = 0 To arrAnnotations_Filename.Count - 1
            If Not arrAnnotations_Filename.Item(x) Is Nothing Then
                If IO.File.Exists(arrAnnotations_Filename.Item(x)) = True Then
                    Try
                        IO.File.Delete(arrAnnotations_Filename.Item(x))
                    Catch ex As Exception
                    End Try

                End If
            End If
        Next
    End Sub


#End Region

#Region " Get Images number for save "

    ''' <summary>
    ''' Returns the next name of the form IMG plus six digits, or an empty string when the directory
    ''' does not exist.
    ''' </summary>
    Public Function GetImageNumber(ByVal Files_Directory As String) As String

        If IO.Directory.Exists(Files_Directory) = False Then

            Return ""
        End If

        Dim M_DirectoryInfo As New System.IO.DirectoryInfo(Files_Directory)
        Dim IMGName As String = ""
        Dim M_FilesCollection As Array
        Dim CheckI As Integer = 0

        M_FilesCollection = M_DirectoryInfo.GetFiles("IMG*")
        ' The directory lists its files in no set order here: the last by name is the highest.
        Array.Sort(CType(M_FilesCollection, FileInfo()), Function(f1, f2) String.CompareOrdinal(f1.Name, f2.Name))
        'find the file number inside the string 
        If M_FilesCollection.Length = 0 Then
            Return "IMG" & ImageMask
        Else

            'find the number of the file inside the string 
            'and add 1 to it 
            IMGName = Mid(M_FilesCollection(M_FilesCollection.Length - 1).Name, 4, 6)
            CheckI = CType(IMGName, Integer)
            CheckI = CheckI + 1

            ' Each line pads the number to six digits; 999999 plus one is out of range, so the
            ' name becomes empty.
            If CheckI < 10 Then IMGName = "IMG" + "00000" & CheckI
            If CheckI >= 10 And CheckI < 100 Then IMGName = "IMG" + "0000" & CheckI
            If CheckI >= 100 And CheckI < 1000 Then IMGName = "IMG" + "000" & CheckI
            If CheckI >= 1000 And CheckI < 10000 Then IMGName = "IMG" + "00" & CheckI
            If CheckI >= 10000 And CheckI < 100000 Then IMGName = "IMG" + "0" & CheckI
            If CheckI >= 100000 And CheckI <= 999999 Then IMGName = "IMG" & CheckI
            If CheckI > 999999 Then IMGName = ""

            Return IMGName

        End If

    End Function

#End Region

#Region " Private Helper Functions "

    Public Shared RegVisible As Boolean = False
    Public Shared RegCode As String = "Error"

    Private Shared Function ImageFormatFromMimeType(ByVal mimeType As String) As ImageFormat

        ' Both image/jpeg and image/pjpeg map to JPEG; any other string throws ArgumentException.
        Select Case mimeType
            Case MIME_JPEG, MIME_PJPEG
                Return Imaging.ImageFormat.Jpeg
            Case MIME_GIF
                Return Imaging.ImageFormat.Gif
            Case MIME_BMP
                Return Imaging.ImageFormat.Bmp
            Case MIME_TIFF
                Return Imaging.ImageFormat.Tiff
            Case MIME_PNG
                Return Imaging.ImageFormat.Png
            Case Else
                Throw New ArgumentException("Unsupported MIME type '" & mimeType & "'", "mimeType")
        End Select


    End Function

    Private Shared Function MimeTypeFromImageFormat(ByVal format As ImageFormat) As String


        ' ImageFormat equality compares the format Guid, so a bitmap read from a file matches the
        ' static format; formats not listed fall back to the BMP type.
        If format.Equals(ImageFormat.Jpeg) Then Return MIME_JPEG
        If format.Equals(ImageFormat.Gif) Then Return MIME_GIF
        If format.Equals(ImageFormat.Bmp) Then Return MIME_BMP
        If format.Equals(ImageFormat.Tiff) Then Return MIME_TIFF
        If format.Equals(ImageFormat.Png) Then Return MIME_PNG

        Return MIME_BMP

    End Function

#End Region


End Class
