Imports ImgEdit.ImgAnnotations
Imports System.Drawing.Printing
Imports Manager.clsImgManager

''' <summary>
''' Prints each page of the image through a PrintDocument; these fields keep their state between
''' PrintPage callbacks.
''' </summary>
Friend Class Print

#Region "Variables Not Exposed By Interface"
    Private ppdialog As PrintPreviewDialog
    Private Document As PrintDocument 'Document that is being printed
    Private PrintDialog As PrintDialog 'Dialog that user will use to select printer
    Private PreviewImage As Boolean = False ' used when clicking on the Print preview Button
    Private ActivePage As Integer = 1
    ''' <summary>
    ''' Zero-based index of the page printed next; it indexes the frame, the edited bitmap and the
    ''' annotation list, and goes up by one per printed page.
    ''' </summary>
    Private PageIndex As Integer = 0
    Private Img As System.Drawing.Image
    Private NPages As Integer = 0
    Private PrintPage As Boolean = False
    Private WithAnnotations As Boolean = False
#End Region

#Region "Subs"
    ''' <summary> Prints Selected image </summary>
    ''' <param name="N_Pages">Is all Pages of the Img document.</param>
    ''' <param name="With_Ann">Ann_True : include Annotationsin printing, Ann_False : dont include Annotations in printing.</param>
    ''' <param name="Page">The page whose annotations a single page is printed with.</param>
    ''' <remarks></remarks>
    Friend Sub PrintImage(ByVal N_Pages As Integer, ByVal With_Ann As Boolean, Optional ByVal Page As Integer = 0)
        Try
            NPages = N_Pages
            PageIndex = Page
            WithAnnotations = With_Ann
            ShowPrintDialog()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Handles the ShowPrintPreview and PrintDialog of the Document</summary>
    ''' <remarks>This method maripulates the Document</remarks>
    Private Sub ShowPrintDialog()
        Try

            ' A new document and dialog are made on each call, so the PrintPage handler is
            ' attached once to each document.
            Document = New PrintDocument ' Initialize the document
            PrintDialog = New PrintDialog ' Initialize the dialog
            'connect  the dialog with the document
            PrintDialog.Document = Document
            AddHandler Document.PrintPage, AddressOf Document_PrintPage
            If PreviewImage = False Then ' For Printing
                Dim PrintAction As Short
                PrintAction = PrintDialog.ShowDialog()
                ' Nothing is printed unless the user confirms the dialog.
                If PrintAction = DialogResult.OK Then Document.Print()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Performs the actual printing</summary>
    ''' <param name="Sender">The object sending the event</param>
    ''' <param name="e">The event as a PrintPageEventArgs object</param>
    ''' <remarks>This code writes the page to the printed document object</remarks>
    Private Sub Document_PrintPage(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
        Try
            Insert(e)
            ' The framework raises PrintPage again only while HasMorePages is True, so Insert must
            ' set PrintPage first.
            If PrintPage Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Inserts page into a printing object to print or preview</summary>
    ''' <param name="e">The printing event which is to print a page/image</param>
    ''' <remarks></remarks>
    Private Sub Insert(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            ' The page printed before is done with once the next one is asked for.
            If Img IsNot Nothing Then Img.Dispose()

            If NPages > 0 Then ' in case more than one frame exists
                ' The frame must be selected before copying so that the page at PageIndex is used.
                OriginalBitmap.SelectActiveFrame(Imaging.FrameDimension.Page, PageIndex)
                ' A Nothing entry means the page was not edited, so the original frame is printed.
                If arrManagment.Item(PageIndex) Is Nothing Then
                    ' Under Mono a clone holds every frame and shows the first: the page is copied, and a
                    ' frame with no resolution takes Windows' 96 dpi, as GetSpecificPage does.
                    Img = New Manager.clsImgManager(Me).GetSpecificPage(OriginalBitmap, PageIndex)
                Else
                    Img = CType(arrManagment.Item(PageIndex).clone, System.Drawing.Image)
                End If

                If WithAnnotations Then
                    If arrAnnotations.Item(PageIndex) IsNot Nothing Then
                        ' Annotations are drawn only when the page has at least one object.
                        If arrAnnotations.Item(PageIndex).count > 0 Then
                            Img = bAnnotations(CType(Img, Bitmap))
                        End If
                    End If
                End If

            Else ' in case only one page
                ' Single page path: PageIndex indexes the annotation list, the page handed to PrintImage.
                Img = CType(DisplayedBitmap.Clone, System.Drawing.Image)
                If WithAnnotations Then
                    If arrAnnotations.Item(PageIndex) IsNot Nothing Then
                        If arrAnnotations.Item(PageIndex).count > 0 Then
                            Img = bAnnotations(CType(Img, Bitmap))
                        End If
                    End If

                End If

            End If
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            ' Drawn with its top-left at the page origin, at the size its resolution gives, not
            ' fitted to the margins.
            e.Graphics.DrawImage(Img, 0, 0) ' writes the page to the object

            '   writes the page to the printer
            PageIndex += 1
            ' Example: NPages = 3 gives pages 0, 1 and 2, and the check after page 2 stops
            ' printing. NPages = 0 prints one page.
            If PageIndex < NPages Then
                PrintPage = True
            Else
                PrintPage = False
            End If
        Catch ex As Exception
            ' A page that cannot be made ends the job, or it would ask for the same page forever.
            PrintPage = False
        End Try
    End Sub

    Private Function bAnnotations(ByVal bm As Drawing.Bitmap) As Bitmap
        ' The 24bpp target has no alpha channel. The page is drawn first and the annotations are
        ' drawn over it.
        Dim newimage As New Bitmap(bm.Width, bm.Height, Imaging.PixelFormat.Format24bppRgb)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newimage)
        ' Explicit pixel width and height stop the source DPI from rescaling the page on the new
        ' bitmap.
        g.DrawImage(bm, 0, 0, bm.Width, bm.Height)
        With (arrAnnotations.Item(PageIndex))
            ' The annotations are matched to the DPI of the surface they are drawn on.
            .HorizontalResolution = g.DpiX
            .VerticalResolution = g.DpiY
            .DrawObjects(g, 1)
        End With
        ' Set after drawing so the printed size follows the source page resolution.
        newimage.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)
        g.Dispose()
        ' The copy replaces the page that it was drawn from.
        bm.Dispose()
        Return newimage
    End Function

#End Region

End Class
