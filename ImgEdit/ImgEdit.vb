Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports FreeImageAPI
Imports Annotations
Imports Manager.clsImgManager

<LicenseProvider(GetType(ImgEdit.ImgEditLicense))> _
Partial Public Class ImgEdit

    ' DemoVersion
    Friend Shared v_init As Boolean = False

    ' Annotation Version
    Friend Shared a_init As Integer = 0

#Region " My Code "

    ''' <summary>
    ''' License object returned by LicenseManager.Validate in the constructor. If ImgEditLicense
    ''' refuses the key, Validate throws a LicenseException and the control is never constructed.
    ''' </summary>
    Private _License As License

#End Region

#Region " Global Variables "

    ''' <summary>
    ''' Helper that the control calls for IsMultipage, GetPagesCount, GetSpecificPage,
    ''' GetImageNumber, SaveImageFile, Save_Annotations and Delete_Annotations. The constructor does
    ''' not create it. CreateManager makes it on first use, so each public entry point that reaches
    ''' it calls CreateManager first. WithEvents lets Manager_SaveMultipageProgress pass its save
    ''' progress on to callers.
    ''' </summary>
    Private WithEvents Managing As Manager.clsImgManager
    ''' <summary>
    ''' Magnifying-glass window. OpenGlass creates or recreates it as a child of this control, and
    ''' CloseGlass closes it. Its Move and ZoomChanged events both lead to RepaintCroppedPicture, so
    ''' the magnified view follows the window and its zoom.
    ''' </summary>
    Private WithEvents frame As Manager.frmGlass
    ''' <summary>
    ''' Filter engine, created lazily by CreateFilters. Every Filter_ method that calls Filters.*
    ''' calls CreateFilters first, because nothing else creates this object.
    ''' </summary>
    Dim Filters As Filters.BitmapFilters
    ''' <summary>
    ''' Displayed image redrawn at its on-screen size (Pwidth by Pheight) when OpenGlass runs.
    ''' RepaintCroppedPicture cuts the magnified area out of this copy, not out of DisplayedBitmap.
    ''' </summary>
    Dim tmpBitmap As Bitmap
    Dim tmpImgWidth As Integer
    Dim tmpImgHeight As Integer
    ''' <summary>
    ''' Offset added to both source coordinates of the glass view. frame_ZoomChanged sets it to ten
    ''' times the glass zoom, except that a zoom of 1 (which gives 10) is stored as 0.
    ''' </summary>
    Dim tempZoom As Integer
    ''' <summary>
    ''' Last mouse position in control coordinates. It is recorded on every move, even with no
    ''' image, because RepaintCroppedPicture centres the glass sample on it.
    ''' </summary>
    Dim MouseX As Integer
    Dim MouseY As Integer
    Dim modManager As UndoRedo
    ''' <summary>
    ''' Pwidth, Pheight, Px and Py hold the image's displayed size and the top-left corner where
    ''' OnPaint drew it. The mouse handlers, the glass and the annotation code convert between
    ''' screen and image pixels with them, so their values are only as current as the last paint.
    ''' </summary>
    Dim Pwidth As Integer
    Dim Pheight As Integer
    Dim Px As Integer
    Dim Py As Integer
    Dim rc As System.Drawing.Rectangle 'Defined in Ctrl_paint region only

    ''' <summary>
    ''' Base file name shared by OCR_Image, which writes the input bitmap, and OCR_Task_Completed,
    ''' which reads the text result and deletes every file that shares this name.
    ''' </summary>
    Dim WorkingFile As String
    ''' <summary>
    ''' Startup folder with a trailing separator, set in the Load handler. The OCR input, output and
    ''' log files are all kept here, and the OCR program runs with this folder as its working
    ''' directory.
    ''' </summary>
    Dim appPath As String
    ''' <summary>
    ''' Guards against starting a second OCR run. OCR_Image sets it just before launching the
    ''' process, and the Exited handler clears it before reading the result.
    ''' </summary>
    Dim IsOCRWorking As Boolean
#End Region

#Region " Properties Variables "
    ''' <summary>
    ''' Path of the loaded image. Display() reads the image from it, and it is also the base for the
    ''' per-page annotation files, named path &amp; ".an" &amp; page index.
    ''' </summary>
    Dim ImageFileName As String
    ''' <summary>
    ''' Scale from image pixels to screen pixels. As a Single field it starts at 0. FitTo, MoreZoom
    ''' and LessZoom are the only places that change it, and a multiplicative step from 0 stays 0,
    ''' so FitTo must run first.
    ''' </summary>
    Dim Zoom As Single
    ''' <summary>
    ''' Format that FIManager detects from the file. It decides whether Display() decodes the file
    ''' with GDI+ or hands it to FreeImage.
    ''' </summary>
    Dim CurrentFormat As FIManager.FIF
    ''' <summary>
    ''' True when the loaded bitmap has more than one page, as Managing reports. When true, edits
    ''' are also copied into the per-page table so they survive page changes and export.
    ''' </summary>
    Dim IsMultipage As Boolean
    ''' <summary>
    ''' Page count, left at 0 for single-page images. CreateDataset and LoadAnnotations treat 0 as
    ''' one page, so slot 0 always exists after a load.
    ''' </summary>
    Dim N_Pages As Integer
    ''' <summary>
    ''' Zero-based index of the displayed page. It indexes arrManagment, arrAnnotations and the undo
    ''' entries. Single-page images keep it at 0.
    ''' </summary>
    Dim SelectedPage As Integer
    ''' <summary>
    ''' Last fit mode chosen. Page changes, View and ImgEdit_Refresh reapply it through FitTo so
    ''' each page is scaled the same way.
    ''' </summary>
    Dim ImgFit As Integer
    Dim IsDisplay As Boolean
    ''' <summary>
    ''' When set, the mouse-up that ends a selection drag crops the image to that selection at once.
    ''' Nearly every operation resets it to False.
    ''' </summary>
    Dim IsCropping As Boolean
    ''' <summary>
    ''' True once a selection drag has finished. While it is set a new left-drag is ignored; a
    ''' right-click, a fit or any editing operation clears it.
    ''' </summary>
    Dim HasSelection As Boolean
    ''' <summary>
    ''' Selection or new-annotation box in image pixels, set in the mouse-up handler. CropImage,
    ''' ClearSelection and OCR_Image read it as the region to work on, and AddNote, AddStamp and
    ''' AddImage take its location.
    ''' </summary>
    Dim Selection_Rectangle As Rectangle
    ''' <summary>
    ''' While true, mouse moves only refresh the glass, and mouse-down does nothing. CloseGlass
    ''' clears it, so it must be set again before each OpenGlass.
    ''' </summary>
    Dim IsGlassEnabled As Boolean
    Dim ScrollX As Integer
    Dim ScrollY As Integer
    Dim startX, StartY As Integer
    ''' <summary>
    ''' Selection mode switched on by SetSelection. A left-drag starts a selection rectangle only
    ''' while this is set.
    ''' </summary>
    Dim IsSelection As Boolean
#End Region

#Region " Image Selection Variables "
    ''' <summary>
    ''' True from the mouse-down that starts a selection or annotation drag until the mouse-up. The
    ''' control holds mouse capture for the same span.
    ''' </summary>
    Dim Dragging As Boolean
    ''' <summary>
    ''' Drag endpoints in image pixels, clamped inside the image by GetImageAndScreenPoints. The
    ''' mouse-up handler normalises them in place, so CropImage and OCR_Image later read start as
    ''' the top-left corner.
    ''' </summary>
    Dim start, ends As System.Drawing.Point
    ''' <summary>
    ''' The same endpoints in screen coordinates, as ControlPaint.DrawReversibleFrame needs them.
    ''' </summary>
    Dim startW, endW As System.Drawing.Point
#End Region

#Region " Class Constructor "

    ''' <summary>
    ''' Handlers are attached here with AddHandler because the methods have no Handles clause. The
    ''' annotation list is created before anything can read drawingObjects.Count, and the license
    ''' check runs last.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf ctrlImgEdit_Load
        AddHandler Me.MouseDown, AddressOf ctrlImgEdit_MouseDown
        AddHandler Me.MouseMove, AddressOf ctrlImgEdit_MouseMove
        AddHandler Me.MouseUp, AddressOf ctrlImgEdit_MouseUp
        AddHandler Me.MouseDoubleClick, AddressOf ImgEdit_MouseDoubleClick
        AddHandler Me.KeyDown, AddressOf ImgEdit_KeyDown
        ' Many methods read drawingObjects.Count without checking for Nothing, so an empty
        ' collection has to exist from the start.
        m_drawingObjects = New Annotations.GraphicObjectCollection
        _License = LicenseManager.Validate(Me.GetType(), Me)
    End Sub

    ''' <summary>
    ''' Creates Managing only once. Repeated calls keep the same instance and so keep anything it
    ''' holds.
    ''' </summary>
    Private Sub CreateManager()
        If Managing Is Nothing Then
            Managing = New Manager.clsImgManager(Me)
        End If
    End Sub

    ''' <summary>
    ''' Same lazy pattern as CreateManager, for the filter engine used by the Filter_ methods.
    ''' </summary>
    Private Sub CreateFilters()
        If Filters Is Nothing Then
            Filters = New Filters.BitmapFilters(Me)

        End If
    End Sub


#End Region

#Region " Events "

    ''' <summary>
    ''' Signature shared by MouseImagePosition and SelectionChanged. Both pass a SelectionEventArgs
    ''' in image-pixel coordinates.
    ''' </summary>
    Friend Delegate Sub SelectionEventHandler(ByVal sender As Object, ByVal e As SelectionEventArgs)

    ''' <summary>
    ''' Raised on each mouse move outside a drag. It carries the image pixel under the cursor, or
    ''' (-1,-1) when the cursor is off the image.
    ''' </summary>
    Friend Event MouseImagePosition As SelectionEventHandler
    ''' <summary>
    ''' Raised on each move during a selection drag. It carries the normalised top-left corner and
    ''' an inclusive size.
    ''' </summary>
    Friend Event SelectionChanged As SelectionEventHandler
    ''' <summary>
    ''' Pages and Value: PDF export raises it with the last page index and the page just written, so
    ''' the two are equal on the final call. Progress from Managing is passed through unchanged.
    ''' </summary>
    Public Event SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer)
    ''' <summary>
    ''' IsNew is True only when SaveImageAs reloads a saved file or PasteImage loads a clipboard
    ''' image. In-place edits raise it with False and the page that changed.
    ''' </summary>
    Public Event ImageModified(ByVal Page As Integer, ByVal IsNew As Boolean)
    ''' <summary>
    ''' Raised from the OCR process's Exited handler, not from the UI thread, with the recognised
    ''' text or an empty string.
    ''' </summary>
    Public Event OCR_Completed(ByVal Results As String)

    ''' <summary>
    ''' Relays Managing's progress unchanged under this control's own event.
    ''' </summary>
    Private Sub Manager_SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer) Handles Managing.SaveMultipageProgress
        RaiseEvent SaveMultipageProgress(Pages, Value)
    End Sub

#End Region

#Region " ImageControl Events "

    ''' <summary>
    ''' KeyData includes the modifier keys, so only a plain Delete removes the selected annotation;
    ''' Shift+Delete does not match.
    ''' </summary>
    Private Sub ImgEdit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyData
            Case Keys.Delete
                If Not SelectedObject Is Nothing Then DeleteSelectedObject()
        End Select
    End Sub

    ''' <summary>
    ''' Runs once when the control loads. The style flags put all drawing in OnPaint and
    ''' double-buffer it; ResizeRedraw repaints on every resize because the image is centred in the
    ''' client area.
    ''' </summary>
    Private Sub ctrlImgEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Set Style
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        ' UserPaint and AllPaintingInWmPaint route background and image drawing through OnPaint
        ' alone, which is what the DoubleBuffer flag needs.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.AutoScroll = True

        ' Trailing separator added so that file names can be appended directly, for example
        ' appPath & WorkingFile & ".bmp".
        appPath = Application.StartupPath & IO.Path.DirectorySeparatorChar

        'Update Zoom
        If Not DisplayedBitmap Is Nothing Then
            ' Only happens when an image was loaded before the control loaded. UpdateSize then
            ' sizes the control to the image's pixel size.
            UpdateSize()
        End If

    End Sub

    ''' <summary>
    ''' Each paint recomputes Px, Py, Pwidth and Pheight, draws a frame, the image, the annotations
    ''' and the demo label. The mouse handlers and the glass rely on those four fields, so they hold
    ''' whatever this paint computed.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Paint event

        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim g As Graphics = e.Graphics
        rc = Me.ClientRectangle
        Dim borderPen As New Pen(Color.FromArgb(0, 0, 0))


        ' Example: an 800x600 bitmap at Zoom 0.5 gives Pwidth 400 and Pheight 300. Assigning to
        ' Integer rounds to the nearest value.
        Pwidth = DisplayedBitmap.Width * Zoom
        Pheight = DisplayedBitmap.Height * Zoom
        ' When the image is narrower than the client area it is centred: a client width of 1000
        ' and a Pwidth of 400 give Px = 300. When it is wider, Px follows AutoScrollPosition.X,
        ' which is 0 or negative as the view scrolls.
        Px = IIf(rc.Width < Pwidth, Me.AutoScrollPosition.X, (rc.Width - Pwidth) / 2)
        Py = IIf(rc.Height < Pheight, Me.AutoScrollPosition.Y, (rc.Height - Pheight) / 2)
        ' The frame is offset by one pixel and widened by one, so it sits just outside the image
        ' on all four sides.
        g.DrawRectangle(borderPen, Px - 1, Py - 1, Pwidth + 1, Pheight + 1)

        ' Bicubic interpolation is set only when no annotation is being dragged. During a drag the
        ' Graphics keeps its default mode.
        If Not DraggingAnnotations Then
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        End If

        If Zoom = 1 Then
            ' Under Mono an opaque bitmap drawn unscaled onto the double-buffered window may show
            ' nothing: a 32-bit ARGB copy is drawn.
            Using copy As New Bitmap(DisplayedBitmap)
                g.DrawImage(copy, Px, Py, Pwidth, Pheight)
            End Using
        Else
            ' Scaled draw into the computed rectangle. At Zoom 1 the branch above draws an ARGB
            ' copy instead.
            g.DrawImage(DisplayedBitmap, Px, Py, Pwidth, Pheight)
        End If

        ' Redraw the annotations

        OnPaint_AnnotationsEvent(g)

        ' Demo Label
        If v_init Then
            ' Demo label, drawn only while v_init is set, in vertical text at (10,10). Because
            ' OnPaint_AnnotationsEvent has already translated the Graphics by (Px,Py), the label
            ' lands 10 pixels inside the image's corner.
            Dim sb As New SolidBrush(System.Drawing.Color.Black)
            Dim sf As New StringFormat
            sf.FormatFlags = StringFormatFlags.DirectionVertical
            g.DrawString("ImgEdit - Demo" & vbNewLine & "www.vendor.example", New Font("Arial", 24, FontStyle.Bold), sb, 10, 10, sf)
        End If

        ' The pen is created on every paint and disposed before the method returns.
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Double-clicks go straight to the annotation editor, which opens the edit status for the
    ''' object under the cursor.
    ''' </summary>
    Private Sub ImgEdit_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        MouseDoubleClick_AnnotationsEvent(e)
    End Sub

    ''' <summary>
    ''' Order matters: the glass and a missing image block everything. The annotation handler sees
    ''' the click first and may begin a move, rotation, box or new annotation; the checks after it
    ''' stop the selection logic from also acting on that click.
    ''' </summary>
    Private Sub ctrlImgEdit_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If IsGlassEnabled Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub

        'Begins Image Editing
        MouseDown_AnnotationsEvent(e)
        ' Checked after MouseDown_AnnotationsEvent, so a click in new-annotation mode is handled
        ' there alone, including its drag start.
        If IsNewAnnotation Then Exit Sub
        If IsEditAnnotationEnabled Then Exit Sub

        ' Right button: outside a drag it leaves selection mode and cancels any crop; a selection
        ' drag in progress is left as it is.
        If e.Button = MouseButtons.Right Then
            ' Abort any current drag operation.
            If Not Dragging Then
                IsSelection = False
                Me.Cursor = Cursors.Default
                ' With nothing selected, a right-click refits the whole image (BestFit, which also
                ' resets modes). With a selection it only repaints, which removes the drawn
                ' rectangle.
                If HasSelection = False Then
                    FitTo(ImageFit.BestFit, True)
                Else
                    Me.Invalidate()
                End If
                HasSelection = False
                IsCropping = False
            End If
        Else

            ' A finished selection has to be cleared with a right-click before a new selection
            ' drag can start.
            If HasSelection Then Exit Sub

            If IsSelection Then

                ' Cross cursor for the selection drag. The start point is clamped inside the image
                ' before the frame is drawn.
                Me.Cursor = Cursors.Cross
                '// Start the drag.
                Dragging = True

                '// Ensure we receive all mouse events.
                Me.Capture = True

                '// Get the in-image and on-screen versions of the click point.
                GetImageAndScreenPoints(New Point(e.X, e.Y), start, startW)

                '// Initialize the endpoint.
                ends = start
                endW = startW

                '// Draw the initial frame.
                Dim g As Graphics = Me.CreateGraphics()
                ' DrawSelectionFrame inverts the screen pixels, so this first call shows the frame
                ' and a second call with the same points removes it.
                DrawSelectionFrame(g)
                g.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets MouseX and MouseY, serves the glass, passes the move to the annotation editor, then
    ''' either updates a selection drag or reports the image pixel under the cursor.
    ''' </summary>
    Private Sub ctrlImgEdit_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' Stored before any early exit, because the glass reads these even when no drag is active.
        MouseX = e.X
        MouseY = e.Y

        ' With the glass on, mouse moves only refresh the magnified view; selections and
        ' annotations are not updated.
        If IsGlassEnabled = True Then
            RepaintCroppedPicture()
            Exit Sub
        End If

        If DisplayedBitmap Is Nothing Then Exit Sub

        '- EDITANDO ANOTAÇÕES
        MouseMove_AnnotationsEvent(e)
        ' Moves in new-annotation or edit mode are fully handled by MouseMove_AnnotationsEvent.
        If IsNewAnnotation Then Exit Sub
        If IsEditAnnotationEnabled Then Exit Sub


        ' If the drag operation is active, draw a frome around the
        ' area defined by the start and current drag position.
        If Dragging Then

            '// Draw the frame.
            Dim g As Graphics = Me.CreateGraphics
            ' Erase-then-redraw: the first call inverts the old frame back to normal, the endpoint
            ' moves, and the second call draws the frame at the new size.
            DrawSelectionFrame(g)

            '// Resize the frame.
            GetImageAndScreenPoints(New Point(e.X, e.Y), ends, endW)

            '// Draw the frame.
            DrawSelectionFrame(g)
            g.Dispose()

            ' Copies are normalised so start and ends keep the order the user dragged in. The size
            ' is inclusive: start (10,20) and end (12,25) report a size of 3 by 6.
            Dim pt1 As Point = start
            Dim pt2 As Point = ends
            NormalizePoints(pt1, pt2)
            ' Raise the SelectionChanged event.
            RaiseEvent SelectionChanged(Me, New SelectionEventArgs( _
                pt1, New System.Drawing.Size(pt2.X - pt1.X + 1, pt2.Y - pt1.Y + 1)))
        Else
            ' If no drag is active, see if the mouse over image position.
            Dim R As Rectangle = Me.ClientRectangle
            ' Same layout formula as OnPaint, recomputed here so the hit test does not depend on
            ' when the last paint ran.
            Dim PicWidth As Integer = DisplayedBitmap.Width * Zoom
            Dim PicHeight As Integer = DisplayedBitmap.Height * Zoom
            Dim Xpos As Integer = IIf(R.Width < PicWidth, Me.AutoScrollPosition.X, (R.Width - PicWidth) / 2)
            Dim Ypos As Integer = IIf(R.Height < PicHeight, Me.AutoScrollPosition.Y, (R.Height - PicHeight) / 2)

            ' Right and bottom edges are exclusive. Example: Xpos 300, Zoom 0.5, e.X 350 reports
            ' image X (350-300)/0.5 = 100.
            If e.X >= Xpos AndAlso e.Y >= Ypos AndAlso e.X < Xpos + PicWidth AndAlso e.Y < Ypos + PicHeight Then
                ' Raise the MouseImagePosition event.
                '-Verifica Limites
                RaiseEvent MouseImagePosition(Me, New SelectionEventArgs(New Point((e.X - Xpos) / Zoom, (e.Y - Ypos) / Zoom)))
            Else
                ' Raise the MouseImagePosition event with invalid values.
                RaiseEvent MouseImagePosition(Me, New SelectionEventArgs(New Point(-1, -1)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends what the mouse-down began: an annotation moved, turned or boxed is kept with the
    ''' page; a new annotation is added where it was dragged; a selection is kept, and cropped
    ''' to when SetCropSelection is on.
    ''' </summary>
    Private Sub ctrlImgEdit_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' In edit mode the mouse-up ends every gesture: a box selects, and moves or rotations are
        ' already applied. The page's stored annotations are refreshed and the method returns
        ' before any selection logic runs.
        If IsEditAnnotationEnabled Then
            If selectionDragging Then
                ' The top-most annotation that the box holds whole is selected.
                Dim corner1 As Point = ScreenToImage(selectionRect.X, selectionRect.Y)
                Dim corner2 As Point = ScreenToImage(e.X, e.Y)
                NormalizePoints(corner1, corner2)
                Dim box As New Rectangle(corner1.X, corner1.Y, corner2.X - corner1.X, corner2.Y - corner1.Y)
                ' Walks from the last item to the first and stops at the first HitTest match, so a
                ' later item wins over an earlier one under the same box.
                For i As Integer = drawingObjects.Count - 1 To 0 Step -1
                    If drawingObjects(i).HitTest(box) Then
                        SelectedObject = drawingObjects(i)
                        Exit For
                    End If
                Next
            End If
            ' Clearing all three flags stops the next mouse move from continuing a drag, rotation
            ' or box. UpdateAnnotations then copies the current list into the page's slot, which
            ' page changes, export and burning read.
            DraggingAnnotations = False
            rotating = False
            selectionDragging = False
            UpdateAnnotations(SelectedPage, drawingObjects)
            Me.Invalidate()
            Exit Sub
        End If

        ' Only a drag begun in a mouse-down reaches the code below. Plain clicks stop here.
        If Not Dragging Then Exit Sub
        Dragging = False
        Me.Capture = False
        ' Drawn again, the reversible frame is wiped.
        Dim g As Graphics = Me.CreateGraphics
        ' A second reversible draw with the same points wipes the last frame before the final
        ' endpoint is taken.
        DrawSelectionFrame(g)
        g.Dispose()
        ' Final endpoint, clamped inside the image like the start point.
        GetImageAndScreenPoints(New Point(e.X, e.Y), ends, endW)

        If IsNewAnnotation Then
            ' NewAnnotationEnabled is False when the mouse-down fell outside the displayed image,
            ' so nothing is added. Clearing it here means one drag adds at most one annotation.
            If Not NewAnnotationEnabled Then Exit Sub
            NewAnnotationEnabled = False
            ' Not clamped: ScreenToImage can give negative coordinates or values past the image
            ' size when the button is released outside the image.
            Dim markerpos As Point = ScreenToImage(e.X, e.Y)
            ann_x_Final = markerpos.X
            ann_y_Final = markerpos.Y
            Dim corner1 As New Point(ann_x_Start, ann_y_Start)
            Dim corner2 As Point = markerpos
            NormalizePoints(corner1, corner2)
            ' Unlike the selection rectangle below, this box is not widened by one. Corners
            ' (10,10) and (30,20) give a 20 by 10 box.
            Selection_Rectangle = New Rectangle(corner1.X, corner1.Y, corner2.X - corner1.X, corner2.Y - corner1.Y)
            ' Line and Arrow take the raw start and end so their direction is kept. Highlight,
            ' Hide and Elipse take the normalised box. Note, Stamp and Image read
            ' Selection_Rectangle themselves.
            Select Case AnnotationType
                Case Annotation_Type.Note
                    AddNote()
                Case Annotation_Type.Stamp
                    AddStamp()
                Case Annotation_Type.Line
                    AddLine(ann_x_Start, ann_y_Start, ann_x_Final, ann_y_Final)
                Case Annotation_Type.Arrow
                    AddArrow(ann_x_Start, ann_y_Start, ann_x_Final, ann_y_Final)
                Case Annotation_Type.Highlight
                    AddHighlight(Selection_Rectangle.X, Selection_Rectangle.Y, Selection_Rectangle.Width, Selection_Rectangle.Height)
                Case Annotation_Type.Hide
                    AddHide(Selection_Rectangle.X, Selection_Rectangle.Y, Selection_Rectangle.Width, Selection_Rectangle.Height)
                Case Annotation_Type.Elipse
                    AddElipse(Selection_Rectangle.X, Selection_Rectangle.Y, Selection_Rectangle.Width, Selection_Rectangle.Height)
                Case Annotation_Type.Image
                    AddImage()
            End Select
            Me.Invalidate()
            Exit Sub
        End If

        ' Normalises start and ends in place, so CropImage and OCR_Image can treat start as the
        ' top-left corner and ends as the bottom-right.
        NormalizePoints(start, ends)
        ' Inclusive size: start (5,5) and ends (9,7) give a 5 by 3 rectangle at (5,5).
        Selection_Rectangle = New Rectangle(start.X, start.Y, ends.X - start.X + 1, ends.Y - start.Y + 1)
        HasSelection = True
        ' With SetCropSelection on, the selection is used as soon as it exists; CropImage then
        ' clears both flags.
        If IsCropping Then CropImage()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Moving the glass window does not move the mouse, so the view is refreshed from the stored
    ''' MouseX and MouseY.
    ''' </summary>
    Private Sub frame_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles frame.Move
        RepaintCroppedPicture()
    End Sub


    ''' <summary>
    ''' Example: a glass zoom of 1.5 gives tempZoom 15, which shifts the sampled area 15 pixels
    ''' right and down. A zoom of 1 gives 10, which is set to 0.
    ''' </summary>
    Private Sub frame_ZoomChanged(ByVal zoom As Double) Handles frame.ZoomChanged
        tempZoom = zoom * 10
        If tempZoom = 10 Then tempZoom = 0
        RepaintCroppedPicture()


    End Sub
#End Region

#Region " My Properties "

    ''' <summary>
    ''' Only stores the path. Display, View or ImgEdit_Refresh must run before the image appears.
    ''' </summary>
    <Category("ImgEdit")> _
   <Description("Set the image path")> Public Property FileName() As String
        Get
            Return ImageFileName
        End Get
        Set(ByVal Value As String)
            ImageFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Turning selection on or off also leaves the new-annotation and edit modes, so a left-drag
    ''' cannot be read two ways.
    ''' </summary>
    <Category("ImgEdit")> _
    <Description("Enable image selection")> Public Property [SetSelection]() As Boolean
        Get
            Return IsSelection
        End Get
        Set(ByVal Value As Boolean)

            IsNewAnnotation = False
            IsEditAnnotationEnabled = False

            IsSelection = Value
            If Value = True Then Me.Cursor = Cursors.Cross Else Me.Cursor = Cursors.Default
        End Set
    End Property

    ''' <summary>
    ''' The setter refuses an index outside 0 to N_Pages-1, so for a single-page image (N_Pages 0)
    ''' every assignment is refused.
    ''' </summary>
    <Description("Set the image page")> _
  <Category("ImgEdit")> Public Property Page() As Integer
        Get
            Return SelectedPage ' the current page
        End Get
        Set(ByVal Value As Integer)
            ' A page that the image does not have is refused: the shown page stays.
            If Value < 0 Or Value > N_Pages - 1 Then Exit Property
            ' SelectedPage is set first because DisplaySelectedPage checks it for its range test
            ' and reads annotations and the undo store by it, while it fetches the image by its
            ' argument.
            SelectedPage = Value ' the current page
            DisplaySelectedPage(Value) ' Display page
        End Set
    End Property

    ''' <summary>
    ''' Setting the mode only stores it and repaints. The zoom is recalculated the next time FitTo
    ''' runs, for example on a page change or View.
    ''' </summary>
    <Description("Set the image size")> _
  <Category("ImgEdit")> Public Property Fit() As ImageFit
        Get
            Return ImgFit
        End Get
        Set(ByVal Value As ImageFit)
            ImgFit = Value
            ' UpdateNewImage only invalidates, so the paint uses the existing Zoom.
            If Not DisplayedBitmap Is Nothing Then UpdateNewImage()
        End Set
    End Property

    ''' <summary>
    ''' True reloads the image from FileName and applies the stored fit mode. False drops
    ''' DisplayedBitmap so OnPaint exits at once; OriginalBitmap and the page tables stay as they
    ''' are.
    ''' </summary>
    <Category("ImgEdit")> _
    <Description("Display the image")> Public Property View() As Boolean
        Get
            Return IsDisplay
        End Get
        Set(ByVal Value As Boolean)
            IsDisplay = Value
            If Value = True Then
                Display()
                FitTo(ImgFit, True)
            Else
                ' Assigning Nothing makes OnPaint stop at its first test and draw nothing.
                DisplayedBitmap = Nothing
                UpdateNewImage()
            End If

        End Set
    End Property

    ''' <summary>
    ''' 0 for single-page images, otherwise the count read when the image was loaded, less any pages
    ''' removed through DeletePage.
    ''' </summary>
    <Description("Image page number")> _
 <Category("ImgEdit")> Public ReadOnly Property Number_Pages() As Integer
        Get
            Return N_Pages
        End Get
    End Property

    <Category("ImgEdit")> _
    <Description("Selected image page")> Public ReadOnly Property Selected_Page() As Integer
        Get
            Return SelectedPage
        End Get
    End Property

    ''' <summary>
    ''' Write-only flag read by the mouse-up handler. Setting it also leaves annotation modes so the
    ''' next drag is a selection.
    ''' </summary>
    <Description("Crop image selection")> _
   <Category("ImgEdit")> Public WriteOnly Property SetCropSelection() As Boolean
        Set(ByVal Value As Boolean)

            IsNewAnnotation = False
            IsEditAnnotationEnabled = False

            IsCropping = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag; OpenGlass has to be called afterwards. Any reset through CloseGlass
    ''' sets it back to False.
    ''' </summary>
    <Category("ImgEdit")> _
    <Description("Enable or disable the glass")> Public Property EnabledGlass() As Boolean
        Get
            Return IsGlassEnabled
        End Get
        Set(ByVal Value As Boolean)
            IsGlassEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' EXIF details of OriginalBitmap, read through ImageExif. With no image loaded a single-line
    ''' message list is returned instead.
    ''' </summary>
    <Category("ImgEdit")> _
    <Description("Image Information")> Public ReadOnly Property Image_Information() As ArrayList
        Get

            If OriginalBitmap Is Nothing Then
                Dim arrInfo As New ArrayList
                arrInfo.Add("No image information !")
                Return arrInfo
            End If

            ' Reads from OriginalBitmap, so after an edit the information still describes the
            ' image as loaded.
            Dim exif As New ImageExif(OriginalBitmap)
            Return exif.GetInformation
        End Get
    End Property

#End Region

#Region " Public Methods "

#Region " Image Functions "

    ''' <summary>
    ''' Setting AutoScrollMinSize to the zoomed size makes scrollbars appear when the image is
    ''' larger than the client area. Example: 2000x1000 at Zoom 1.5 needs 3000x1500.
    ''' </summary>
    Private Sub UpdateZoom()
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Integer sizes round: 1001 pixels at Zoom 0.5 become 500.
        Me.AutoScrollMinSize = New Size(DisplayedBitmap.Width * Zoom, DisplayedBitmap.Height * Zoom)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Called only from the Load handler. It resizes the control itself to the bitmap's pixel size
    ''' before setting the scroll range.
    ''' </summary>
    Private Sub UpdateSize()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Me.Width = DisplayedBitmap.Width
        Me.Height = DisplayedBitmap.Height
        Me.AutoScrollMinSize = New Size(DisplayedBitmap.Width * Zoom, DisplayedBitmap.Height * Zoom)
    End Sub

    ''' <summary>
    ''' All image changes end here. The actual drawing happens in OnPaint.
    ''' </summary>
    Private Sub UpdateNewImage()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Reloads from ImageFileName and resets everything: both bitmaps, editing modes, the glass,
    ''' the page tables, annotations (read again from their files) and the undo history. A missing
    ''' file or unknown format exits early and leaves no image shown.
    ''' </summary>
    Public Sub Display()
        If Not OriginalBitmap Is Nothing Then
            OriginalBitmap.Dispose()
            OriginalBitmap = Nothing
        End If
        If Not DisplayedBitmap Is Nothing Then
            DisplayedBitmap.Dispose()
            DisplayedBitmap = Nothing
        End If

        ' Managing must exist before IsMultipage and the page calls below.
        CreateManager()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        'GLOBALS
        N_Pages = 0
        ' Leaves both bitmaps Nothing and N_Pages 0, so OnPaint draws nothing.
        If System.IO.File.Exists(ImageFileName) = False Then Exit Sub

        Dim FI_manager As New FIManager
        CurrentFormat = FI_manager.Get_FreeImage_Format(ImageFileName) 'Get the file info with FreeImage library
        ' FIF_UNKNOWN means FreeImage could not identify the file, and nothing is loaded.
        If CurrentFormat = FIManager.FIF.FIF_UNKNOWN Then Exit Sub

        ' These five formats are decoded with GDI+ from a memory copy of the file; any other
        ' format FreeImage recognises is read through FIManager.Bitmap_From_File.
        If (CurrentFormat = FIManager.FIF.FIF_BMP Or CurrentFormat = FIManager.FIF.FIF_JPEG Or CurrentFormat = FIManager.FIF.FIF_TIFF Or CurrentFormat = FIManager.FIF.FIF_GIF Or CurrentFormat = FIManager.FIF.FIF_PNG) Then

            ' The whole file is read into a byte array and the file stream is closed before
            ' decoding, so the decoder works from memory rather than from the file.
            Dim ImageBytes() As Byte
            Dim fi As New System.IO.FileInfo(ImageFileName)

            If fi.Exists = False Then Exit Sub

            ' FileShare.Read lets other readers open the file while it is being copied.
            Dim fs As New System.IO.FileStream(ImageFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

            'Get the file length to fill the memory array with it
            Dim intLength As Integer = CInt(fs.Length())

            With fs
                ' ReDim takes the upper bound, so the array holds intLength + 1 bytes; Read fills
                ' the first intLength.
                ReDim ImageBytes(intLength)
                .Read(ImageBytes, 0, intLength)
            End With

            fs.Close()
            fs.Dispose()
            fs = Nothing

            'Reading the original image from memory
            Dim stream As New System.IO.MemoryStream(ImageBytes)

            ' Decoded from the in-memory copy. The clone on the next line becomes OriginalBitmap
            ' and this instance is disposed.
            Dim b As New Bitmap(stream)

            OriginalBitmap = CType(b.Clone, Bitmap)

            'Dispose and release all resources
            b.Dispose()
            b = Nothing

            stream.Flush()

        Else
            OriginalBitmap = FI_manager.Bitmap_From_File(ImageFileName)
        End If

        ' FreeImage may return Nothing, and then nothing is displayed.
        If OriginalBitmap Is Nothing Then Exit Sub
        ' Under Mono a BMP or JPEG file may be read with no resolution: it gets Windows' 96 dpi.
        If OriginalBitmap.HorizontalResolution = 0 Then OriginalBitmap.SetResolution(96, 96)

        'Get the information of current image
        IsMultipage = Managing.IsMultipage(OriginalBitmap)
        SelectedPage = 0

        ' A multipage image shows page 0, taken out with GetSpecificPage, and N_Pages gets the
        ' count. A single-page image shows a clone and N_Pages stays 0.
        If IsMultipage = True Then
            'Applies only for multipage
            N_Pages = Managing.GetPagesCount(OriginalBitmap)
            DisplayedBitmap = Managing.GetSpecificPage(OriginalBitmap, SelectedPage)
        Else
            DisplayedBitmap = CType(OriginalBitmap.Clone, Bitmap)
        End If

        ' CreateDataset sizes the per-page tables from N_Pages, so it has to come after the page
        ' count and before LoadAnnotations, which writes into them.
        CreateDataset()
        ' Clearing the selection first means the setter accepts Nothing before the list it pointed
        ' into is emptied.
        SelectedObject = Nothing
        DeleteAllObjects()


        ' Fills arrAnnotations from the image's annotation files and makes page 0's list the one
        ' shown.
        LoadAnnotations()

        ' A fresh undo history with MaxValues 5. The first entry is a clone of the page as loaded,
        ' so Undo can return to it.
        modManager = New UndoRedo
        modManager.MaxValues = 5
        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))

        ' Forces finalizers and a collection so the disposed bitmaps' memory is released before
        ' the method returns.
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Same reset as Display(), but the source is a bitmap held in memory. No annotation files are
    ''' read, so the image starts without annotations; ImageFileName is not changed.
    ''' </summary>
    Public Sub Display(ByVal Image As Bitmap)
        If Not OriginalBitmap Is Nothing Then
            OriginalBitmap.Dispose()
            OriginalBitmap = Nothing
        End If
        If Not DisplayedBitmap Is Nothing Then
            DisplayedBitmap.Dispose()
            DisplayedBitmap = Nothing
        End If
        CreateManager()
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        'GLOBALS
        N_Pages = 0
        SelectedObject = Nothing
        DeleteAllObjects()

        ' A Nothing argument leaves the control empty after the reset; the page tables and undo
        ' history are not rebuilt.
        If Not Image Is Nothing Then

            ' New Bitmap(Image) makes an independent copy, so the caller keeps ownership of the
            ' argument.
            OriginalBitmap = New Bitmap(Image)
            ' Under Mono a bitmap made in memory has no resolution, which SetResolution refuses
            ' further on; it gets the 96 dpi it has on Windows.
            If OriginalBitmap.HorizontalResolution = 0 Then OriginalBitmap.SetResolution(96, 96)

            'Get the information of current image
            IsMultipage = Managing.IsMultipage(OriginalBitmap)
            SelectedPage = 0

            If IsMultipage = True Then
                'Applies only for multipage
                N_Pages = Managing.GetPagesCount(OriginalBitmap)
                DisplayedBitmap = Managing.GetSpecificPage(OriginalBitmap, SelectedPage)
            Else
                DisplayedBitmap = CType(OriginalBitmap.Clone, Bitmap)
            End If

            modManager = New UndoRedo
            modManager.MaxValues = 5
            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
            CreateDataset()

        End If
    End Sub

    ''' <summary>
    ''' Loads annotation file ".an" &amp; n for each page (at least one), restores page 0's list and
    ''' repaints. Any exception ends the whole load quietly, so later pages are left without
    ''' annotations.
    ''' </summary>
    Private Sub LoadAnnotations()
        'Load the Annotations
        Try
            Dim a As Integer = 0
            Dim max As Integer = 0

            ' Single-page images have N_Pages 0 but still have one annotation file, ".an0".
            If N_Pages = 0 Then
                max = 1
            Else
                max = N_Pages
            End If


            For a = 0 To max - 1

                ' Example: for "scan.tif", page 2's annotations live in "scan.tif.an2". A missing
                ' file leaves that page's slot at Nothing.
                If System.IO.File.Exists(ImageFileName & ".an" & a) Then

                    Dim bformatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    ' The file brings back annotation objects alone.
                    bformatter.Binder = New AnnotationsBinder
                    ' Using closes the file even if Deserialize throws.
                    Using stream As New System.IO.FileStream(ImageFileName & ".an" & a, System.IO.FileMode.Open, System.IO.FileAccess.Read)


                        ' m_drawingObjects is overwritten for each file read and copied into that
                        ' page's slot right away, so the last file read is not what stays shown.
                        m_drawingObjects = CType(bformatter.Deserialize(stream), Annotations.GraphicObjectCollection)
                    End Using
                    bformatter = Nothing

                    SelectedObject = Nothing
                    Me.Invalidate()
                    ' Stores a copy of the list just read in slot a. Later edits to drawingObjects
                    ' do not change this slot until UpdateAnnotations runs again.
                    UpdateAnnotations(a, m_drawingObjects)

                End If
            Next

            ' Page 0's list becomes the shown one. GetUpdatedAnnotations returns an empty
            ' collection when slot 0 is Nothing.
            drawingObjects = GetUpdatedAnnotations(0)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reloads from disk and refits. Unsaved pixel edits kept in the page table are discarded
    ''' because Display() rebuilds the tables.
    ''' </summary>
    Public Sub ImgEdit_Refresh()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        ' Display() resets the zoom only through the FitTo that follows.
        Display()
        FitTo(ImgFit, True)
    End Sub

    ''' <summary>
    ''' Zooms in by 1.5 per call, up to 10. A step that would pass 10 is dropped rather than
    ''' clamped: 1, 1.5, 2.25, 3.375, 5.06, 7.59, then 11.39 is refused and the zoom stays 7.59.
    ''' </summary>
    Public Sub MoreZoom()
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        ' Computed into a temporary so a refused step leaves Zoom unchanged.
        Dim temp_Zoom As Single = Zoom * 1.5
        If temp_Zoom <= 10 Then
            Zoom = temp_Zoom
            UpdateZoom()
        End If
    End Sub

    ''' <summary>
    ''' Zooms out by 1.5 per call, down to 0.05. Example: from 0.0658 the next value, 0.0439, is
    ''' refused.
    ''' </summary>
    Public Sub LessZoom()
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        ' As in MoreZoom, an out-of-range step is dropped, not clamped to 0.05.
        Dim temp_Zoom As Single = Zoom / 1.5
        If temp_Zoom >= 0.05 Then
            Zoom = temp_Zoom
            UpdateZoom()
        End If
    End Sub

    Public Enum Border As Integer
        None = 0
        FixedSingle = 1
    End Enum

    ''' <summary>
    ''' Passed through SaveImageAs to Managing.SaveImageFile, which decides how each value applies
    ''' to the chosen format.
    ''' </summary>
    Public Enum CompressionEnum As Integer
        None = 0
        CCITT3 = 1
        CCITT4 = 2
        LZW = 3
        RLE = 4
        JPG = 5
    End Enum

    ''' <summary>
    ''' BestFit fits the whole page inside the client area, FitToWidth fits the width only,
    ''' OriginalSize shows one image pixel per screen pixel.
    ''' </summary>
    Public Enum ImageFit As Integer
        BestFit
        FitToWidth
        OriginalSize
    End Enum

    ''' <summary>
    ''' Output format handed to Managing.SaveImageFile by SaveImageAs.
    ''' </summary>
    Public Enum OutputFormat As Integer
        BMP = 0
        TIF = 1
        JPG = 2
        GIF = 3
        PNG = 4
    End Enum

    ''' <summary>
    ''' Resets editing modes and the glass, then sets Zoom for the chosen mode. With Repaint False
    ''' only Zoom changes and the scroll range is left for a later UpdateZoom. An option outside the
    ''' three modes leaves Zoom unchanged.
    ''' </summary>
    Public Sub FitTo(ByVal [Option] As ImageFit, ByVal Repaint As Boolean)
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        If DisplayedBitmap Is Nothing Then Exit Sub

        ' BestFit takes the smaller of the width and height ratios, with a 10-pixel margin.
        ' Example: client 800x600 and image 1590x1190 give min(800/1600, 600/1200) = 0.5.
        If [Option] = ImageFit.BestFit Then
            Dim ClientRC As Rectangle = Me.ClientRectangle
            ImgFit = ImageFit.BestFit
            ' A shown scrollbar is counted back in (16 pixels) so the fit is computed for the area
            ' available once the scrollbars go away.
            If Me.VScroll Then ClientRC.Width += 16
            If Me.HScroll Then ClientRC.Height += 16
            Zoom = Math.Min(CSng(ClientRC.Width) / (DisplayedBitmap.Width + 10), CSng(ClientRC.Height) / (DisplayedBitmap.Height + 10))

            If Repaint Then UpdateZoom()

        End If

        ' FitToWidth ignores the height and leaves a 50-pixel margin. Example: client width 1000
        ' and image width 1950 give Zoom 0.5.
        If [Option] = ImageFit.FitToWidth Then
            Dim ClientRC As Rectangle = Me.ClientRectangle
            ImgFit = ImageFit.FitToWidth
            If Me.VScroll Then ClientRC.Width += 16
            If Me.HScroll Then ClientRC.Height += 16
            Zoom = CSng(ClientRC.Width) / (DisplayedBitmap.Width + 50)

            If Repaint Then UpdateZoom()

        End If

        ' Original size is Zoom 1, which OnPaint draws through its ARGB-copy branch.
        If [Option] = ImageFit.OriginalSize Then
            ImgFit = ImageFit.OriginalSize
            Zoom = 1
            If Repaint Then UpdateZoom()
        End If
    End Sub

    ''' <summary>
    ''' Turns the shown page 90 degrees clockwise and moves every annotation with it. The result is
    ''' kept in the page table for multipage images, stored in the undo history and reported through
    ''' ImageModified.
    ''' </summary>
    Public Sub RotateRight()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        'Proceed to the rotation case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Under Mono a 24-bit bitmap that has been drawn cannot be turned in place: a copy is turned.
        DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)

        ' Both branches turn the bitmap. The multipage branch also copies it into the table so the
        ' turn survives a page change and is used by export.
        If IsMultipage = True Then
            'Multipage
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            UpdateNewImage()
        End If

        ' Rotate Annotations

        If drawingObjects.Count > 0 Then
            Dim i As Integer = 0
            Dim DegreeRotation As Integer = 0
            Dim xposition As Integer = 0
            Dim yposition As Integer = 0
            Dim Pos As Point
            Dim AnnObj As GraphicObject

            ' Annotation positions follow the pixels: (x, y) becomes (newWidth - y, x), where
            ' newWidth is the width after turning, the old height. Example: in a 200x100 page,
            ' (30,10) becomes (100-10, 30) = (90,30).
            For i = 0 To drawingObjects.Count - 1

                ' Rotated 90 degress clockwise
                AnnObj = drawingObjects.Item(i)
                DegreeRotation = CInt(AnnObj.Rotation)
                Pos = AnnObj.GetPosition
                xposition = Pos.X
                yposition = Pos.Y

                ' Angles are kept in 0 to 359: 270 + 90 = 360 is stored as 0, and 300 + 90 = 390
                ' becomes 30 through the Else branch.
                If DegreeRotation + 90 <= 360 Then
                    Pos.Y = xposition
                    Pos.X = DisplayedBitmap.Width - yposition
                    AnnObj.SetPosition(Pos)

                    If DegreeRotation + 90 = 360 Then
                        AnnObj.Rotation = 0
                    Else
                        AnnObj.Rotation = DegreeRotation + 90
                    End If
                Else
                    Pos.Y = xposition
                    Pos.X = DisplayedBitmap.Width - yposition
                    AnnObj.SetPosition(Pos)
                    AnnObj.Rotation = DegreeRotation + 90 - 360
                End If

            Next
        End If

        ' Multipage images copy the moved annotations into the page slot here; a single-page image
        ' keeps its slot as it was.
        If IsMultipage Then
            Me.UpdateAnnotations(SelectedPage, drawingObjects)
        End If

        ' A clone goes to the history, so later in-place changes to DisplayedBitmap cannot alter
        ' the stored step.
        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))

        RaiseEvent ImageModified(SelectedPage, False)

    End Sub

    ''' <summary>
    ''' Turns the page 90 degrees counter-clockwise, done as 180 followed by 90 clockwise, and moves
    ''' the annotations to match.
    ''' </summary>
    Public Sub RotateLeft()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Proceed to the rotation case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Under Mono a 24-bit bitmap that has been drawn cannot be turned in place: a copy is turned.
        DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)

        ' 180 degrees then 90 clockwise adds up to 270 clockwise, which is 90 counter-clockwise.
        If IsMultipage = True Then
            'Multipage
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            UpdateNewImage()
        End If

        'Rotate Annotations
        'Rotated 90 degress counter-clockwise

        If drawingObjects.Count > 0 Then

            Dim i As Integer = 0
            Dim DegreeRotation As Integer = 0
            Dim xposition As Integer = 0
            Dim yposition As Integer = 0
            Dim Pos As Point
            Dim AnnObj As GraphicObject

            ' Positions map (x, y) to (y, newHeight - x), where newHeight is the old width.
            ' Example: in a 200x100 page, (30,10) becomes (10, 200-30) = (10,170).
            For i = 0 To drawingObjects.Count - 1
                AnnObj = drawingObjects.Item(i)
                DegreeRotation = CInt(AnnObj.Rotation)
                Pos = AnnObj.GetPosition
                xposition = Pos.X
                yposition = Pos.Y

                ' Angles stay in 0 to 359: 90 - 90 = 0 is kept, while 30 - 90 = -60 becomes 300.
                If DegreeRotation - 90 >= 0 Then
                    Pos.Y = DisplayedBitmap.Height - xposition
                    Pos.X = yposition
                    AnnObj.SetPosition(Pos)
                    AnnObj.Rotation = DegreeRotation - 90
                Else
                    Pos.Y = DisplayedBitmap.Height - xposition
                    Pos.X = yposition
                    AnnObj.SetPosition(Pos)
                    AnnObj.Rotation = DegreeRotation - 90 + 360
                End If
            Next
        End If

        If IsMultipage Then
            Me.UpdateAnnotations(SelectedPage, drawingObjects)
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

    End Sub

    ''' <summary>
    ''' Turns the page 180 degrees and mirrors every annotation position through the centre.
    ''' </summary>
    Public Sub Flip()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        'Proceed to the rotation in case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Under Mono a 24-bit bitmap that has been drawn cannot be turned in place: a copy is turned.
        DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)

        ' Rotate180FlipNone turns the page upside down; it does not mirror it.
        If IsMultipage = True Then
            'Multipage
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            UpdateNewImage()
        End If

        ' Rotate Annotations
        If drawingObjects.Count > 0 Then
            Dim i As Integer = 0
            Dim DegreeRotation As Integer = 0
            Dim xposition As Integer = 0
            Dim yposition As Integer = 0
            Dim Pos As Point
            Dim AnnObj As GraphicObject

            For i = 0 To drawingObjects.Count - 1

                AnnObj = drawingObjects.Item(i)
                DegreeRotation = CInt(AnnObj.Rotation)
                Pos = AnnObj.GetPosition
                xposition = Pos.X
                yposition = Pos.Y

                ' Positions map (x, y) to (width - x, height - y): in a 200x100 page (30,10)
                ' becomes (170,90). Angles: 180 + 180 = 360 is stored as 0, and 200 + 180 = 380
                ' becomes 20.
                If DegreeRotation + 180 <= 360 Then
                    Pos.Y = DisplayedBitmap.Height - yposition
                    Pos.X = DisplayedBitmap.Width - xposition
                    AnnObj.SetPosition(Pos)
                    If DegreeRotation + 180 = 360 Then
                        AnnObj.Rotation = 0
                    Else
                        AnnObj.Rotation = DegreeRotation + 180
                    End If
                Else
                    Pos.Y = DisplayedBitmap.Height - yposition
                    Pos.X = DisplayedBitmap.Width - xposition
                    AnnObj.SetPosition(Pos)
                    AnnObj.Rotation = DegreeRotation + 180 - 360
                End If
            Next
        End If

        If IsMultipage Then
            Me.UpdateAnnotations(SelectedPage, drawingObjects)
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

    End Sub

    ''' <summary>
    ''' Mirrors the page left to right. Annotation positions and angles are not changed.
    ''' </summary>
    Public Sub Mirror()
        'Mirror Image 
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        'Proceed to the flip case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Under Mono a 24-bit bitmap that has been drawn cannot be turned in place: a copy is turned.
        DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)

        ' RotateNoneFlipX mirrors across the vertical axis.
        If IsMultipage = True Then
            'Multipage
            DisplayedBitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            DisplayedBitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

    End Sub

    ''' <summary>
    ''' Moves to the next page of a multipage image. The edited copy in the table is used when one
    ''' exists, otherwise the page is taken from OriginalBitmap again. The fit mode is reapplied,
    ''' the page's annotations are loaded and the page is added to the undo history.
    ''' </summary>
    Public Sub NextPage()
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()

        ' Nothing happens on a single-page image or on the last page, apart from the reset above.
        If DisplayedBitmap Is Nothing Then Exit Sub
        If IsMultipage = False Then Exit Sub
        If SelectedPage < N_Pages - 1 Then
            SelectedPage = SelectedPage + 1
            'Display

            Dim index_Image As Integer = VerifyImage(SelectedPage)

            ' -1 means the page has never been edited, so it is extracted from the original
            ' bitmap.
            If index_Image = -1 Then
                DisplayedBitmap.Dispose()
                DisplayedBitmap = Managing.GetSpecificPage(OriginalBitmap, SelectedPage)
                FitTo(ImgFit, True)
            Else
                DisplayedBitmap.Dispose()
                DisplayedBitmap = GetUpdatedImage(index_Image)
                FitTo(ImgFit, True)
            End If

            ' The shown list is emptied first. If the page's slot is Nothing it stays empty;
            ' otherwise it is replaced by a fresh copy of the slot.
            SelectedObject = Nothing
            DeleteAllObjects()

            ' A separate collection is loaded so clearing the shown list on a later page change
            ' does not empty the table slot.
            Dim index_Ann As Integer = VerifyAnnotations(SelectedPage)

            If index_Ann <> -1 Then
                drawingObjects = GetUpdatedAnnotations(SelectedPage)
            End If

            ' Each history entry records its page number, which Undo and Redo use to put the image
            ' back into the right table slot.
            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        End If
    End Sub

    ''' <summary>
    ''' Mirror of NextPage: goes back one page unless page 0 is already shown.
    ''' </summary>
    Public Sub PreviousPage()
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()

        If DisplayedBitmap Is Nothing Then Exit Sub
        If IsMultipage = False Then Exit Sub
        If SelectedPage > 0 Then
            SelectedPage = SelectedPage - 1
            'Display

            Dim index_Image As Integer = VerifyImage(SelectedPage)

            If index_Image = -1 Then
                DisplayedBitmap.Dispose()
                DisplayedBitmap = Managing.GetSpecificPage(OriginalBitmap, SelectedPage)
                FitTo(ImgFit, True)
            Else
                DisplayedBitmap.Dispose()
                DisplayedBitmap = GetUpdatedImage(index_Image)
                FitTo(ImgFit, True)
            End If

            SelectedObject = Nothing
            DeleteAllObjects()

            Dim index_Ann As Integer = VerifyAnnotations(SelectedPage)

            If index_Ann <> -1 Then
                drawingObjects = GetUpdatedAnnotations(SelectedPage)
            End If


            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        End If
    End Sub

    ''' <summary>
    ''' Shows page Page of a multipage image. Reached through the Page property, which has already
    ''' checked the range and set SelectedPage.
    ''' </summary>
    Private Sub DisplaySelectedPage(ByVal Page As Integer)


        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If IsMultipage = False Then Exit Sub
        ' The range test uses SelectedPage, which the Page setter has set to the same value as the
        ' argument.
        If SelectedPage >= 0 And SelectedPage <= N_Pages - 1 Then
            'Display
            Dim index_Image As Integer = VerifyImage(Page)

            If index_Image = -1 Then
                DisplayedBitmap.Dispose()
                DisplayedBitmap = Managing.GetSpecificPage(OriginalBitmap, Page)
                FitTo(ImgFit, True)
            Else
                DisplayedBitmap.Dispose()
                DisplayedBitmap = GetUpdatedImage(index_Image)
                FitTo(ImgFit, True)
            End If


            SelectedObject = Nothing
            DeleteAllObjects()

            Dim index_Ann As Integer = VerifyAnnotations(SelectedPage)

            If index_Ann <> -1 Then
                drawingObjects = GetUpdatedAnnotations(SelectedPage)
            End If

            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))

        End If
    End Sub

#End Region

#Region " Glass Functions "

    ''' <summary>
    ''' Opens the magnifier: the shown image is redrawn at its on-screen size into tmpBitmap, and
    ''' the glass window is placed as a child at the control's top-left. Pwidth and Pheight come
    ''' from the last paint, so the control must have painted at least once.
    ''' </summary>
    Public Sub OpenGlass()
        'Turn on the glass functions

        If DisplayedBitmap Is Nothing Then Exit Sub
        If IsGlassEnabled = False Then Exit Sub


        'Get the picture and draw it on the working surface
        tmpBitmap = New Bitmap(Pwidth, Pheight)
        tmpBitmap.SetResolution(96, 96)
        Dim g As Graphics = Graphics.FromImage(tmpBitmap)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(DisplayedBitmap, New Rectangle(0, 0, Pwidth, Pheight))
        g.Dispose()

        ' A closed glass window may have been disposed, so a new one is made in that case as well
        ' as when none exists.
        If frame Is Nothing Then
            frame = New Manager.frmGlass
        ElseIf frame.IsDisposed Then
            frame = New Manager.frmGlass
        End If


        frame.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        ' TopLevel False is what lets a form be added to Controls as a child window.
        frame.TopLevel = False
        frame.Location = New Point(0, 0)
        frame.Visible = True
        Me.Controls.Add(frame)
        frame.BringToFront()

        ' Auto-scrolling is off while the glass is open; CloseGlass turns it back on.
        Me.AutoScroll = False
        Me.Cursor = Cursors.Cross
        frame.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Closes the magnifier if it is open, then sets IsGlassEnabled back to False, turns
    ''' auto-scroll on and restores the default cursor. Almost every public operation calls it.
    ''' </summary>
    Public Sub CloseGlass()
        'Turn off the glass functions
        If Not frame Is Nothing Then
            If Not frame.IsDisposed Then

                frame.Close()


            End If
        End If
        ' Because the flag is cleared, EnabledGlass must be set again before the next OpenGlass.
        IsGlassEnabled = False
        Me.AutoScroll = True
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#End Region

#Region " Internal Functions "

#Region " Glass Functions "

    ''' <summary>
    ''' Copies the area around the cursor out of tmpBitmap, magnified by frame.Zoom, into the glass
    ''' window's picture.
    ''' </summary>
    Private Sub RepaintCroppedPicture()
        'While dragging, repaint it surface always that
        'mouse is moved

        If IsGlassEnabled = False Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        If tmpBitmap Is Nothing Then Exit Sub

        ' The output bitmap matches the picture's current size, so resizing the glass changes the
        ' area shown.
        tmpImgWidth = frame.pic.Width
        tmpImgHeight = frame.pic.Height

        Dim bmp As New Bitmap(tmpImgWidth, tmpImgHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        ' The source rectangle starts 50 pixels above and left of the cursor, in image
        ' coordinates, shifted by tempZoom, and spans the picture size divided by frame.Zoom.
        ' Example: picture 200x200, zoom 2, mouse (350,250), Px 300, Py 200, tempZoom 20 give
        ' source (20,20) of size 100x100.
        g.DrawImage(tmpBitmap, New Rectangle(0, 0, tmpImgWidth, tmpImgHeight), MouseX - 50 - Px + tempZoom, MouseY - 50 - Py + tempZoom, CInt(tmpImgWidth / frame.Zoom), CInt(tmpImgHeight / frame.Zoom), GraphicsUnit.Pixel)

        g.Dispose()
        ' The old image is disposed only after the new one is assigned, so the picture never
        ' refers to a disposed bitmap.
        Dim previous As Image = frame.pic.Image
        frame.pic.Image = bmp
        If previous IsNot Nothing Then previous.Dispose()

    End Sub

#End Region

#Region " General Functions "

    ''' <summary>
    ''' Returns the live DisplayedBitmap, not a copy, or Nothing when no image is loaded. The
    ''' control keeps drawing and editing this object.
    ''' </summary>
    Public Function GetDisplayedImage() As Bitmap
        If DisplayedBitmap Is Nothing Then Exit Function
        Return DisplayedBitmap
    End Function


    ''' <summary>
    ''' Drops both bitmaps and the undo manager and repaints an empty control. The page tables,
    ''' annotation list and file name are left as they are.
    ''' </summary>
    Public Sub Close()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Close the image and release all resources
        OriginalBitmap = Nothing
        DisplayedBitmap = Nothing
        ' Undo and Redo check modManager for Nothing, so they do nothing after Close.
        modManager = Nothing

        Me.Invalidate()

        ' Forces collection so the released bitmaps free their memory.
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

#End Region

#Region " Selection Functions "
    ''' <summary>
    ''' Draws the selection frame as a reversible dashed rectangle in screen coordinates. Drawing
    ''' the same rectangle twice restores the screen, which is how the drag erases its last frame.
    ''' </summary>
    Private Sub DrawSelectionFrame(ByVal g As Graphics)
        'Draws a selection frame on the screen

        Dim pt1 As Point = startW
        Dim pt2 As Point = endW
        NormalizePoints(pt1, pt2)

        ' Inclusive size from the normalised screen points: startW (500,400) and endW (450,420)
        ' give a 51 by 21 rectangle at (450,400).
        Dim R As New Rectangle( _
            pt1.X, pt1.Y, pt2.X - pt1.X + 1, pt2.Y - pt1.Y + 1)

        ' Draw the reversible frame.
        ControlPaint.DrawReversibleFrame(R, Color.White, FrameStyle.Dashed)

    End Sub

    ''' <summary>
    ''' The point of the image under the control's point pt, kept inside the image, and where that
    ''' image point stands on the screen, for ControlPaint.DrawReversibleFrame.
    ''' </summary>
    Private Sub GetImageAndScreenPoints(ByVal pt As Point, ByRef imagePoint As Point, ByRef screenPoint As Point)
        ' Example: pt (350,260), Px 300, Py 200, Zoom 0.5 give image point (100,120). Values
        ' outside the image are clamped to 0 through Width-1 or Height-1, so the frame stops at
        ' the image edge.
        imagePoint.X = CInt(Math.Min(Math.Max((pt.X - Px) / Zoom, 0), DisplayedBitmap.Width - 1))
        imagePoint.Y = CInt(Math.Min(Math.Max((pt.Y - Py) / Zoom, 0), DisplayedBitmap.Height - 1))
        ' The clamped image point is mapped back to control coordinates and then to the screen, so
        ' the frame lines up with image pixels.
        screenPoint = Me.PointToScreen(New Point(CInt(imagePoint.X * Zoom + Px), CInt(imagePoint.Y * Zoom + Py)))
    End Sub

    ''' <summary>
    ''' Puts the smaller X and Y in pt1 and the larger in pt2. Example: (10,40) and (30,5) become
    ''' (10,5) and (30,40).
    ''' </summary>
    Private Sub NormalizePoints(ByRef pt1 As Point, ByRef pt2 As Point)
        ' Sort the two points so pt1 contains the point with the
        ' smaller X and Y coordinates and pt2 contains the point
        ' with the larger coordinates.
        Dim p1 As Point = pt1
        Dim p2 As Point = pt2
        ' Copies p1 and p2 are taken first, because pt1 is overwritten before pt2's values are
        ' computed.
        pt1.X = Math.Min(p1.X, p2.X)
        pt1.Y = Math.Min(p1.Y, p2.Y)
        pt2.X = Math.Max(p1.X, p2.X)
        pt2.Y = Math.Max(p1.Y, p2.Y)
    End Sub


#End Region

#Region " MultiPage Functions "

    ''' <summary>
    ''' Appends pages StartPage to EndPage (zero-based) of another TIFF to the end of the loaded
    ''' TIFF file on disk. The page tables then get one empty slot per page added, the annotation
    ''' files are saved and the undo history is cleared. The shown image is not reloaded.
    ''' </summary>
    Public Sub AppendPage(ByVal New_Filename As String, ByVal StartPage As Integer, ByVal EndPage As Integer)
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()
        'Appends one or more pages to the end of a multipage file
        If New_Filename = "" Then Exit Sub
        ' A reversed range such as 4 to 2 is refused.
        If Not StartPage <= EndPage Then Exit Sub


        If Not OriginalBitmap Is Nothing Then

            ' Demo mode shows the message and stops without appending anything.
            If v_init Then
                MsgBox("This function is limited in the demo mode!" & vbCrLf & "Only the first page will be appended." & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
                StartPage = 1
                EndPage = 1
                Exit Sub
            End If


            Dim Var_Filetype_Ori As Integer = -1
            Dim Var_Filetype_New As Integer = -1
            Dim totalpages As Integer = 0
            ' FileName is the property that returns ImageFileName. Both files must be TIFF for the
            ' append to run.
            Var_Filetype_Ori = FreeImage.GetFileType(FileName, 0)
            Var_Filetype_New = FreeImage.GetFileType(New_Filename, 0)

            If Var_Filetype_Ori = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF And Var_Filetype_New = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF Then

                'Everything its all right, now let's append the page
                Dim targetBitmap As UInt32 = 0  'The open file that takes the pages
                Dim sourceBitmap As UInt32 = 0  'The open file the pages come from
                Dim lockedPage As UInt32 = 0    'A page of the source, locked while it is copied
                ' FreeImage's OpenMultiBitmap arguments are: format, file, create new, read-only,
                ' keep cache in memory, flags. The target is opened writable and the source
                ' read-only.
                targetBitmap = FreeImage.OpenMultiBitmap(Var_Filetype_Ori, FileName, False, False, True, 0)
                sourceBitmap = FreeImage.OpenMultiBitmap(Var_Filetype_New, New_Filename, False, True, True, 0)

                'Tests
                If targetBitmap = 0 Or sourceBitmap = 0 Then
                    If targetBitmap <> 0 Then FreeImage.CloseMultiBitmap(targetBitmap, 0)
                    If sourceBitmap <> 0 Then FreeImage.CloseMultiBitmap(sourceBitmap, 0) : Exit Sub
                Else

                    totalpages = FreeImage.GetPageCount(sourceBitmap)
                    Dim i As Integer = 0

                    'Next Tests
                    If EndPage > totalpages - 1 Then
                        ' EndPage must be a real source page index: for a 3-page source the
                        ' largest accepted value is 2. Both files are closed before leaving.
                        FreeImage.CloseMultiBitmap(sourceBitmap, 0)
                        FreeImage.CloseMultiBitmap(targetBitmap, 0)
                        Exit Sub
                    End If

                    'Now Let's do Append Page
                    For i = StartPage To EndPage
                        ' Each page is locked, appended and unlocked with changed = False, so the
                        ' source file stays as it was.
                        lockedPage = FreeImage.LockPage(sourceBitmap, i)
                        FreeImage.AppendPage(targetBitmap, lockedPage)
                        FreeImage.UnlockPage(sourceBitmap, lockedPage, False)
                    Next
                    ' Closing the target writes the new pages into the file.
                    FreeImage.CloseMultiBitmap(sourceBitmap, 0)
                    FreeImage.CloseMultiBitmap(targetBitmap, 0)

                    ' The loop below adds pages_added + 1 slots, one per page copied: Start 2 and
                    ' End 4 give 2, so three slots.
                    Dim pages_added As Integer = 0
                    If StartPage = EndPage Then
                        pages_added = 0
                    Else
                        pages_added = EndPage - StartPage
                    End If

                    'Update the Array
                    For i = 0 To pages_added Step 1
                        ' Both tables grow together so every page keeps a matching image slot and
                        ' annotation slot.
                        arrManagment.Add(Nothing)
                        arrAnnotations.Add(Nothing)
                    Next

                    ' Called once the tables have their new length.
                    Managing.Save_Annotations(ImageFileName)
                    ' Cleared because the stored steps were taken before the file changed.
                    modManager.Clear_Table()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts source pages StartPage to EndPage so the first lands at index Begin_At of the loaded
    ''' TIFF. Source page i goes to Begin_At + i - StartPage: Start 2, End 4, Begin_At 1 put pages
    ''' 2, 3, 4 at 1, 2, 3. The tables shift to match and the annotation files are rewritten.
    ''' </summary>
    Public Sub InsertPage(ByVal New_Filename As String, ByVal StartPage As Integer, ByVal EndPage As Integer, ByVal Begin_At As Integer)
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()
        'Inserts one or more pages at a specified pages of a Selected File
        If New_Filename = "" Then Exit Sub
        If Not StartPage <= EndPage Then Exit Sub
        ' Not applies to each comparison. For a multipage file Begin_At must be at most N_Pages-1
        ' (with 5 pages, 5 is refused and 4 accepted). With N_Pages 0 every Begin_At passes.
        If Not Begin_At <= N_Pages - 1 And Not N_Pages = 0 Then Exit Sub

        If Not OriginalBitmap Is Nothing Then

            If v_init Then
                MsgBox("This function is limited in the demo mode!" & vbCrLf & "Only one page will be inserted." & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
                StartPage = 1
                EndPage = 1
                Exit Sub
            End If


            Dim Var_Filetype_Ori As Integer = -1
            Dim Var_Filetype_New As Integer = -1
            Dim totalpages As Integer = 0
            Var_Filetype_Ori = FreeImage.GetFileType(FileName, 0)
            Var_Filetype_New = FreeImage.GetFileType(New_Filename, 0)

            If Var_Filetype_Ori = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF And Var_Filetype_New = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF Then
                'Everything its all right, now let's insert the page

                Dim targetBitmap As UInt32 = 0  'The open file that takes the pages
                Dim sourceBitmap As UInt32 = 0  'The open file the pages come from
                Dim lockedPage As UInt32 = 0    'A page of the source, locked while it is copied

                ' Same open arguments as AppendPage: target writable, source read-only, cache kept
                ' in memory.
                targetBitmap = FreeImage.OpenMultiBitmap(Var_Filetype_Ori, FileName, False, False, True, 0)
                sourceBitmap = FreeImage.OpenMultiBitmap(Var_Filetype_New, New_Filename, False, True, True, 0)

                'Test
                If targetBitmap = 0 Or sourceBitmap = 0 Then
                    If targetBitmap <> 0 Then FreeImage.CloseMultiBitmap(targetBitmap, 0)
                    If sourceBitmap <> 0 Then FreeImage.CloseMultiBitmap(sourceBitmap, 0) : Exit Sub
                Else

                    totalpages = FreeImage.GetPageCount(sourceBitmap)
                    Dim i As Integer = 0

                    'Next Tests
                    If EndPage > totalpages - 1 Then
                        FreeImage.CloseMultiBitmap(sourceBitmap, 0)
                        FreeImage.CloseMultiBitmap(targetBitmap, 0)
                        Exit Sub
                    End If

                    'Now Let's do Insert Page 
                    For i = StartPage To EndPage
                        lockedPage = FreeImage.LockPage(sourceBitmap, i)
                        ' Each copied page goes one position after the one before it, so the
                        ' inserted pages keep their source order.
                        FreeImage.InsertPage(targetBitmap, Begin_At + i - StartPage, lockedPage)
                        FreeImage.UnlockPage(sourceBitmap, lockedPage, False)
                    Next
                    FreeImage.CloseMultiBitmap(sourceBitmap, 0)
                    FreeImage.CloseMultiBitmap(targetBitmap, 0)

                    ' Existing annotation files are deleted before the tables shift, so files for
                    ' the old page order do not stay behind.
                    Managing.Delete_Annotations(ImageFileName)


                    'Update the Array

                    Dim pages_added As Integer = 0
                    If StartPage = EndPage Then
                        pages_added = 0
                    Else
                        pages_added = EndPage - StartPage
                    End If

                    For i = 0 To pages_added Step 1
                        ' Inserting at an index that moves forward keeps the new empty slots in
                        ' order, and pages after them keep their edits and annotations.
                        arrManagment.Insert(Begin_At, Nothing)
                        arrAnnotations.Insert(Begin_At, Nothing)
                        Begin_At += 1
                    Next

                    ' Saved after the tables have their final order.
                    Managing.Save_Annotations(ImageFileName)
                    modManager.Clear_Table()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes one page (zero-based) from the loaded TIFF on disk, removes its image and annotation
    ''' slots, lowers N_Pages and rewrites the annotation files. Demo mode blocks it. The shown
    ''' image is not reloaded.
    ''' </summary>
    Public Sub DeletePage(ByVal Page As Integer)
        'Delete a page of a multipage file
        If v_init Then
            MsgBox("This function is not avaliable in the demo mode!" & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub
        End If

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()
        ' Needs a loaded file name and a multipage image. A negative index is refused.
        If ImageFileName = "" Then Exit Sub
        If Page < 0 Then Exit Sub
        If IsMultipage = False Then Exit Sub

        If Not OriginalBitmap Is Nothing Then

            ' An index past the last page is skipped without a message.
            If Page <= N_Pages - 1 Then


                Dim multiBitmap As UInt32 = 0   ' The open multipage file
                ' Opened as a writable TIFF with the cache in memory. DeletePage takes effect when
                ' the file is closed.
                multiBitmap = FreeImage.OpenMultiBitmap(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF, FileName, False, False, True, 0)
                FreeImage.DeletePage(multiBitmap, Page)

                'Close the MultiBitmap in order to save the changes
                FreeImage.CloseMultiBitmap(multiBitmap, 0)

                ' The old annotation files are removed before the tables are shortened and saved
                ' again under the new page order.
                Managing.Delete_Annotations(ImageFileName)

                'Update the Array
                arrManagment.RemoveAt(Page)
                arrAnnotations.RemoveAt(Page)
                ' N_Pages is lowered with the tables, so the later range checks use the new count.
                N_Pages -= 1

                Managing.Save_Annotations(ImageFileName)
                modManager.Clear_Table()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves page SourcePage to an earlier position TargetPage in the loaded TIFF and reorders the
    ''' image and annotation slots the same way. Demo mode blocks it.
    ''' </summary>
    Public Sub MovePage(ByVal SourcePage As Integer, ByVal TargetPage As Integer)
        'Move a page to another position in a multipage file

        If v_init Then
            MsgBox("This function is not avaliable in the demo mode!" & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub
        End If

        Dim Selected As Integer = SourcePage
        Dim Target As Integer = TargetPage

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()
        If ImageFileName = "" Then Exit Sub
        If Page < 0 Then Exit Sub
        If IsMultipage = False Then Exit Sub
        ' Together with the next test this lets only moves to a strictly earlier index through:
        ' Target 1 from Selected 3 is accepted, Target 4 from 3 is refused.
        If Not Target <= Selected Then Exit Sub
        ' Both indices must lie within 0 to N_Pages-1, and they must differ.
        If Target = Selected Or Target < 0 Or Target > N_Pages - 1 Or Selected < 0 Or Selected > N_Pages - 1 Then Exit Sub

        If Not OriginalBitmap Is Nothing Then


            Dim multiBitmap As UInt32 = 0   ' The open multipage file
            ' Opened by ImageFileName, the same path the FileName property returns.
            multiBitmap = FreeImage.OpenMultiBitmap(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF, ImageFileName, False, False, True, 0)

            'Test
            If multiBitmap = 0 Then Exit Sub

            ' The page is moved inside the open multibitmap; closing it below writes the new order
            ' to the file.
            FreeImage.MovePage(multiBitmap, Selected, Target)

            'Close the MultiBitmap in order to save the changes
            FreeImage.CloseMultiBitmap(multiBitmap, 0)


            Managing.Delete_Annotations(ImageFileName)
            ' The moving page's edited image and annotations are captured before its slots are
            ' removed, then put back in at Target.
            Dim m_bit As Bitmap = Nothing
            ' GetUpdatedAnnotations returns a separate collection, so removing the slot below does
            ' not lose these annotations.
            Dim m_ann As Annotations.GraphicObjectCollection = GetUpdatedAnnotations(Selected)
            m_bit = GetUpdatedImage(Selected)

            'Update the Array
            arrManagment.RemoveAt(Selected)
            arrAnnotations.RemoveAt(Selected)

            ' An edited page is reinserted as a clone and the captured copy is disposed. An
            ' unedited page keeps Nothing, so it is read from the original later.
            If Not m_bit Is Nothing Then
                arrManagment.Insert(Target, m_bit.Clone)
                m_bit.Dispose()
                m_bit = Nothing
            Else
                arrManagment.Insert(Target, Nothing)
            End If

            ' A placeholder is inserted first; UpdateAnnotations then fills it with a collection
            ' holding the captured annotations.
            arrAnnotations.Insert(Target, Nothing)

            UpdateAnnotations(Target, m_ann)
            Managing.Save_Annotations(ImageFileName)
            modManager.Clear_Table()

        End If
    End Sub

    ''' <summary>
    ''' Returns the page count of any TIFF file without loading it into the control. It returns 0
    ''' for a file that is not TIFF or cannot be opened.
    ''' </summary>
    Public Function GetPageCount(ByVal Filename As String) As Integer
        'Get the number of pages from a multipage image
        'Open a new multibitmap
        Dim m_bitmap As UInt32 = 0
        Dim Var_Filetype As Integer = -1
        Dim pages As Integer = 0
        Var_Filetype = FreeImage.GetFileType(Filename, 0)

        ' Exit Function returns the Integer default, 0.
        If Not Var_Filetype = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF Then Exit Function


        m_bitmap = FreeImage.OpenMultiBitmap(Var_Filetype, Filename, False, True, True, 0)


        ' The file is opened read-only, so counting never changes it.
        If m_bitmap = 0 Then Exit Function
        pages = FreeImage.GetPageCount(m_bitmap)
        FreeImage.CloseMultiBitmap(m_bitmap, 0)

        Return pages
    End Function


#End Region

#Region " Filter Functions "

    ''' <summary>
    ''' Median filter with the given window size (default 3). It works through Filters.MedianFilter,
    ''' not the shared Filters engine. The result replaces the shown page, is copied into the table
    ''' for multipage images and is stored in the undo history.
    ''' </summary>
    Public Sub Filter_Median(Optional ByVal Size As Integer = 3)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        Dim filter As Filters.MedianFilter
        'Proceed to the filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        'Do Task

        filter = New Filters.MedianFilter(Me)
        ' Size sets the median window; 3 by default.
        filter.Size = Size
        ' Apply gets a clone, so DisplayedBitmap is not changed in place.
        Dim tmp_Bitmap As Bitmap = filter.Apply(DisplayedBitmap.Clone)
        If Not tmp_Bitmap Is Nothing Then DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))

        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Removes page borders through Borders. It does not reset selection, annotation modes or the
    ''' glass. Any exception is caught, so a failed run adds no undo step and raises no event.
    ''' </summary>
    Public Sub RemoveBorders()
        'Init Task
        ' Create the filter
        Dim filter As Borders
        'Proceed to the Border Removal case the image is valid
        Try
            If DisplayedBitmap Is Nothing Then Exit Sub

            'Do Task
            filter = New Borders
            ' apply the filter
            DisplayedBitmap = filter.RemoveBorders(CType(DisplayedBitmap.Clone, Bitmap))

            ' As in the other edits, multipage results are copied into the page table.
            If IsMultipage = True Then
                'Multipage
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()
            Else
                'Single page 
                UpdateNewImage()
            End If

            ' Recorded only when every earlier step succeeded, since an exception jumps past this
            ' line.
            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
            RaiseEvent ImageModified(SelectedPage, False)

            GC.WaitForPendingFinalizers()
            GC.Collect()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Scales the page by a factor with bicubic sampling and keeps its dpi. It is refused while the
    ''' page has annotations, whose positions are in image pixels.
    ''' </summary>
    Public Sub ResizeImage(ByVal ImageZoom As Single)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Init Task
        Dim NewImageWidth As Integer = 0
        Dim NewImageHeight As Integer = 0
        'Proceed to the resize in case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Any annotation on the page blocks the resize.
        If drawingObjects.Count > 0 Then Exit Sub

        Dim m_Bitmap As Bitmap
        ' Images that are not 1bpp are redrawn to 24bpp first. A 1bpp image is cloned and then
        ' drawn onto the new surface, which is not indexed.
        If DisplayedBitmap.PixelFormat <> Imaging.PixelFormat.Format1bppIndexed Then
            m_Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        Else
            m_Bitmap = CType(DisplayedBitmap.Clone, Bitmap)
        End If

        ' Example: 1000x800 at 0.5 gives 500x400. Conversion to Integer rounds half to even, so
        ' 333 x 0.5 = 166.5 becomes 166.
        NewImageWidth = m_Bitmap.Width * ImageZoom
        NewImageHeight = m_Bitmap.Height * ImageZoom

        'Do Task

        'Lets to Draw the New Resized image
        Dim tmpBitmap As New Bitmap(NewImageWidth, NewImageHeight)
        ' Copying the dpi keeps the page's physical size at the source resolution, so a half-size
        ' image prints half as large.
        tmpBitmap.SetResolution(m_Bitmap.HorizontalResolution, m_Bitmap.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(tmpBitmap)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(m_Bitmap, 0, 0, NewImageWidth, NewImageHeight)
        g.Dispose()

        ' The clone is kept and tmpBitmap is disposed further down.
        DisplayedBitmap = CType(tmpBitmap.Clone, Bitmap)

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        m_Bitmap.Dispose()
        m_Bitmap = Nothing
        tmpBitmap.Dispose()
        tmpBitmap = Nothing

        ' The history stores a copy of the resized page.
        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Resizes to an exact width and height, without keeping the aspect ratio. It is also refused
    ''' while the page has annotations.
    ''' </summary>
    Public Sub ResizeImage(ByVal ImageWidth As Integer, ByVal ImageHeight As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Init Task

        'Proceed to the resize in case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Any annotation on the page blocks the resize.
        If drawingObjects.Count > 0 Then Exit Sub

        Dim m_Bitmap As Bitmap
        If DisplayedBitmap.PixelFormat <> Imaging.PixelFormat.Format1bppIndexed Then
            m_Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        Else
            m_Bitmap = CType(DisplayedBitmap.Clone, Bitmap)
        End If

        'Do Task

        'Lets to Draw the New Resized image
        Dim FinalBitmap As New Bitmap(ImageWidth, ImageHeight)
        ' The dpi is copied unchanged, so the physical size changes with the pixel count.
        FinalBitmap.SetResolution(m_Bitmap.HorizontalResolution, m_Bitmap.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(FinalBitmap)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(m_Bitmap, 0, 0, ImageWidth, ImageHeight)
        g.Dispose()

        DisplayedBitmap = CType(FinalBitmap.Clone, Bitmap)

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        m_Bitmap.Dispose()
        m_Bitmap = Nothing
        FinalBitmap.Dispose()
        FinalBitmap = Nothing

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Crops the page to the area that holds dark pixels, found by scanning every pixel of a 32-bit
    ''' copy. A page with nothing dark is left unchanged. Refused while the page has annotations.
    ''' </summary>
    Public Sub AutoCropImage()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Init Task

        'Proceed the auto-crop image in case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Any annotation on the page blocks the crop.
        If drawingObjects.Count > 0 Then Exit Sub

        'Do Task

        Dim orgClr As Color
        ' New Bitmap(Image) produces a 32-bit ARGB copy, which is the 4-bytes-per-pixel layout the
        ' scan below assumes.
        Dim bmp_Clr As New Bitmap(DisplayedBitmap)

        Dim y As Integer = 0
        Dim width As Integer = 0
        Dim height As Integer = 0

        Dim startX As Integer = 0
        Dim startY As Integer = 0
        Dim endX As Integer = 0
        Dim endY As Integer = 0

        bmp_Clr.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)

        'Verify real Image Size
        Dim rect As New Rectangle(0, 0, bmp_Clr.Width, bmp_Clr.Height)
        ' The copy is read through LockBits and Marshal.ReadByte without unsafe code. It is
        ' unlocked right after the scan.
        Dim bmp_Data As BitmapData = bmp_Clr.LockBits(rect, ImageLockMode.ReadOnly, bmp_Clr.PixelFormat)
        For l As Integer = CType(0, Integer) To bmp_Clr.Height - 1 'scan rows from left to right
            For c As Integer = CType(0, Integer) To bmp_Clr.Width - 1 'scan columns down the current row
                ' Byte offset of pixel (c, l): row times Stride plus 4 bytes per column. Example:
                ' Stride 4000, row 2, column 5 give 8020.
                y = l * bmp_Data.Stride + c * 4 'compute pixel position
                orgClr = Color.FromArgb(Runtime.InteropServices.Marshal.ReadByte(bmp_Data.Scan0, y + 2), Runtime.InteropServices.Marshal.ReadByte(bmp_Data.Scan0, y + 1), Runtime.InteropServices.Marshal.ReadByte(bmp_Data.Scan0, y))
                ' A pixel counts as dark only when all three channels are below 250: (249,249,249)
                ' counts, (250,0,0) does not.
                If (orgClr.R < 250 And orgClr.G < 250 And orgClr.B < 250) Then
                    If startX <= 0 And startX < c Then startX = c
                    If c < startX Then startX = c
                    If startY <= 0 And startY < l Then startY = l
                    ' endX and endY end up as the largest column and row that hold a dark pixel.
                    If endX <= bmp_Clr.Width And endX < c Then endX = c
                    If endY <= bmp_Clr.Height And endY < l Then endY = l
                End If
            Next
        Next
        bmp_Clr.UnlockBits(bmp_Data)

        'Crop Image
        width = endX - startX
        ' The width and height are differences with no +1: startX 10 and endX 90 give 80 columns,
        ' 10 through 89.
        height = endY - startY
        ' A page without a dark pixel has nothing to crop to.
        If width <= 0 Or height <= 0 Then
            bmp_Clr.Dispose()
            Exit Sub
        End If

        'Lets to Draw the New Cropped image
        Dim tmpBitmap As New Bitmap(width, height)
        tmpBitmap.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(tmpBitmap)
        ' Copies the chosen area of the 32-bit copy into a new bitmap with the page's dpi.
        g.DrawImage(bmp_Clr, New Rectangle(0, 0, tmpBitmap.Width, tmpBitmap.Height), startX, startY, tmpBitmap.Width, tmpBitmap.Height, GraphicsUnit.Pixel)

        bmp_Clr.Dispose()
        g.Dispose()

        ' The clone becomes the page. tmpBitmap is a local that hides the field of the same name
        ' and is not disposed here.
        DisplayedBitmap = CType(tmpBitmap.Clone, Bitmap)

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Crops to the finished selection. Only the mouse-up handler calls it, while SetCropSelection
    ''' is on. Refused while the page has annotations.
    ''' </summary>
    Private Sub CropImage()

        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Init Task

        'Proceed to the crop image in case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Any annotation on the page blocks the crop.
        If drawingObjects.Count > 0 Then Exit Sub


        ' Both flags are needed: the mouse-up handler sets HasSelection just before calling here.
        If IsCropping = True And HasSelection = True Then
            'Do Task

            'Lets to Draw the New Cropped image
            Dim tmpBitmap As New Bitmap(ends.X - start.X + 1, ends.Y - start.Y + 1)
            ' start and ends were normalised by the mouse-up handler, so this size equals
            ' Selection_Rectangle's inclusive size.
            tmpBitmap.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)
            Dim g As Graphics = Graphics.FromImage(tmpBitmap)
            ' The area copied starts at Selection_Rectangle's corner, for example 5 by 3 pixels
            ' from (5,5).
            g.DrawImage(DisplayedBitmap, New Rectangle(0, 0, tmpBitmap.Width, tmpBitmap.Height), Selection_Rectangle.X, Selection_Rectangle.Y, tmpBitmap.Width, tmpBitmap.Height, GraphicsUnit.Pixel)
            g.Dispose()

            DisplayedBitmap = CType(tmpBitmap.Clone, Bitmap)
            tmpBitmap.Dispose()
            tmpBitmap = Nothing

            ' Cropping consumes the selection, so the next left-drag starts a new one.
            IsCropping = False
            HasSelection = False

            If IsMultipage = True Then
                'Multipage
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()
            Else
                'Single page 
                UpdateNewImage()
            End If

            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
            RaiseEvent ImageModified(SelectedPage, False)

            GC.WaitForPendingFinalizers()
            GC.Collect()

            HasSelection = False
            IsCropping = False
            ' The selection and the shown list are cleared; the page's table slot is not touched.
            SelectedObject = Nothing
            DeleteAllObjects()
        End If
    End Sub

    ''' <summary>
    ''' Paints the selected rectangle white on a 24-bit copy of the page. Without a selection it
    ''' only leaves the crop and annotation modes and closes the glass.
    ''' </summary>
    Public Sub ClearSelection()

        IsCropping = False
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        If DisplayedBitmap Is Nothing Then Exit Sub

        ' Needs a finished selection; Selection_Rectangle is in image pixels.
        If HasSelection = True Then
            Dim g As Graphics
            ' The page becomes 24-bit even if it was indexed, because drawing needs a surface that
            ' is not indexed.
            Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
            g = Graphics.FromImage(tmp_Bitmap)

            ' The fill covers the rectangle's width and height exactly.
            g.FillRectangle(Brushes.White, Selection_Rectangle)
            ' A one-pixel outline on a GDI+ rectangle also covers the column and row just past the
            ' fill's right and bottom edges.
            g.DrawRectangle(Pens.White, Selection_Rectangle)
            g.Dispose()

            DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
            tmp_Bitmap.Dispose()
            tmp_Bitmap = Nothing

            If IsMultipage = True Then
                'Multipage
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()
            Else
                'Single page 
                UpdateNewImage()
            End If

            modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
            RaiseEvent ImageModified(SelectedPage, False)

            GC.WaitForPendingFinalizers()
            GC.Collect()

            HasSelection = False
        End If
    End Sub

    ''' <summary>
    ''' Every Filters-based method follows the same steps: reset modes, create the engine, make a
    ''' 24-bit copy, filter it in place, then swap it in, copy it to the page table, store undo and
    ''' raise ImageModified. When the filter returns False, the page stays as it was and nothing is
    ''' recorded.
    ''' </summary>
    Public Sub Filter_GrayScale()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()


        ' The engine has to exist before Filters.GrayScale is called.
        CreateFilters()

        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Filters always receive a 24-bit copy, so they never work on indexed or 1bpp pixels and
        ' the shown page stays intact if they fail.
        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' A False result exits before any state changes: no undo entry and no event.
        If Not Filters.GrayScale(tmp_Bitmap) Then Exit Sub

        ' A clone of the filtered copy becomes the page, and the copy is disposed.
        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        ' Each filter adds one undo step holding a copy of the new page.
        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Inverts the colours through Filters.Invert, following the same steps as Filter_GrayScale.
    ''' </summary>
    Public Sub Filter_Invert()
        'Init Task

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()

        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        'Do Task
        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' False from the engine leaves the page unchanged.
        If Not Filters.Invert(tmp_Bitmap) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing


        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Changes brightness by Value, which must lie between -100 and 100. Values outside are ignored
    ''' without a message.
    ''' </summary>
    Public Sub Filter_Brightness(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Range check before any work: 150 is refused, -100 and 100 are accepted.
        If Value < -100 Or Value > 100 Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Value is passed to the engine unchanged.
        If Not Filters.Brightness(tmp_Bitmap, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Changes contrast by Value, with the same -100 to 100 limits and the same quiet refusal as
    ''' brightness.
    ''' </summary>
    Public Sub Filter_Contrast(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Out-of-range values exit without change.
        If Value < -100 Or Value > 100 Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        If Not Filters.Contrast(tmp_Bitmap, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Gamma for each channel, each of which must be from 2 to 5. One value out of range refuses
    ''' the whole call.
    ''' </summary>
    Public Sub Filter_Gama(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Checked channel by channel. Red 1 with Green 3 and Blue 3 still does nothing.
        If Red < 2 Or Red > 5 Then Exit Sub
        If Green < 2 Or Green > 5 Then Exit Sub
        If Blue < 2 Or Blue > 5 Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' The three accepted values are passed on unchanged.
        If Not Filters.Gamma(tmp_Bitmap, Red, Green, Blue) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Adds an offset of -255 to 255 to each colour channel. One value out of range cancels the
    ''' call.
    ''' </summary>
    Public Sub Filter_Color(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Checked channel by channel before the copy is made.
        If Red < -255 Or Red > 255 Then Exit Sub
        If Green < -255 Or Green > 255 Then Exit Sub
        If Blue < -255 Or Blue > 255 Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Filters.Color receives the three offsets unchanged.
        If Not Filters.Color(tmp_Bitmap, Red, Green, Blue) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Smoothing with a fixed weight of 1 passed to Filters.Smooth.
    ''' </summary>
    Public Sub Filter_Smooth()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' The weight is fixed here; callers cannot change it.
        If Not Filters.Smooth(tmp_Bitmap, 1) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Gaussian blur with a fixed strength value of 4.
    ''' </summary>
    Public Sub Filter_GaussianBlur()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 4 is passed as the blur parameter.
        If Not Filters.GaussianBlur(tmp_Bitmap, 4) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Mean removal with a fixed parameter of 9.
    ''' </summary>
    Public Sub Filter_MeanRemoval()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 9 is passed to Filters.MeanRemoval.
        If Not Filters.MeanRemoval(tmp_Bitmap, 9) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Sharpening with a fixed parameter of 11.
    ''' </summary>
    Public Sub Filter_Sharpen()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 11 is passed to Filters.Sharpen.
        If Not Filters.Sharpen(tmp_Bitmap, 11) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Laplacian emboss with no parameters.
    ''' </summary>
    Public Sub Filter_EmbossLaplacian()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()

        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Filtered in place on the 24-bit copy.
        If Not Filters.EmbossLaplacian(tmp_Bitmap) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Quick edge detection with no parameters.
    ''' </summary>
    Public Sub Filter_EdgeDetectQuick()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Filtered in place on the 24-bit copy.
        If Not Filters.EdgeDetectQuick(tmp_Bitmap) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Random jitter with a fixed amount of 5.
    ''' </summary>
    Public Sub Filter_RandomJitter()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 5 is passed to Filters.RandomJitter.
        If Not Filters.RandomJitter(tmp_Bitmap, 5) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Swirl distortion with a fixed factor of 0.04. AntiAlias is passed through.
    ''' </summary>
    Public Sub Filter_Swirl(Optional ByVal AntiAlias As Boolean = False)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' The factor 0.04 is fixed; only anti-aliasing can be chosen by the caller.
        If Not Filters.Swirl(tmp_Bitmap, 0.04, AntiAlias) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Sphere distortion with optional anti-aliasing.
    ''' </summary>
    Public Sub Filter_Sphere(Optional ByVal AntiAlias As Boolean = False)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Only the anti-alias flag is passed besides the bitmap.
        If Not Filters.Sphere(tmp_Bitmap, AntiAlias) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Time-warp distortion with a fixed factor of 15 and optional anti-aliasing.
    ''' </summary>
    Public Sub Filter_TimeWrap(Optional ByVal AntiAlias As Boolean = False)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Calls Filters.TimeWarp with 15.
        If Not Filters.TimeWarp(tmp_Bitmap, 15, AntiAlias) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Moire effect with a fixed value of 3.
    ''' </summary>
    Public Sub Filter_Moire()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 3 is passed to Filters.Moire.
        If Not Filters.Moire(tmp_Bitmap, 3) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Water ripple with a fixed wave value of 15 and optional anti-aliasing.
    ''' </summary>
    Public Sub Filter_Water(Optional ByVal AntiAlias As Boolean = False)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 15 and the anti-alias flag are passed on.
        If Not Filters.Water(tmp_Bitmap, 15, AntiAlias) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Pixelation in blocks set by a fixed value of 15. Grid is passed through.
    ''' </summary>
    Public Sub Filter_Pixelate(Optional ByVal Grid As Boolean = False)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' 15 and Grid go to Filters.Pixelate.
        If Not Filters.Pixelate(tmp_Bitmap, 15, Grid) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Kirsch edge detection through EdgeDetectConvolution with selector 1. Value must be from 1 to
    ''' 255.
    ''' </summary>
    Public Sub Filter_EdgeKirsh(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If Value <= 0 Or Value > 255 Then Exit Sub
        ' The threshold is checked before the image.
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Selector 1 picks this kernel. Prewitt and Sobel use 2 and 3 with the same call.
        If Not Filters.EdgeDetectConvolution(tmp_Bitmap, 1, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Prewitt edge detection: selector 2, Value 1 to 255.
    ''' </summary>
    Public Sub Filter_EdgePrewitt(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Same convolution entry as Kirsch, with selector 2.
        If Not Filters.EdgeDetectConvolution(tmp_Bitmap, 2, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Sobel edge detection: selector 3, Value 1 to 255.
    ''' </summary>
    Public Sub Filter_EdgeSobell(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Same convolution entry, with selector 3.
        If Not Filters.EdgeDetectConvolution(tmp_Bitmap, 3, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Horizontal edge detection with no parameters.
    ''' </summary>
    Public Sub Filter_EdgeHorizontal()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Filtered in place on the 24-bit copy.
        If Not Filters.EdgeDetectHorizontal(tmp_Bitmap) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Vertical edge detection with no parameters. Its reset clears the selection, the crop and the
    ''' glass, but not the new-annotation or edit modes.
    ''' </summary>
    Public Sub Filter_EdgeVertical()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        ' CloseGlass follows straight after the two flags, with no annotation-mode reset.
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)

        If Not Filters.EdgeDetectVertical(tmp_Bitmap) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Homogeneity edge detection with a threshold from 1 to 255.
    ''' </summary>
    Public Sub Filter_EdgeHomogenity(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Value is passed as the threshold.
        If Not Filters.EdgeDetectHomogenity(tmp_Bitmap, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Difference edge detection with a threshold from 1 to 255.
    ''' </summary>
    Public Sub Filter_EdgeDifference(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Value is passed as the threshold.
        If Not Filters.EdgeDetectDifference(tmp_Bitmap, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Edge enhancement with a strength from 1 to 255.
    ''' </summary>
    Public Sub Filter_EdgeEnhance(ByVal Value As Integer)

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateFilters()
        'Proceed to the Filter case the image is valid
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim tmp_Bitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)
        ' Value is passed on unchanged.
        If Not Filters.EdgeEnhance(tmp_Bitmap, Value) Then Exit Sub

        DisplayedBitmap = CType(tmp_Bitmap.Clone, Bitmap)
        tmp_Bitmap.Dispose()
        tmp_Bitmap = Nothing

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If

        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Redraws any bitmap into a new 24-bit RGB bitmap of the same size and dpi. Graphics.FromImage
    ''' and the filters can then work on it even when the source is 1bpp or indexed. Alpha is lost,
    ''' and the caller owns the result.
    ''' </summary>
    Private Function Transform_1bpp_24bpp(ByVal bm As Bitmap) As Bitmap
        Dim g As Graphics
        ' Format24bppRgb always, whatever the source format.
        Dim BM2 As New Bitmap(bm.Width, bm.Height, Imaging.PixelFormat.Format24bppRgb)
        BM2.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)
        g = Graphics.FromImage(BM2)
        ' Drawn at its own size, so no scaling happens.
        g.DrawImage(bm, 0, 0, bm.Width, bm.Height)
        g.Dispose()
        Return BM2
    End Function

#End Region

#Region " Print Functions "

    ''' <summary>
    ''' Prints every page through the Print class, optionally with annotations. Demo mode blocks it.
    ''' </summary>
    Public Sub Print(ByVal WithAnnotations As Boolean)
        'Print whole image
        If v_init Then
            MsgBox("This function is not avaliable in the demo mode!" & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub
        End If
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        CloseGlass()

        If Not OriginalBitmap Is Nothing Then
            Dim PrintImg As New Print
            ' N_Pages is passed as the page count; 0 for a single-page image.
            PrintImg.PrintImage(N_Pages, WithAnnotations)
        End If
    End Sub

    ''' <summary>
    ''' Prints only the shown page. Demo mode blocks it.
    ''' </summary>
    Public Sub PrintSelectedPage(ByVal WithAnnotations As Boolean)
        If v_init Then
            MsgBox("This function is not avaliable in the demo mode!" & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub
        End If
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        CloseGlass()

        If Not DisplayedBitmap Is Nothing Then
            Dim PrintImg As New Print
            ' No page count: Print prints the displayed page alone, with that page's annotations.
            PrintImg.PrintImage(0, WithAnnotations, SelectedPage)
        End If
    End Sub

#End Region

#Region " PDF Convertion "

    ''' <summary>The bitmap as a PNG, the form in which PDFsharp takes an image.</summary>
    Private Shared Function PngStream(ByVal image As Bitmap) As MemoryStream
        ' PNG-encodes the bitmap into a new memory stream for XImage.FromStream.
        PngStream = New MemoryStream
        image.Save(PngStream, ImageFormat.Png)
        ' Rewound so the reader starts at the first byte the Save wrote.
        PngStream.Position = 0
    End Function

    ''' <summary>
    ''' In this method SelectedPage and IsMultipage are the Boolean parameters, not the control's
    ''' fields. One PDF file holding all pages, one PDF per page in a directory, or only the shown
    ''' page. Demo mode exports the shown page with a label.
    ''' </summary>
    Public Sub Export_To_PDF(ByVal Output As String, ByVal IsMultipage As Boolean, ByVal WithAnnotations As Boolean, Optional ByVal SelectedPage As Boolean = False)

        'Verify if the file is a TIFF or is a non-multipaged Image

        If OriginalBitmap Is Nothing Then Exit Sub

        ' The demo path copies the shown page to 24-bit, writes the label on it and exports only
        ' that image.
        If v_init Then
            MsgBox("This function is limited in demo mode!" & vbCrLf & "Only the first page will be exported with a label." & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
            Dim sb As New SolidBrush(System.Drawing.Color.Black)
            Dim g As Graphics

            ' A 24-bit copy is needed so the label can be drawn even on an indexed page.
            Dim exportbitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)

            g = Graphics.FromImage(exportbitmap)
            g.DrawString("ImgEdit - Demo" & vbNewLine & "www.vendor.example", New Font("Arial", 14, FontStyle.Bold), sb, 10, 10)

            g.Dispose()
            ' Exported through the all-pages branch of the private overload with annotations as
            ' requested.
            Export_To_PDF(Output, exportbitmap, True, WithAnnotations, False)
            Exit Sub
        End If

        ' False (the parameter) means the whole document. True sends only DisplayedBitmap below.
        If SelectedPage = False Then
            If IsMultipage Then
                If Not Output = "" Then
                    'Output => Filename to save
                    Export_To_PDF(Output, OriginalBitmap, True, WithAnnotations, False)
                End If
            Else
                ' Here Output must be an existing folder; one file is written per page.
                If IO.Directory.Exists(Output) Then
                    'Output => Directory to save
                    Export_To_PDF(Output, OriginalBitmap, False, WithAnnotations, False)
                End If
            End If
        Else
            If Not Output = "" Then
                ' Only the shown page, written as a one-page PDF at Output.
                Export_To_PDF(Output, DisplayedBitmap, True, WithAnnotations, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the PDFs. The page table wins over the original frames, so unsaved edits are
    ''' exported. Annotations are burnt in when asked and a slot has any. Here SelectedPage is again
    ''' the page-index field.
    ''' </summary>
    Private Function Export_To_PDF(ByVal Output As String, ByVal bmp As Bitmap, ByVal IsMultipage As Boolean, ByVal WithAnnotations As Boolean, Optional ByVal IsSelected As Boolean = False) As Boolean
        CreateManager()
        'Exports the image to the PDF format

        ' IsMultipage = FALSE then create a PDF file per page of the Originalbitmap / 
        ' IsMultipage = TRUE then create a file of pdf 

        If IsMultipage = False Then
            'Isn't  Multipage and doesn't depends if is selected or not, any of the cases must save all pages


            If bmp Is Nothing Then Exit Function
            ' Per-page mode: each page of bmp becomes its own PDF file named from Output plus a
            ' number from Managing.
            Dim z As Integer = 0
            Dim verres As Integer = 0
            Dim horres As Integer = 0
            Dim width As Single = 0
            Dim height As Double = 0
            Dim exportbitmap As Bitmap = Nothing
            Dim totalpages As Integer = 1
            Dim str_total As String = ""

            'Do Task

            totalpages = Managing.GetPagesCount(bmp)
            ' One pass per page of bmp, as counted by Managing.
            For z = 0 To totalpages - 1 Step 1

                ' The number comes from Managing for each page. An empty result ends the export
                ' early.
                str_total = Managing.GetImageNumber(Output) 'Verify the File and return the new Filename
                If str_total = "" Then Exit For

                ' A new document per page, because each page gets its own file.
                Dim pdf_Doc As New PdfSharp.Pdf.PdfDocument
                ' A non-empty table slot holds an edited page, which is exported instead of the
                ' original frame.
                If arrManagment.Item(z) Is Nothing Then
                    bmp.SelectActiveFrame(Imaging.FrameDimension.Page, z)
                    exportbitmap = Managing.GetSpecificPage(bmp, z)
                Else
                    ' Cloned, so disposing exportbitmap later leaves the table untouched.
                    exportbitmap = CType(arrManagment.Item(z).clone, Bitmap)
                End If

                ' Only slots holding at least one annotation are burnt in. bAnnotations draws the
                ' table's collection onto a 24-bit copy.
                If WithAnnotations Then
                    If Not arrAnnotations.Item(z) Is Nothing Then
                        If arrAnnotations.Item(z).count > 0 Then
                            'Attach the Annotations
                            exportbitmap = bAnnotations(exportbitmap, z)
                        End If
                    End If

                End If

                ' Resolutions are taken as whole numbers, so 299.99 dpi counts as 300.
                Dim horizontalResolution As Integer = exportbitmap.HorizontalResolution
                Dim verticalResolution As Integer = exportbitmap.VerticalResolution

                ' Pixels to centimetres through Format with one decimal: 2480 pixels at 300 dpi
                ' give 2480 x 2.54 / 300 = 20.997, which formats to 21 cm.
                width = Format(exportbitmap.Width * 2.54 / horizontalResolution, "##.#")
                height = Format(exportbitmap.Height * 2.54 / verticalResolution, "##.#")

                Dim pdf_pag As PdfSharp.Pdf.PdfPage = pdf_Doc.AddPage
                ' The page takes the image's physical size, so the image covers the page.
                pdf_pag.Height = PdfSharp.Drawing.XUnit.FromCentimeter(height)
                pdf_pag.Width = PdfSharp.Drawing.XUnit.FromCentimeter(width)

                Dim gfx_pag As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(pdf_pag)
                ' Placed at the top-left corner of the page.
                gfx_pag.DrawImage(PdfSharp.Drawing.XImage.FromStream(PngStream(exportbitmap)), 0, 0)

                ' The edited page stays in the table: the image file does not hold it yet.
                exportbitmap.Dispose()
                ' The event reports the last page index and the current one, so the final call has
                ' equal values.
                RaiseEvent SaveMultipageProgress(totalpages - 1, z)

                ' The file name is Output, then the number from Managing, then ".pdf".
                pdf_Doc.Save(Output & str_total & ".pdf")  'Save the Document into disk

                pdf_Doc.Dispose()
                pdf_Doc = Nothing

            Next

        Else

            'Is Multipage Depends if is selected page or the original bitmap. If the selected option is the  OriginalBitMap,
            'then will add the current page that it need to be edited, then add each one selected page, otherwise is create a
            'TIFF image from the clicked buttom

            If bmp Is Nothing Then Exit Function
            Dim z As Integer = 0
            Dim verres As Integer = 0
            Dim horres As Integer = 0
            Dim width As Single = 0
            Dim height As Double = 0
            Dim exportbitmap As Bitmap = Nothing
            Dim totalpages As Integer = 1

            'Do Task

            totalpages = Managing.GetPagesCount(bmp)
            ' One-file mode: the first page creates the file, and each later page reopens it, adds
            ' a page and saves again.
            If Not IsSelected Then

                'Save All pages
                For z = 0 To totalpages - 1 Step 1

                    'Build the Actual page
                    If arrManagment.Item(z) Is Nothing Then
                        ' Under Mono a clone holds every frame and shows the first: the page is copied, and a
                        ' frame with no resolution takes Windows' 96 dpi, as GetSpecificPage does.
                        bmp.SelectActiveFrame(Imaging.FrameDimension.Page, z)
                        exportbitmap = Managing.GetSpecificPage(bmp, z)
                    Else
                        exportbitmap = CType(arrManagment.Item(z).clone, Bitmap)
                    End If

                    If WithAnnotations Then
                        If Not arrAnnotations.Item(z) Is Nothing Then
                            If arrAnnotations.Item(z).count > 0 Then
                                'Attach the Annotations
                                exportbitmap = bAnnotations(exportbitmap, z)
                            End If
                        End If

                    End If

                    Dim horizontalResolution As Integer = exportbitmap.HorizontalResolution
                    Dim verticalResolution As Integer = exportbitmap.VerticalResolution

                    width = Format(exportbitmap.Width * 2.54 / horizontalResolution, "##.#")
                    height = Format(exportbitmap.Height * 2.54 / verticalResolution, "##.#")

                    ' Page 0 starts a new document at Output.
                    If z = 0 Then
                        Dim pdf_Doc As New PdfSharp.Pdf.PdfDocument
                        Dim pdf_pag As PdfSharp.Pdf.PdfPage = pdf_Doc.AddPage
                        pdf_pag.Height = PdfSharp.Drawing.XUnit.FromCentimeter(height)
                        pdf_pag.Width = PdfSharp.Drawing.XUnit.FromCentimeter(width)

                        Dim gfx_pag As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(pdf_pag)
                        gfx_pag.DrawImage(PdfSharp.Drawing.XImage.FromStream(PngStream(exportbitmap)), 0, 0)

                        ' Saved at once; the next page reopens this file.
                        pdf_Doc.Save(Output)

                        pdf_Doc.Dispose()
                        pdf_Doc = Nothing
                    Else

                        ' Reopened in Modify mode so pages already written stay in place and the
                        ' new one is added at the end.
                        Dim pdf_Doc1 As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(Output, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)

                        horizontalResolution = exportbitmap.HorizontalResolution
                        verticalResolution = exportbitmap.VerticalResolution

                        width = Format(exportbitmap.Width * 2.54 / horizontalResolution, "##.#")
                        height = Format(exportbitmap.Height * 2.54 / verticalResolution, "##.#")

                        Dim pdf_pag As PdfSharp.Pdf.PdfPage = pdf_Doc1.AddPage
                        pdf_pag.Height = PdfSharp.Drawing.XUnit.FromCentimeter(height)
                        pdf_pag.Width = PdfSharp.Drawing.XUnit.FromCentimeter(width)

                        Dim gfx_pag As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(pdf_pag)
                        gfx_pag.DrawImage(PdfSharp.Drawing.XImage.FromStream(PngStream(exportbitmap)), 0, 0)

                        ' Saved after every page, so the file on disk grows one page at a time.
                        pdf_Doc1.Save(Output)

                        pdf_Doc1.Dispose()
                        pdf_Doc1 = Nothing

                    End If

                    ' The edited page stays in the table: the image file does not hold it yet.
                    exportbitmap.Dispose()
                    ' Same progress pattern as per-page mode.
                    RaiseEvent SaveMultipageProgress(totalpages - 1, z)

                Next z

            Else

                'Save Current page

                If DisplayedBitmap Is Nothing Then Exit Function
                ' The shown page is copied so burning annotations does not touch DisplayedBitmap.
                exportbitmap = CType(DisplayedBitmap.Clone, Bitmap)


                'Attach the Annotations
                If WithAnnotations Then
                    ' The slot of the shown page (the field) supplies its annotations.
                    If Not arrAnnotations.Item(SelectedPage) Is Nothing Then
                        If arrAnnotations.Item(SelectedPage).count > 0 Then
                            'Attach the Annotations
                            exportbitmap = bAnnotations(exportbitmap, SelectedPage)
                        End If
                    End If

                End If


                Dim horizontalResolution As Integer = exportbitmap.HorizontalResolution
                Dim verticalResolution As Integer = exportbitmap.VerticalResolution

                width = Format(exportbitmap.Width * 2.54 / horizontalResolution, "##.#")
                height = Format(exportbitmap.Height * 2.54 / verticalResolution, "##.#")

                Dim pdf_Doc As New PdfSharp.Pdf.PdfDocument
                Dim pdf_pag As PdfSharp.Pdf.PdfPage = pdf_Doc.AddPage
                pdf_pag.Height = PdfSharp.Drawing.XUnit.FromCentimeter(height)
                pdf_pag.Width = PdfSharp.Drawing.XUnit.FromCentimeter(width)

                Dim gfx_pag As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(pdf_pag)
                gfx_pag.DrawImage(PdfSharp.Drawing.XImage.FromStream(PngStream(exportbitmap)), 0, 0)

                pdf_Doc.Save(Output)

                pdf_Doc.Dispose()
                pdf_Doc = Nothing


            End If

            ' Forces a collection after the PDF objects and bitmaps are released.
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()


        End If

    End Function

#End Region

#Region " Optical Character Recognition "

    ''' <summary>
    ''' Writes the shown page, or just the selection, as a 1-bit BMP under a fresh temporary name,
    ''' then starts ocr.exe on it. The result arrives through OCR_Completed. Only one run can be
    ''' pending at a time.
    ''' </summary>
    Public Sub OCR_Image()

        If DisplayedBitmap Is Nothing Then Exit Sub
        ' A run still pending blocks a new one.
        If IsOCRWorking = True Then Exit Sub

        'Init Task

        Dim fileexists As Boolean = False
        Dim bmpOCR As Bitmap = Nothing


        'Do Task
        'Lets Create the Name of the temporary files for the OCR task and the result file .txt

        Dim processOCR As Process = Nothing
        ' Builds a name from the current day, minute, second and millisecond. If any of the four
        ' working files with that name exists, it is deleted and a new name is tried. The loop
        ' ends at a name with no leftovers.
        While True
            fileexists = False
            ' The name is made of the numbers joined as digits, with no separator.
            WorkingFile = Now.Day & Now.Minute & Now.Second & Now.Millisecond

            Try
                If System.IO.File.Exists(appPath & WorkingFile & ".bmp") Then fileexists = True : IO.File.Delete(appPath & WorkingFile & ".bmp")
                If System.IO.File.Exists(appPath & WorkingFile & ".raw") Then fileexists = True : IO.File.Delete(appPath & WorkingFile & ".raw")
                If System.IO.File.Exists(appPath & WorkingFile & ".txt") Then fileexists = True : IO.File.Delete(appPath & WorkingFile & ".txt")
                If System.IO.File.Exists(appPath & WorkingFile & ".map") Then fileexists = True : IO.File.Delete(appPath & WorkingFile & ".map")

                ' Only a name with none of the four files present is kept. A failed delete is
                ' caught and the loop tries again.
                If fileexists = False Then Exit While
            Catch ex As Exception
            End Try
        End While

        'Unmanaged 1bpp conversion
        If HasSelection Then
            ' The selection is cut out the same way CropImage does, using the normalised start and
            ' ends and Selection_Rectangle's corner.
            Dim bmpdef As New Bitmap(ends.X - start.X + 1, ends.Y - start.Y + 1)
            bmpdef.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)
            Dim gr As Graphics = Graphics.FromImage(bmpdef)
            gr.DrawImage(DisplayedBitmap, New Rectangle(0, 0, bmpdef.Width, bmpdef.Height), Selection_Rectangle.X, Selection_Rectangle.Y, bmpdef.Width, bmpdef.Height, GraphicsUnit.Pixel)
            gr.Dispose()
            ' Interop.Unmanaged.CopyTo1bb produces the 1-bit image handed to the OCR program.
            bmpOCR = Interop.Unmanaged.CopyTo1bb(bmpdef)
        Else
            bmpOCR = Interop.Unmanaged.CopyTo1bb(CType(DisplayedBitmap.Clone, Bitmap))
        End If

        ' Saved as BMP in appPath, the file the OCR program receives as its first argument.
        bmpOCR.Save(appPath & WorkingFile & ".bmp", System.Drawing.Imaging.ImageFormat.Bmp)
        bmpOCR.Dispose()
        bmpOCR = Nothing
        Thread.Sleep(1000)

        ' Set before Start so a second call during launch is refused.
        IsOCRWorking = True
        'Execute the OCR task
        processOCR = New Process
        ' The handler is attached first. Exited fires only because EnableRaisingEvents is set to
        ' True before Start.
        AddHandler processOCR.Exited, AddressOf OCR_Task_Completed
        ' Arguments: the input BMP and the output base name, both relative to the working
        ' directory set below.
        processOCR.StartInfo.Arguments = WorkingFile & ".bmp " & WorkingFile
        processOCR.EnableRaisingEvents = True
        processOCR.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
        ' Run with appPath as its working directory so the bare names in the arguments resolve
        ' there.
        processOCR.StartInfo.FileName = "ocr.exe"
        processOCR.StartInfo.WorkingDirectory = appPath
        processOCR.Start()

        ' Priority settings can only be changed on a process that has started, so they follow
        ' Start.
        processOCR.PriorityBoostEnabled = True
        processOCR.PriorityClass = System.Diagnostics.ProcessPriorityClass.Normal

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the OCR process exits. It reads the text file, deletes the
    ''' working files and the log, and raises OCR_Completed with the text.
    ''' </summary>
    Private Sub OCR_Task_Completed(ByVal sender As Object, ByVal e As System.EventArgs)


        'Do Task
        'Read the temporary text file
        Dim myReader As System.IO.StreamReader
        Dim myFileStream As System.IO.FileStream

        Dim read As String = ""
        Dim a As Integer = 0

        'Wait until the process its finalized
        a = 0
        While a = 3
            Thread.Sleep(1000)
            If System.IO.File.Exists(appPath & WorkingFile & ".map") Then Exit While
            a += 1
        End While

        ' Cleared before reading, so a new run can start once this handler has begun.
        IsOCRWorking = False

        ' OpenOrCreate with read access makes a missing result file read as an empty string
        ' instead of throwing.
        myFileStream = New System.IO.FileStream(appPath & WorkingFile & ".txt", System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        myReader = New System.IO.StreamReader(myFileStream)

        myReader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
        ' The whole output file becomes the event's text.
        read = myReader.ReadToEnd()

        myReader.Dispose()
        myReader = Nothing
        myFileStream.Dispose()
        myFileStream = Nothing
        'Delete the bmp and txt temp files

        Try
            ' Each file is deleted in its own Try, so one locked file does not stop the others
            ' from being removed.
            If System.IO.File.Exists(appPath & WorkingFile & ".bmp") Then IO.File.Delete(appPath & WorkingFile & ".bmp")
        Catch

        End Try

        Try
            If System.IO.File.Exists(appPath & WorkingFile & ".raw") Then IO.File.Delete(appPath & WorkingFile & ".raw")
        Catch

        End Try

        Try
            If System.IO.File.Exists(appPath & WorkingFile & ".map") Then IO.File.Delete(appPath & WorkingFile & ".map")
        Catch

        End Try

        Try
            If System.IO.File.Exists(appPath & WorkingFile & ".txt") Then IO.File.Delete(appPath & WorkingFile & ".txt")
        Catch

        End Try

        Try
            ' The log file the OCR program leaves in the application folder is deleted as well.
            If System.IO.File.Exists(appPath & "tesseract.log") Then IO.File.Delete(appPath & "tesseract.log")
        Catch

        End Try

        'avoid handles operations
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

        ' Raised on this background thread. The line before switches off the cross-thread check
        ' for every control in the process.
        RaiseEvent OCR_Completed(read)


    End Sub


#End Region

#Region " Annotations "

    ''' <summary>
    ''' Adds a text note at the drag box with the current note text, font, colour, line and fill
    ''' settings. The a_init gate: 0 does nothing, 1 shows a message and still adds, any other value
    ''' adds quietly.
    ''' </summary>
    Private Sub AddNote()
        ' Add a note to the drawing surface.
        If a_init = 0 Then
            ' a_init 0 means annotations are off, and nothing is added.
            Exit Sub
        End If

        ' For 1 the message is only a notice; execution continues and the note is still added.
        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        ' Positioned at the top-left corner of the normalised drag box, in image pixels.
        Dim obj As New TextGraphic(Selection_Rectangle.Location, Note_Text, Note_Font, Note_Color, Me)
        obj.Rotation = 0

        'Line Width
        obj.LineWidth = Line_Width

        'Line Color
        obj.LineColor = Line_Color

        'Fill
        obj.Fill = True

        'Transparencia
        obj.FillTransparency = Fill_Transparency

        'Cor de fundo
        obj.FillColor = Fill_Color

        graphic = obj
        graphic.Rotation = 0
        ' The drag box's size is applied before AutoSize is switched on.
        graphic.Height = Selection_Rectangle.Height
        graphic.Width = Selection_Rectangle.Width
        graphic.AutoSize = True
        ' After adding, the list is copied into the page's slot so page changes, burning and
        ' export see the new note.
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub

    ''' <summary>
    ''' Adds a stamp with the current stamp text, font, colour and rotation. Same a_init gate as
    ''' AddNote.
    ''' </summary>
    Private Sub AddStamp()
        ' Add a stamp to the drawing surface.


        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        ' Placed at the drag box's corner, like a note.
        Dim obj As New StampGraphic(Selection_Rectangle.Location, Stamp_Text, Stamp_Font, Stamp_Color, Me)

        ' The stamp keeps the chosen Stamp_Rotation; every other annotation type starts at 0.
        obj.Rotation = Stamp_Rotation
        obj.Fill = False

        graphic = obj
        graphic.Height = Selection_Rectangle.Height
        graphic.Width = Selection_Rectangle.Width
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            ' The list takes the page's dpi before the stamp is added, only in this method.
            drawingObjects.VerticalResolution = DisplayedBitmap.VerticalResolution
            drawingObjects.HorizontalResolution = DisplayedBitmap.HorizontalResolution
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub


    ''' <summary>
    ''' Adds a straight line between the drag's start and end in image pixels, keeping the drag
    ''' direction.
    ''' </summary>
    Private Sub AddLine(ByVal Start_PosX As Integer, ByVal Start_PosY As Integer, ByVal Final_PosX As Integer, ByVal Final_PosY As Integer)
        ' Add a line to the drawing surface

        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        ' Built from the raw endpoints, so a line dragged right to left keeps that direction.
        Dim obj As New LineGraphic(New Point(Start_PosX, Start_PosY), New Point(Final_PosX, Final_PosY), Line_Width, Line_Color, Me)
        obj.Rotation = 0

        graphic = obj
        graphic.Rotation = 0
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub

    ''' <summary>
    ''' Adds an arrow from the drag start to the drag end, so the head sits where the mouse was
    ''' released.
    ''' </summary>
    Private Sub AddArrow(ByVal Start_PosX As Integer, ByVal Start_PosY As Integer, ByVal Final_PosX As Integer, ByVal Final_PosY As Integer)
        ' Add a Arrow to the drawing surface.

        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        ' Raw endpoints keep the direction, which decides where the arrow head is.
        Dim obj As New ArrowGraphic(New Point(Start_PosX, Start_PosY), New Point(Final_PosX, Final_PosY), Line_Width, Line_Color, Me)
        obj.Rotation = 0

        graphic = obj
        graphic.Rotation = 0
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub

    ''' <summary>
    ''' Adds a filled highlight rectangle over the normalised drag box.
    ''' </summary>
    Private Sub AddHighlight(ByVal PosX As Integer, ByVal PosY As Integer, ByVal Width As Integer, ByVal Height As Integer)
        ' Add a Highlight to the drawing surface.

        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        ' Position and size come from the normalised box, so width and height are not negative.
        Dim obj As New HighlightGraphic(New Point(PosX, PosY), New Size(Width, Height), Me)

        obj.LineWidth = Line_Width
        obj.LineColor = Line_Color

        obj.Fill = True
        ' Fixed at 100, whatever Fill_Transparency is set to.
        obj.Fill_Transparency = 100
        obj.FillColor = Fill_Color

        obj.Rotation = 0

        graphic = obj
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub

    ''' <summary>
    ''' Adds an opaque box that covers the area under it.
    ''' </summary>
    Private Sub AddHide(ByVal PosX As Integer, ByVal PosY As Integer, ByVal Width As Integer, ByVal Height As Integer)
        ' Add a Hide to the drawing surface.

        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        Dim obj As New HideGraphic(New Point(PosX, PosY), New Size(Width, Height), Me)

        obj.LineWidth = Line_Width
        obj.LineColor = Line_Color

        obj.Fill = True
        ' 255, the same value the drag preview passes as the alpha of its fill.
        obj.Fill_Transparency = 255
        obj.FillColor = Fill_Color

        obj.Rotation = 0

        graphic = obj
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub

    ''' <summary>
    ''' Adds an ellipse inside the normalised drag box, using the current line and fill settings.
    ''' </summary>
    Private Sub AddElipse(ByVal PosX As Integer, ByVal PosY As Integer, ByVal Width As Integer, ByVal Height As Integer)
        ' Add a Elipse to the drawing surface.

        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        Dim graphic As GraphicObject
        Dim obj As New EllipseGraphic(New Point(PosX, PosY), New Size(Width, Height), Me)

        obj.LineWidth = Line_Width
        obj.LineColor = Line_Color

        obj.Fill = True
        ' Uses the caller's Fill_Transparency, unlike the highlight.
        obj.Fill_Transparency = Fill_Transparency
        obj.FillColor = Fill_Color

        obj.Rotation = 0

        graphic = obj
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If
    End Sub

    ''' <summary>
    ''' Adds the picture file named by Ann_Image at the drag box's corner. A missing or unreadable
    ''' file adds nothing.
    ''' </summary>
    Private Sub AddImage()


        ' Add a image to the drawing surface.

        If a_init = 0 Then
            Exit Sub
        End If

        If a_init = 1 Then
            MessageBox.Show(Me, "Component not registered !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        ' Exits when Ann_Image does not name an existing file.
        If Not System.IO.File.Exists(Ann_Image) Then Exit Sub

        Dim graphic As GraphicObject
        Dim tempImage As Bitmap

        Try
            ' A file that cannot be decoded is caught here and nothing is added.
            tempImage = New Bitmap(Ann_Image)
        Catch ex As Exception
            Exit Sub

        End Try


        ' The annotation receives a clone, and the loaded bitmap is disposed right after.
        Dim obj As New EmbeddedImageGraphic(Selection_Rectangle.Location, tempImage.Clone, Me)
        tempImage.Dispose()
        tempImage = Nothing

        obj.Rotation = 0

        graphic = obj
        graphic.AutoSize = True
        If Not graphic Is Nothing Then
            drawingObjects.Add(graphic)
            Me.Invalidate()
            UpdateAnnotations(SelectedPage, drawingObjects)
        End If

    End Sub

    ''' <summary>
    ''' Enters new-annotation mode for the given type. The next left-drag on the image records the
    ''' start, shows a preview and adds the annotation on release. Selection and crop modes are
    ''' switched off.
    ''' </summary>
    Public Sub Add_Annotation(ByVal Ann_Type As Annotation_Type)
        'Choose an Annotation to add to the current image

        If a_init = 0 Then
            Exit Sub
        End If

        ' New-annotation and edit modes are kept mutually exclusive.
        IsNewAnnotation = True
        IsEditAnnotationEnabled = False

        ' AnnotationType picks both the preview drawn in OnPaint_AnnotationsEvent and the Add
        ' method the mouse-up handler calls.
        AnnotationType = Ann_Type
        Me.Cursor = Cursors.Cross
        IsCropping = False
        IsSelection = False

    End Sub


    ''' <summary>
    ''' Enters edit mode. Left-click selects and drags, right-click on an object rotates it, a
    ''' left-drag on empty space boxes, and a right-click on empty space ends the mode.
    ''' </summary>
    Public Sub Edit_Annotations()
        If a_init = 0 Then
            Exit Sub
        End If
        ' Clearing the type stops a left-drag from starting a new annotation.
        IsNewAnnotation = False
        AnnotationType = Annotation_Type.None
        Me.Cursor = Cursors.Default

        'Selection
        IsCropping = False
        IsSelection = False

        'Enable the edition of the current image
        IsEditAnnotationEnabled = True

    End Sub

    ''' <summary>
    ''' Draws the page's stored annotations permanently into its pixels, then empties the list and
    ''' the slot. The burnt page is stored in the undo history; it is refused when nothing is
    ''' annotated.
    ''' </summary>
    Public Sub Burn_Annotations()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor

        IsNewAnnotation = False
        IsEditAnnotationEnabled = False

        CloseGlass()

        'Proceed to Burn annotations case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' No annotations means no change and no undo step.
        If drawingObjects.Count = 0 Then Exit Sub

        ' Both branches burn from the table slot, so the slot must hold the current annotations;
        ' every add, move and delete updates it.
        If IsMultipage = True Then
            'Multipage
            DisplayedBitmap = bnAnnotations(DisplayedBitmap, SelectedPage)

            ' Multipage images also get the burnt page in the table so it survives a page change.
            UpdateTable(SelectedPage, DisplayedBitmap)

            ' The list and the slot are emptied so the burnt annotations are not drawn again on
            ' top of the pixels.
            drawingObjects.Clear()
            UpdateAnnotations(SelectedPage, drawingObjects)

            UpdateNewImage()
        Else
            'Single page 

            DisplayedBitmap = bnAnnotations(DisplayedBitmap, SelectedPage)

            drawingObjects.Clear()
            UpdateAnnotations(SelectedPage, drawingObjects)

            UpdateNewImage()
        End If


        ' Now that the list is empty, Undo is allowed again.
        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

    End Sub

    ''' <summary>
    ''' Returns a 24-bit copy of bm with page Page's stored annotations drawn at scale 1. The slot
    ''' must hold a collection; Burn_Annotations only calls this when the list is not empty.
    ''' </summary>
    Private Function bnAnnotations(ByVal bm As Bitmap, ByVal Page As Integer) As Bitmap
        'Burned Annotations
        Dim g As Graphics
        ' A 24-bit surface lets annotations be drawn even when bm is indexed.
        Dim BM2 As New Bitmap(bm.Width, bm.Height, Imaging.PixelFormat.Format24bppRgb)
        g = Graphics.FromImage(BM2)
        g.DrawImage(bm, 0, 0, bm.Width, bm.Height)
        ' The collection takes the drawing surface's dpi before drawing.
        With arrAnnotations.Item(Page)
            .HorizontalResolution = g.DpiX
            .VerticalResolution = g.DpiY
            .DrawObjects(g, 1)
        End With


        g.Dispose()
        ' The source dpi is copied after drawing, so the result keeps its physical size.
        BM2.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)
        Return BM2
    End Function

    ''' <summary>
    ''' Same burn onto a copy as bnAnnotations, used by PDF export and CopyImage. The caller checks
    ''' or catches a slot that holds Nothing.
    ''' </summary>
    Private Function bAnnotations(ByVal bm As Bitmap, ByVal Page As Integer) As Bitmap
        'Burned Annotations
        Dim g As Graphics
        Dim BM2 As New Bitmap(bm.Width, bm.Height, Imaging.PixelFormat.Format24bppRgb)
        g = Graphics.FromImage(BM2)
        g.DrawImage(bm, 0, 0, bm.Width, bm.Height)

        ' Drawn at scale 1, so positions in image pixels land on the same pixels.
        With arrAnnotations.Item(Page)
            .HorizontalResolution = g.DpiX
            .VerticalResolution = g.DpiY
            .DrawObjects(g, 1)
        End With

        g.Dispose()
        BM2.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)

        Return BM2
    End Function

#Region " Events "
    ''' <summary>
    ''' Private, so only the control can handle it; it is raised whenever the SelectedObject setter
    ''' accepts a new value.
    ''' </summary>
    Private Event Annotations_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
    ''' <summary>
    ''' Raised for selection changes, moves and rotations with a text description of the change.
    ''' </summary>
    Private Event Annotations_StatusUpdate(ByVal sender As Object, ByVal e As StatusUpdateEventArgs)
    ''' <summary>
    ''' Raised on a double-click in edit mode with the type and object found, so a host can open an
    ''' editor for it.
    ''' </summary>
    Public Event Annotations_EditStatus(ByVal AnnotationType As Annotation_Type, ByVal Annotation As GraphicObject)
#End Region

#Region " Variables "
    ''' <summary>
    ''' True only when the new-annotation mouse-down landed on the image. The preview and the
    ''' mouse-up handler act only while it is set.
    ''' </summary>
    Dim NewAnnotationEnabled As Boolean
    ''' <summary>
    ''' Preview coordinates relative to the image's on-screen top-left, that is control coordinates
    ''' minus Px and Py. They are drawn after the Graphics is translated by the same amount.
    ''' </summary>
    Dim screen_ann_x_Start As Integer
    Dim screen_ann_y_Start As Integer
    Dim screen_ann_x_Final As Integer
    Dim screen_ann_y_Final As Integer
    Dim screen_ann_Width As Integer
    Dim screen_ann_Height As Integer

    ''' <summary>
    ''' The same drag in image pixels, used to build the annotation itself.
    ''' </summary>
    Dim ann_x_Start As Integer
    Dim ann_y_Start As Integer
    Dim ann_x_Final As Integer
    Dim ann_y_Final As Integer
    Dim ann_Width As Integer
    Dim ann_Height As Integer
#End Region

#Region " Control Events "
    ''' <summary>
    ''' Translates the Graphics to the image's top-left, draws every annotation and the selection
    ''' marks scaled by Zoom, then draws the preview of a new annotation being dragged. The
    ''' translation stays on g after this returns.
    ''' </summary>
    Private Sub OnPaint_AnnotationsEvent(ByVal g As Graphics)

        ' The Graphics object of the Form needs to be translated in order to deal
        ' with the ScrollBar offset.  However, we do NOT want to translate the
        ' surface bounds and the margins.
        m_HorizRes = g.DpiX
        m_VertRes = g.DpiY

        ' Everything drawn after this line, the demo label in OnPaint included, is offset by
        ' (Px,Py).
        g.TranslateTransform(Px, Py)

        With drawingObjects
            .HorizontalResolution = g.DpiX
            .VerticalResolution = g.DpiY
            ' The collection draws in image pixels multiplied by Zoom, so its stored positions
            ' stay independent of the view.
            .DrawObjects(g, Zoom)

            ' Draw the selection indicators on the selected object.
            .DrawSelectedObject(g, m_SelectedObject, Zoom)
        End With


        ' Previews use screen offsets that are already zoomed, so they are drawn without scaling.
        If IsNewAnnotation = True Then
            If NewAnnotationEnabled = True Then

                If AnnotationType = Annotation_Type.Line Then
                    Dim b As Pen = New Pen(Line_Color, Line_Width)
                    ' Line preview from the drag start to the current mouse offset.
                    g.DrawLine(b, screen_ann_x_Start, screen_ann_y_Start, screen_ann_x_Final, screen_ann_y_Final)
                    b.Dispose()
                End If

                If AnnotationType = Annotation_Type.Arrow Then
                    Dim b As Pen = New Pen(Line_Color, Line_Width)
                    ' The preview pen has round-anchor and arrow-anchor caps so the arrow looks as
                    ' it will once added.
                    b.StartCap = Drawing2D.LineCap.RoundAnchor
                    b.EndCap = Drawing2D.LineCap.ArrowAnchor
                    g.DrawLine(b, screen_ann_x_Start, screen_ann_y_Start, screen_ann_x_Final, screen_ann_y_Final)
                    b.Dispose()
                End If

                If AnnotationType = Annotation_Type.Highlight Then
                    Dim b As Pen = New Pen(Line_Color, Line_Width)
                    ' Highlight preview with Fill_Transparency as the alpha of the fill.
                    Dim fb As New SolidBrush(Color.FromArgb(Fill_Transparency, Fill_Color))
                    Dim fr As New Rectangle(screen_ann_x_Start, screen_ann_y_Start, screen_ann_Width, screen_ann_Height)
                    g.FillRectangle(fb, fr)
                    g.DrawRectangle(b, fr)
                    fb.Dispose()
                    b.Dispose()
                End If

                If AnnotationType = Annotation_Type.Hide Then
                    Dim b As Pen = New Pen(Line_Color, Line_Width)
                    ' Hide preview with a fully opaque fill.
                    Dim fb As New SolidBrush(Color.FromArgb(255, Fill_Color))
                    Dim fr As New Rectangle(screen_ann_x_Start, screen_ann_y_Start, screen_ann_Width, screen_ann_Height)
                    g.FillRectangle(fb, fr)
                    g.DrawRectangle(b, fr)
                    fb.Dispose()
                    b.Dispose()
                End If

                If AnnotationType = Annotation_Type.Elipse Then
                    Dim b As Pen = New Pen(Line_Color, Line_Width)
                    Dim fb As New SolidBrush(Color.FromArgb(Fill_Transparency, Fill_Color))
                    Dim fr As New Rectangle(screen_ann_x_Start, screen_ann_y_Start, screen_ann_Width, screen_ann_Height)
                    ' Ellipse preview inside the dragged box.
                    g.FillEllipse(fb, fr)
                    g.DrawEllipse(b, fr)
                    fb.Dispose()
                    b.Dispose()
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Double-click in edit mode selects the object under the cursor and reports its type through
    ''' Annotations_EditStatus. With a_init 1 a message is shown instead.
    ''' </summary>
    Private Sub MouseDoubleClick_AnnotationsEvent(ByVal e As System.Windows.Forms.MouseEventArgs)

        If a_init = 0 Then
            Exit Sub
        End If

        ' With a_init 1 editing is refused with a message.
        If a_init = 1 Then
            MessageBox.Show(Me, "Edit annotations is not alowed in the un-registered version !", "Image Annotations", MessageBoxButtons.OK, _
            MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Exit Sub
        End If

        If IsEditAnnotationEnabled = True Then

            Dim typeName As String = ""

            ' Converted with the image offset, so the lookup uses image pixels.
            Dim markerpos As Point = ScreenToImage(e.X, e.Y)

            ' Assigning the found object selects it. Nothing ends the handler.
            SelectedObject = drawingObjects.FindObjectAtPoint(markerpos)
            If SelectedObject Is Nothing Then Exit Sub
            ' Types are matched by full class name. An object of any type not listed below is
            ' selected but raises no event.
            typeName = SelectedObject.GetType.ToString
            If typeName Is Nothing Then Exit Sub

            If typeName = "Annotations.TextGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Note, SelectedObject)

            End If

            If typeName = "Annotations.StampGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Stamp, SelectedObject)

            End If

            If typeName = "Annotations.HighlightGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Highlight, SelectedObject)

            End If

            If typeName = "Annotations.HideGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Hide, SelectedObject)

            End If

            If typeName = "Annotations.EllipseGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Elipse, SelectedObject)

            End If

            If typeName = "Annotations.LineGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Line, SelectedObject)

            End If

            If typeName = "Annotations.ArrowGraphic" Then

                RaiseEvent Annotations_EditStatus(Annotation_Type.Arrow, SelectedObject)

            End If

            ' Repaints so the selection marks appear on the object.
            Me.Invalidate()
        End If

    End Sub


    ''' <summary>
    ''' Handles mouse-down for both annotation modes. A right-click on empty space in edit mode
    ''' leaves edit mode; ctrlImgEdit_MouseDown then treats it as a right-click outside a drag,
    ''' which with no selection refits the image.
    ''' </summary>
    Private Sub MouseDown_AnnotationsEvent(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Mouse down test.   Start operations based on what is being done.
        ' The right button ends the editing away from the annotations; on one it turns it.
        If ((e.Button = Windows.Forms.MouseButtons.Right) AndAlso _
            Me.IsEditAnnotationEnabled AndAlso drawingObjects.FindObjectAtPoint(ScreenToImage(e.X, e.Y)) Is Nothing) Then
            ' Edit mode ends and any box selection in progress is dropped.
            Me.IsEditAnnotationEnabled = False
            selectionDragging = False
            Me.Invalidate()
        End If

        ' In edit mode a click selects the object under it, or Nothing, then starts a rotation, a
        ' move or a box.
        If Me.IsEditAnnotationEnabled Then
            ' Editing an annotation object
            Dim markerpos As Point = ScreenToImage(e.X, e.Y)

            ' The selection follows the click, so clicking empty space clears it.
            SelectedObject = drawingObjects.FindObjectAtPoint(markerpos)
            Me.Invalidate()
            If ((Not Me.m_SelectedObject Is Nothing)) Then
                ' A right-click on an object starts a rotation measured around the object's
                ' position.
                If ((e.Button And MouseButtons.Right) <> 0) Then
                    ' start a rotation
                    rotating = True
                    ' The angle to the click point is remembered, so rotating follows the change
                    ' in angle, not its absolute value.
                    startingRotation = Me.AngleToPoint(Me.m_SelectedObject.GetPosition(), markerpos)
                    originalRotation = Me.m_SelectedObject.Rotation
                Else
                    ' start a dragging operation
                    DraggingAnnotations = True

                    ' Offset from the click to the object's corner keeps the grab point: an object
                    ' at (100,50) clicked at (120,60) gives (-20,-10), and the mouse at (220,160)
                    ' later puts the object at (200,150).
                    dragOffset.X = Me.m_SelectedObject.X - markerpos.X
                    dragOffset.Y = Me.m_SelectedObject.Y - markerpos.Y

                End If
            Else
                ' A left-click on empty space starts a box selection in control coordinates.
                If (e.Button And MouseButtons.Left) <> 0 Then
                    selectionDragging = True
                    ' start a selection box
                    selectionRect.X = e.X
                    selectionRect.Y = e.Y
                    selectionRect.Height = 0
                    selectionRect.Width = 0
                End If
            End If
        Else

            ' Outside edit mode a left button with an annotation type chosen starts a drag, even
            ' before the new-annotation checks below.
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso AnnotationType <> Annotation_Type.None Then
                Me.Cursor = Cursors.Cross
                ' Start the drag.
                Dragging = True
                '// Ensure we receive all mouse events.
                Me.Capture = True
                ' Get the in-image and on-screen versions of the click point.
                GetImageAndScreenPoints(New Point(e.X, e.Y), start, startW)
                ' Initialize the endpoint.
                ends = start
                endW = startW

                ' In new-annotation mode the start is recorded in both screen offsets and image
                ' pixels.
                If IsNewAnnotation = True Then

                    ' A mouse-down outside the displayed image disables the new annotation.
                    ' Dragging stays set, so the mouse-up runs and stops at the
                    ' NewAnnotationEnabled check.
                    If e.X < Px Or e.X > Px + Pwidth Then NewAnnotationEnabled = False : Exit Sub
                    If e.Y < Py Or e.Y > Py + Pheight Then NewAnnotationEnabled = False : Exit Sub

                    ' Offsets from the image's on-screen corner, matching the translated Graphics
                    ' used for the preview.
                    screen_ann_x_Start = e.X - Px
                    screen_ann_y_Start = e.Y - Py
                    ' The same point in image pixels, used to build the annotation.
                    Dim markerpos As Point = ScreenToImage(e.X, e.Y)
                    ann_x_Start = markerpos.X
                    ann_y_Start = markerpos.Y
                    NewAnnotationEnabled = True

                End If

                ' Draw the initial frame.
                Dim g As Graphics = Me.CreateGraphics()
                ' Reversible frame drawn at the start point, like the selection drag.
                DrawSelectionFrame(g)
                g.Dispose()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Updates the new-annotation preview, or carries on an edit-mode move, rotation or box. In
    ''' edit mode it returns after handling the move.
    ''' </summary>
    Private Sub MouseMove_AnnotationsEvent(ByVal e As System.Windows.Forms.MouseEventArgs)

        If IsNewAnnotation = True Then
            If NewAnnotationEnabled = True Then

                Dim markerpos As Point = ScreenToImage(e.X, e.Y)

                ' Screen offsets and sizes for the preview. Width and height go negative when
                ' dragging up or left.
                screen_ann_x_Final = e.X - Px
                screen_ann_y_Final = e.Y - Py
                screen_ann_Width = e.X - Px - screen_ann_x_Start
                screen_ann_Height = e.Y - Py - screen_ann_y_Start

                ann_x_Final = markerpos.X
                ann_y_Final = markerpos.Y
                ' The same size in image pixels.
                ann_Width = markerpos.X - ann_x_Start
                ann_Height = markerpos.Y - ann_y_Start

                ' Each move repaints so the preview follows the mouse.
                Me.Invalidate()
            End If

        End If


        ' Edit-mode moves: drag the selected object, rotate it, or grow the box.
        If Me.IsEditAnnotationEnabled Then
            Dim markerpos As Point = ScreenToImage(e.X, e.Y)
            If ((Not Me.m_SelectedObject Is Nothing)) Then
                ' The grab offset from mouse-down is applied before the limits are checked.
                If Me.DraggingAnnotations Then
                    ' dragging the current object
                    markerpos.Offset(dragOffset.X, dragOffset.Y)

                    ' A move that would put the object at a negative position is ignored, and so
                    ' is a mouse past the image's right or bottom edge; the object stays where it
                    ' was.
                    If markerpos.X < 0 Or markerpos.Y < 0 Then Exit Sub
                    If e.X > Pwidth + Px Then Exit Sub
                    If e.Y > Pheight + Py Then Exit Sub

                    ' The object moves in image pixels and the next paint redraws it.
                    Me.m_SelectedObject.SetPosition(markerpos)
                    RaiseEvent Annotations_StatusUpdate(Me, New StatusUpdateEventArgs(StatusUpdateType.ObjectMoved, SelectedObject, String.Format("Object Moved to {0}, {1}", markerpos.X, markerpos.Y), markerpos, 0))
                    Me.Invalidate()
                ElseIf Me.rotating Then
                    ' rotating the current object
                    Dim fAngle As Single = Me.AngleToPoint(Me.m_SelectedObject.GetPosition(), markerpos)
                    ' New angle = current angle - starting angle + original rotation, taken Mod
                    ' 360. Example: original 30, start 10, now 55 give 75. Atan2 gives -180 to 180
                    ' and Mod keeps the sign, so 0 - 170 - 170 gives -340.
                    fAngle = CInt(((fAngle - Me.startingRotation) + Me.originalRotation) Mod 360)
                    ' Applied immediately. The mouse-up handler then copies the list into the page
                    ' slot.
                    Me.m_SelectedObject.Rotation = fAngle
                    RaiseEvent Annotations_StatusUpdate(Me, New StatusUpdateEventArgs(StatusUpdateType.ObjectRotated, SelectedObject, String.Format("Object Rotated to {0} degrees", fAngle), System.Drawing.Point.Empty, fAngle))
                    Me.Invalidate()
                End If
            ElseIf Me.selectionDragging Then
                ' Width and height may be negative while the box is dragged up or left. The
                ' mouse-up handler normalises the corners before testing objects.
                selectionRect.Width = e.X - selectionRect.X
                selectionRect.Height = e.Y - selectionRect.Y
                Me.Invalidate()
            End If

            ' In edit mode nothing else reacts to the move.
            Exit Sub
        End If
    End Sub

#End Region

#Region " My Code "

    ' These properties have to be defined here due to the dependency the code has
    ' with them.
    Friend Overridable Property SurfaceBounds() As Rectangle
        Get
            Return m_SurfaceBounds
        End Get
        Set(ByVal Value As System.Drawing.Rectangle)
            ' The setter repaints because bounds change what is drawn.
            m_SurfaceBounds = Value
            Me.Invalidate()
        End Set
    End Property

    Friend Overridable Property SurfaceMargins() As Rectangle
        Get
            Return m_SurfaceMargins
        End Get
        Set(ByVal Value As System.Drawing.Rectangle)
            m_SurfaceMargins = Value
            ' NOTE:  No Invalidate() call is needed here because the same view is
            '        just having the margin lines of the view changed.
        End Set
    End Property

    Friend Overridable Property drawingObjects() As Annotations.GraphicObjectCollection
        Get
            Return m_drawingObjects
        End Get
        Set(ByVal Value As Annotations.GraphicObjectCollection)
            m_drawingObjects = Value
        End Set
    End Property

    Friend Overridable Property MarginColor() As Color
        Get
            Return m_MarginColor
        End Get
        Set(ByVal Value As Color)
            m_MarginColor = Value
            ' NOTE:  No Invalidate() call is needed here because the same view is
            '        just having the margin lines color changed.
        End Set
    End Property

    Friend Overridable Property MarginLineWidth() As Integer
        Get
            Return m_MarginLineWidth
        End Get
        Set(ByVal Value As Integer)
            ' Zero and negative widths throw instead of being stored.
            If (Value > 0) Then
                m_MarginLineWidth = Value
            Else
                Throw New ArgumentOutOfRangeException("MarginLineWidth", "MarginLineWidth must be greater than zero")
            End If
        End Set
    End Property

    Friend Overridable Property NonPrintingAreaColor() As Color
        Get
            Return m_NonPrintingAreaColor
        End Get
        Set(ByVal Value As Color)
            m_NonPrintingAreaColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Inches to horizontal pixels at the dpi of the last paint: 1.5 inch at 96 dpi is 144.
    ''' </summary>
    Protected Function ConvertToHPixels(ByVal value As Single) As Single
        Return (value * m_HorizRes)
    End Function

    Protected Function ConvertToVPixels(ByVal value As Single) As Single
        Return (value * m_VertRes)
    End Function


    ''' <summary>
    ''' Treats the rectangle as hundredths of an inch: X 150 at 96 dpi becomes 1.5 x 96 = 144
    ''' pixels.
    ''' </summary>
    Protected Function ConvertToPixels(ByVal rect As Rectangle) As Rectangle
        ' The Rectangle objects will be storing all sizes in Inches so that we can
        ' handle all the resolutions easily, and not be too worried about the actual
        ' resolution of the display since all the CONVERSIONS will be done by the
        ' different units and the resolution.
        Dim newRect As New Rectangle(ConvertToHPixels(rect.X / 100), _
                                     ConvertToVPixels(rect.Y / 100), _
                                     ConvertToHPixels(rect.Width / 100), _
                                     ConvertToVPixels(rect.Height / 100))
        Return newRect
    End Function

    ''' <summary>
    ''' Multiplies position and size by Zoom: (10,20,100,50) at 1.5 becomes (15,30,150,75), rounded
    ''' to Integer.
    ''' </summary>
    Protected Function ZoomRectangle(ByVal originalRect As Rectangle) As Rectangle
        ' This will zoom a rectangle using the current Zoom property and make sure to
        ' use the pixelation of the Graphics object (m_HorizRes, and m_VertRes)
        Dim zoomedRect As New Rectangle(originalRect.X * Me.Zoom, _
                                        originalRect.Y * Me.Zoom, _
                                        originalRect.Width * Me.Zoom, _
                                        originalRect.Height * Me.Zoom)
        Return zoomedRect
    End Function

    ''' <summary>
    ''' Divides by Zoom, the reverse of ZoomRectangle, rounding to Integer.
    ''' </summary>
    Protected Function DeZoomRectangle(ByVal originalRect As Rectangle) As Rectangle
        ' This will unzoom a rectangle using the current Zoom property
        Dim zoomedRect As New Rectangle(originalRect.X / Me.Zoom, _
                                        originalRect.Y / Me.Zoom, _
                                        originalRect.Width / Me.Zoom, _
                                        originalRect.Height / Me.Zoom)
        Return zoomedRect
    End Function

    ''' <summary>
    ''' Margins are stored in hundredths of an inch, converted to pixels and then zoomed before
    ''' being drawn dashed.
    ''' </summary>
    Protected Overridable Sub DrawMargins(ByVal g As Graphics)
        ' Draw the margin lines
        Dim zoomedMargins As Rectangle = Me.ZoomRectangle(Me.ConvertToPixels(m_SurfaceMargins))
        Dim marginPen As New Pen(m_MarginColor)
        marginPen.DashStyle = Drawing2D.DashStyle.Dash
        marginPen.Width = m_MarginLineWidth
        g.DrawRectangle(marginPen, zoomedMargins)
    End Sub

    ''' <summary>
    ''' Fills a selection box with translucent gray; the brush alpha is 75 of 255.
    ''' </summary>
    Private Sub DrawSelectionRectangle(ByVal g As Graphics, ByVal selectionRect As Rectangle)
        Dim sBrush As New SolidBrush(Color.FromArgb(75, Color.Gray))
        Dim drawRect As Rectangle
        drawRect.Size = selectionRect.Size
        If (selectionRect.Width < 0) Then
            drawRect.X = selectionRect.X - drawRect.Width
        Else
            drawRect.X = selectionRect.X
        End If
        If (selectionRect.Height < 0) Then
            drawRect.Y = selectionRect.Y - drawRect.Height
        Else
            drawRect.Y = selectionRect.Y
        End If

        g.FillRectangle(sBrush, drawRect)
    End Sub

    ''' <summary>
    ''' Overload that subtracts AutoScrollPosition instead of Px and Py. It gives the same point as
    ''' the (X,Y) overload only when the image fills the client area and Px equals the scroll
    ''' position.
    ''' </summary>
    Private Function ScreenToImage(ByVal screenPoint As Point) As Point
        Dim imagePoint As Point ' Unzoomed point
        ' Divides by Zoom, rounding to Integer.
        imagePoint.X = (screenPoint.X - Me.AutoScrollPosition.X) / Zoom
        imagePoint.Y = (screenPoint.Y - Me.AutoScrollPosition.Y) / Zoom
        Return imagePoint
    End Function

    ''' <summary>
    ''' Control point to image pixel using the image's drawn corner from the last paint. Not
    ''' clamped: Px 300, Zoom 0.5 and X 250 give -100.
    ''' </summary>
    Private Function ScreenToImage(ByVal X As Integer, ByVal Y As Integer) As Point
        Dim imagePoint As Point ' Unzoomed point
        ' Example: X 350, Px 300, Zoom 0.5 give image X 100.
        imagePoint.X = (X - Px) / Zoom
        imagePoint.Y = (Y - Py) / Zoom
        Return imagePoint
    End Function

    ''' <summary>
    ''' Scales only, with no offset, so the result is relative to the image's corner on screen.
    ''' </summary>
    Private Function ImageToScreen(ByVal imagePoint As Point) As Point
        Dim screenPoint As Point ' Zoomed point
        screenPoint.X = imagePoint.X * Zoom
        screenPoint.Y = imagePoint.Y * Zoom

        Return screenPoint
    End Function
    ''' <summary>
    ''' Same scaling for separate coordinates.
    ''' </summary>
    Private Function ImageToScreen(ByVal X As Integer, ByVal Y As Integer) As Point
        Dim screenPoint As Point ' Zoomed point
        screenPoint.X = X * Zoom
        screenPoint.Y = Y * Zoom

        Return screenPoint
    End Function

#End Region

#Region " Declarations "

    ' marker object currently under the cursor (if current)
    Private m_SelectedObject As Annotations.GraphicObject
    ''' <summary>
    ''' Not read by the shown code; Zoom is the field the control uses.
    ''' </summary>
    Private m_Zoom As Single
    ''' <summary>
    ''' Backing store for drawingObjects, the list of the shown page. It is created in the
    ''' constructor and replaced by page loads with separate copies of table slots.
    ''' </summary>
    Private m_drawingObjects As Annotations.GraphicObjectCollection
    ''' <summary>
    ''' Edit mode, entered by Edit_Annotations. Most operations reset it.
    ''' </summary>
    Private IsEditAnnotationEnabled As Boolean
    ''' <summary>
    ''' New-annotation mode, entered by Add_Annotation, kept apart from edit mode.
    ''' </summary>
    Private IsNewAnnotation As Boolean

    ''' <summary>
    ''' Selected annotation. The setter ignores the same value and any object outside the shown
    ''' list; it always accepts Nothing. On a change it raises the selection and status events and
    ''' repaints.
    ''' </summary>
    Private Property SelectedObject() As Annotations.GraphicObject
        Get
            Return m_SelectedObject
        End Get

        Set(ByVal Value As Annotations.GraphicObject)

            ' Same object again: no events, no repaint.
            If (Value Is m_SelectedObject) Then
                Exit Property
            End If

            ' An object not in the shown list cannot be selected. A setter call with one is
            ' ignored.
            If ((m_drawingObjects.Contains(Value)) OrElse (Value Is Nothing)) Then
                m_SelectedObject = Value

                RaiseEvent Annotations_SelectionChanged(Me, New SelectionChangedEventArgs(Value))

                If (Value Is Nothing) Then
                    ' No object selected
                    RaiseEvent Annotations_StatusUpdate(Me, New StatusUpdateEventArgs(StatusUpdateType.SelectionChanged, Value, "No Object Selected", System.Drawing.Point.Empty, 0))
                Else
                    ' New object selected
                    RaiseEvent Annotations_StatusUpdate(Me, New StatusUpdateEventArgs(StatusUpdateType.SelectionChanged, Value, "Selected Object Changed", Value.GetPosition, 0))
                End If
                Me.Invalidate()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Removes the selected annotation from the shown list, clears the selection, detaches the
    ''' object from its container and copies the list into the page slot.
    ''' </summary>
    Private Sub DeleteSelectedObject()
        ' Deletes the currently selected object from the surface
        Dim graphic As Annotations.GraphicObject = SelectedObject
        If (Not (graphic Is Nothing)) Then
            If (drawingObjects.Contains(graphic)) Then
                drawingObjects.Remove(graphic)
                ' Cleared while the list no longer holds the object, which the setter accepts
                ' because Nothing is always allowed.
                SelectedObject = Nothing
                ' Container is set to Nothing only after the object has left the list.
                graphic.Container = Nothing
                Me.Invalidate()
                ' The page slot gets the shortened list, so the deletion survives a page change.
                Me.UpdateAnnotations(SelectedPage, drawingObjects)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties only the shown list. The page's table slot keeps its annotations, and page loads
    ''' copy them back.
    ''' </summary>
    Private Sub DeleteAllObjects()
        'Clear the DrawingObject
        drawingObjects.Clear()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Angle in degrees from origin to target, between -180 and 180. Example: (0,0) to (10,10)
    ''' gives 45. Y grows downward, so positive angles turn clockwise on screen.
    ''' </summary>
    Private Function AngleToPoint(ByVal Origin As Point, ByVal Target As Point) As Single
        ' Angle in degrees from the origin to the target point
        Target.X = Target.X - Origin.X
        Target.Y = Target.Y - Origin.Y
        ' Radians to degrees by dividing by pi/180.
        Dim angle As Single = CSng(Math.Atan2(Target.Y, Target.X) / (Math.PI / 180))
        Return angle
    End Function

    ''' <summary>
    ''' True while an edit-mode move is in progress. OnPaint skips bicubic interpolation during it.
    ''' </summary>
    Private DraggingAnnotations As Boolean
    Private Const MinimumGridSize As Single = 20
    ''' <summary>
    ''' Offset from the grab point to the object's position, set at mouse-down and added on every
    ''' move.
    ''' </summary>
    Private dragOffset As System.Drawing.Point
    ''' <summary>
    ''' True while an edit-mode box selection is dragged.
    ''' </summary>
    Private selectionDragging As Boolean
    ''' <summary>
    ''' True while an edit-mode rotation is dragged.
    ''' </summary>
    Private rotating As Boolean
    ''' <summary>
    ''' startingRotation is the mouse angle at mouse-down; originalRotation is the object's rotation
    ''' at that moment.
    ''' </summary>
    Private startingRotation As Single
    Private originalRotation As Single
    ''' <summary>
    ''' Box selection in control coordinates; width and height may be negative.
    ''' </summary>
    Private selectionRect As Rectangle

#End Region

#End Region

#Region " Undo & Redo "

    ''' <summary>
    ''' Steps back one undo entry and puts that image on screen. For multipage images it is also
    ''' written into the slot of the page the entry records. Refused while the page has annotations.
    ''' </summary>
    Public Sub Undo()
        ' All four conditions must hold. Without a history, without an image or with annotations
        ' present nothing happens.
        If Not modManager Is Nothing AndAlso Not DisplayedBitmap Is Nothing AndAlso drawingObjects.Count = 0 AndAlso modManager.CanUndo Then
            modManager.Undo()
            If IsMultipage = True Then
                'Multipage
                DisplayedBitmap = CType(modManager.ImageValue.PropImage.Clone, Bitmap)
                ' The page number comes from the entry, not from SelectedPage.
                UpdateTable(modManager.ImageValue.PropPage, DisplayedBitmap)
                UpdateNewImage()
            Else
                'Single page 
                DisplayedBitmap = CType(modManager.ImageValue.PropImage.Clone, Bitmap)
                UpdateNewImage()
            End If
            RaiseEvent ImageModified(modManager.ImageValue.PropPage, False)
        End If
    End Sub

    ''' <summary>
    ''' Steps forward one entry, with the same conditions and page handling as Undo.
    ''' </summary>
    Public Sub Redo()
        If Not modManager Is Nothing AndAlso Not DisplayedBitmap Is Nothing AndAlso drawingObjects.Count = 0 AndAlso modManager.CanRedo Then
            modManager.Redo()
            If IsMultipage = True Then
                'Multipage
                DisplayedBitmap = CType(modManager.ImageValue.PropImage.Clone, Bitmap)
                UpdateTable(modManager.ImageValue.PropPage, DisplayedBitmap)
                UpdateNewImage()
            Else
                'Single page 
                DisplayedBitmap = CType(modManager.ImageValue.PropImage.Clone, Bitmap)
                UpdateNewImage()
            End If
            RaiseEvent ImageModified(modManager.ImageValue.PropPage, False)
        End If
    End Sub

#End Region

#Region " Multipage Functions "

    ''' <summary>
    ''' Fields behind SurfaceBounds, SurfaceMargins, MarginColor, MarginLineWidth and
    ''' NonPrintingAreaColor.
    ''' </summary>
    Dim m_SurfaceBounds As Rectangle
    Dim m_SurfaceMargins As Rectangle
    ''' <summary>
    ''' Screen dpi, set in OnPaint_AnnotationsEvent and used by the inch-to-pixel conversions.
    ''' </summary>
    Dim m_HorizRes As Integer
    Dim m_VertRes As Integer
    Dim m_ShowGrid As Boolean
    Dim m_NonPrintingAreaColor As Color
    Dim m_GridColor As Color
    Dim m_GridSize As Single
    Dim m_GridLineWidth As Integer
    Dim m_MarginLineWidth As Integer
    Dim m_MarginColor As Color

    ''' <summary>
    ''' Rebuilds the three per-page tables: edited image (Nothing = unedited), annotation collection
    ''' (Nothing = none yet) and annotation file name. A single-page image gets exactly one slot.
    ''' </summary>
    Private Sub CreateDataset()
        'Create if it doesn't exists and update a new Array
        arrManagment.Clear()
        arrAnnotations.Clear()
        arrAnnotations_Filename.Clear()
        ' N_Pages 0 means one page, named ".an0".
        If N_Pages = 0 Then
            arrManagment.Add(Nothing)
            arrAnnotations.Add(Nothing)
            arrAnnotations_Filename.Add(ImageFileName & ".an0")
        Else
            Dim i As Integer = 0
            For i = 0 To N_Pages - 1 Step 1
                arrManagment.Add(Nothing)
                arrAnnotations.Add(Nothing)
                arrAnnotations_Filename.Add(ImageFileName & ".an" & i)
            Next
        End If
    End Sub

#Region " Update Table "
    ''' <summary>
    ''' Stores a clone, so later in-place changes to DisplayedBitmap do not change the stored page.
    ''' The slot must already exist.
    ''' </summary>
    Private Sub UpdateTable(ByVal Page As Integer, ByVal Imagem As Bitmap)
        'Add Image to a specific page
        arrManagment.Item(Page) = Imagem.Clone
    End Sub

    ''' <summary>
    ''' Stores a new collection holding the items of ann; Nothing stores an empty one. The slot must
    ''' already exist.
    ''' </summary>
    Private Sub UpdateAnnotations(ByVal Page As Integer, ByVal ann As Annotations.GraphicObjectCollection)
        'Creates a new collection of annotations
        Dim i As Integer = 0
        Dim newColl As New Annotations.GraphicObjectCollection
        i = 0
        ' Nothing is stored as an empty collection rather than a Nothing slot.
        If Not ann Is Nothing Then
            For i = 0 To ann.Count - 1
                newColl.Add(ann.Item(i))
            Next
        End If
        ' The shown list and the slot are different collections, so clearing one does not empty
        ' the other.
        arrAnnotations.Item(Page) = newColl

    End Sub

#End Region

#Region " Verify Table "

    ''' <summary>
    ''' Returns Page when the table holds an edited image for it, otherwise -1.
    ''' </summary>
    Private Function VerifyImage(ByVal Page As Integer) As Integer
        'Verify if updated image is avaliable in Table
        If arrManagment(Page) Is Nothing Then Return -1
        Return Page
    End Function

    ''' <summary>
    ''' Returns Page when its annotation slot is set, otherwise -1.
    ''' </summary>
    Private Function VerifyAnnotations(ByVal Page As Integer) As Integer
        'Verify if updated annotations are avaliable in Table
        If arrAnnotations.Item(Page) Is Nothing Then Return -1
        Return Page
    End Function

#End Region

#Region " Get Table "

    ''' <summary>
    ''' Returns a clone, so callers can dispose or change it freely. It returns Nothing for an
    ''' unedited page.
    ''' </summary>
    Private Function GetUpdatedImage(ByVal Page As Integer) As Bitmap
        'Get the updated image
        If Not arrManagment.Item(Page) Is Nothing Then Return CType(arrManagment.Item(Page).clone, Bitmap)
        Return Nothing
    End Function

    ''' <summary>
    ''' Always returns a new collection, empty when the slot is Nothing. Pages therefore get lists
    ''' that DeleteAllObjects can clear without touching the table.
    ''' </summary>
    Private Function GetUpdatedAnnotations(ByVal Page As Integer) As Annotations.GraphicObjectCollection
        'Get the updated annotations
        Dim i As Integer = 0
        ' A new collection, so the shown list never is the table slot.
        Dim newColl As New Annotations.GraphicObjectCollection

        i = 0
        If Not arrAnnotations.Item(Page) Is Nothing Then
            For i = 0 To arrAnnotations.Item(Page).Count - 1
                newColl.Add(arrAnnotations.Item(Page).Item(i))
            Next
        End If

        Return newColl
    End Function

#End Region

#End Region

#Region " SaveAs "

    ''' <summary>
    ''' Saves to Filename in the given format. Annotation file names are switched to the new name
    ''' and stale files removed first. Demo mode saves only a labelled copy of the shown page. A
    ''' full save reloads the control from the saved file.
    ''' </summary>
    Public Sub SaveImageAs(ByVal Filename As String, ByVal ImageFormat As OutputFormat, ByVal ImageCompression As CompressionEnum, Optional ByVal SaveSelectedPage As Boolean = False, Optional ByVal JPGQuality As Integer = 100)
        'Save the Image to a specific format
        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        CreateManager()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If Filename = "" Then Exit Sub
        ' JPG quality must be between 1 and 100 even when another format is chosen.
        If JPGQuality < 1 Or JPGQuality > 100 Then Exit Sub

        'Refreshing the managment in case the image was changed
        If Filename = ImageFileName Then
            'Saving the image with the original name
            Managing.Delete_Annotations(Filename)
        Else
            'Changing the name of the Image
            arrAnnotations_Filename.Clear()
            ' Annotation file names for the new path follow the same ".an" & page scheme as
            ' CreateDataset.
            If N_Pages = 0 Then
                arrAnnotations_Filename.Add(Filename & ".an0")

            Else
                Dim i As Integer = 0

                For i = 0 To N_Pages - 1 Step 1
                    arrAnnotations_Filename.Add(Filename & ".an" & i)

                Next
            End If

            ' Old annotation files for the target name are removed before the save writes new
            ' ones.
            Managing.Delete_Annotations(Filename)
        End If

        ' Demo mode saves only the labelled copy of the shown page and stops.
        If v_init Then
            MsgBox("This function is limited in demo mode!" & vbCrLf & "Only the first page will be saved with a label." & vbCrLf & "For more information go to:" & vbCrLf & "www.vendor.example", MsgBoxStyle.Information, "ImgEdit")
            Dim sb As New SolidBrush(System.Drawing.Color.Black)
            Dim g As Graphics
            Dim exportbitmap As Bitmap = Transform_1bpp_24bpp(DisplayedBitmap)

            g = Graphics.FromImage(exportbitmap)
            g.DrawString("ImgEdit - Demo" & vbNewLine & "www.vendor.example", New Font("Arial", 14, FontStyle.Bold), sb, 10, 10)
            g.Dispose()

            ' -1 as the last argument matches the full-save call below.
            Managing.SaveImageFile(Filename, exportbitmap, ImageFormat, ImageCompression, JPGQuality, -1)
            Exit Sub
        End If

        ' A single-page image saves the edited page, and its annotations are copied into slot 0
        ' before the save.
        If IsMultipage = False Then
            ' OriginalBitmap now refers to the same object as DisplayedBitmap.
            OriginalBitmap = DisplayedBitmap
            UpdateAnnotations(0, drawingObjects)
        End If

        If SaveSelectedPage = True Then
            'Save only the current page
            Managing.SaveImageFile(Filename, DisplayedBitmap, ImageFormat, ImageCompression, JPGQuality, SelectedPage)
        Else
            'Save the original image
            Managing.SaveImageFile(Filename, OriginalBitmap, ImageFormat, ImageCompression, JPGQuality, -1)
            ' The path changes before the reload, so Display() reads the file just written.
            ImageFileName = Filename
            'Refresh & Update the gui of an image changed
            modManager.Clear_Table()
            ' Reloads image, tables and annotations from the saved file.
            Display()
            Me.Invalidate()
            ' True signals that the control now shows a newly loaded file.
            RaiseEvent ImageModified(SelectedPage, True)
        End If
    End Sub
#End Region

#Region " Manipulation "

#Region " Copy & Paste "

    ''' <summary>
    ''' Loads a bitmap from the clipboard as a new unnamed image and fits it. Failures are caught
    ''' and ignored.
    ''' </summary>
    Public Sub PasteImage()
        Try
            'Paste the Image from Clipboard
            If Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap) Then
                ' Display(Bitmap) copies the clipboard image and starts with no annotations.
                Display(CType(Clipboard.GetDataObject.GetData(DataFormats.Bitmap), System.Drawing.Bitmap))
                FitTo(ImageFit.BestFit, True)
                ' Page 0 with IsNew True, like a fresh load.
                RaiseEvent ImageModified(0, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Puts the shown page on the clipboard, optionally with its annotations burnt in. Any failure
    ''' is caught and nothing is copied.
    ''' </summary>
    Public Sub CopyImage(ByVal WithAnnotations As Boolean)
        'Copy to Clipboard the Image
        Try
            If DisplayedBitmap Is Nothing Then Exit Sub

            ' Without annotations the live DisplayedBitmap itself is handed to the clipboard.
            If WithAnnotations = False Then
                'Copy without Annotations

                Clipboard.SetDataObject(DisplayedBitmap, True)

            Else
                'Copy with Annotations
                Dim copybitmap As Bitmap = CType(DisplayedBitmap.Clone, Bitmap)
                ' bAnnotations draws from the page slot, so an empty slot throws and the Catch
                ' ends the copy.
                copybitmap = bAnnotations(copybitmap, SelectedPage)
                ' The second argument True keeps the data on the clipboard after the application
                ' exits.
                Clipboard.SetDataObject(copybitmap, True)

            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region " Auto Skew "

    ''' <summary>
    ''' Estimates the skew angle with Deskew and turns the page by it around its top-left corner on
    ''' a white background. Refused while the page has annotations.
    ''' </summary>
    Public Sub DeskewImage()

        'Reset variables
        HasSelection = False 'selection
        IsCropping = False 'to restore the default mouse cursor
        IsNewAnnotation = False
        IsEditAnnotationEnabled = False
        CloseGlass()

        'Proceed to the Rotation case the image is valid
        If DisplayedBitmap Is Nothing Then Exit Sub

        ' Any annotation on the page blocks deskewing.
        If drawingObjects.Count > 0 Then Exit Sub

        'Do Task
        Dim AutoSkew As New Deskew
        ' The angle is measured on a clone, so the estimate cannot change the page.
        Dim ang As Double = AutoSkew.Start(CType(DisplayedBitmap.Clone, Bitmap))
        Dim tmp_Bitmap As Bitmap = CType(DisplayedBitmap.Clone, Bitmap)
        'Deskew Image
        DisplayedBitmap = RotateImage(tmp_Bitmap, ang)

        If IsMultipage = True Then
            'Multipage
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()
        Else
            'Single page 
            UpdateNewImage()
        End If


        AutoSkew = Nothing
        modManager.Store(SelectedPage, CType(DisplayedBitmap.Clone, Bitmap))
        RaiseEvent ImageModified(SelectedPage, False)

        ' Two collections around the finalizer wait release the bitmaps freed above.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()

    End Sub

    ''' <summary>
    ''' Turns bmp by angle degrees around its top-left corner onto a canvas of the same size filled
    ''' white. Parts turned outside the canvas are cut off, and the result is 32-bit RGB.
    ''' </summary>
    Private Shared Function RotateImage(ByRef bmp As Bitmap, ByVal angle As Double) As Bitmap
        'Rotate an Image using Another methodology
        Dim RotateBmp As Bitmap
        Dim g As Graphics

        ' Same size as the source, so the image is not enlarged to fit the turned page.
        RotateBmp = New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format32bppRgb)
        RotateBmp.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)

        g = Graphics.FromImage(RotateBmp)
        Try
            ' White shows wherever the turned image leaves the canvas uncovered.
            g.FillRectangle(Brushes.White, 0, 0, bmp.Width, bmp.Height)
            ' RotateTransform turns around the origin (0,0). Positive angles turn clockwise
            ' because Y grows downward; at 1 degree a 1000-pixel-wide page's right edge moves down
            ' by about 17 pixels.
            g.RotateTransform(CSng(angle))
            g.DrawImage(bmp, 0, 0)
        Finally
            g.Dispose()
        End Try

        Return RotateBmp

    End Function
#End Region

#End Region

#Region " Selection Event Args "

    ''' <summary>
    ''' Event data for MouseImagePosition and SelectionChanged, in image pixels.
    ''' </summary>
    Friend Class SelectionEventArgs
        Inherits EventArgs

        Private location As Point
        Private size As Drawing.Size

        ''' <summary>
        ''' The one-argument form leaves size at its default of 0 by 0.
        ''' </summary>
        Friend Sub New(ByVal location As Point)
            Me.location = location
        End Sub

        ''' <summary>
        ''' Used for selections, with an inclusive size.
        ''' </summary>
        Friend Sub New(ByVal location As Point, ByVal size As System.Drawing.Size)
            Me.location = location
            Me.size = size
        End Sub

        Friend ReadOnly Property _Location() As Point
            Get
                Return location
            End Get
        End Property

        Friend ReadOnly Property _Size() As System.Drawing.Size
            Get
                Return size
            End Get
        End Property
    End Class

#End Region

#Region " License "

    ''' <summary>
    ''' License provider for the control. At run time it reads the key saved in the license context.
    ''' At design time it reads a registry value under HKEY_LOCAL_MACHINE\SOFTWARE and saves it into
    ''' the context. Either way IsKeyValid decides.
    ''' </summary>
    Friend Class ImgEditLicense
        Inherits LicenseProvider

        ''' <summary>
        ''' Returns an EditLicense for an accepted key and throws LicenseException for any other
        ''' outcome.
        ''' </summary>
        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
            Dim license As String = String.Empty

            ' At run time the key comes from the context, not from the registry.
            If context.UsageMode = LicenseUsageMode.Runtime Then
                license = context.GetSavedLicenseKey(type, Nothing)
            Else
                Try
                    ' Read-only open of HKEY_LOCAL_MACHINE\SOFTWARE. Any registry failure becomes
                    ' a LicenseException through the Catch below.
                    Dim hlocalPath As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", False)
                    Dim slocalpath As Microsoft.Win32.RegistryKey = hlocalPath.OpenSubKey("MinoNor\ImgEdit")
                    ' A key found is also saved into the context, so the run-time branch can read
                    ' it later.
                    If Not slocalpath Is Nothing Then
                        license = CStr(slocalpath.GetValue("Key", ""))
                        context.SetSavedLicenseKey(type, license)
                    End If
                    ' When the subkey is absent, slocalpath is Nothing, this Close throws, and the
                    ' Catch turns that into a LicenseException.
                    slocalpath.Close()
                    hlocalPath.Close()
                Catch ex As Exception
                    Throw New LicenseException(type)
                End Try
            End If

            ' An empty key is refused when allowExceptions is False.
            If ((license.Length < 1) And (allowExceptions = False)) Then
                Throw New LicenseException(type)
            End If
            ' The decision is left to IsKeyValid, which may also switch on demo mode.
            If Me.IsKeyValid(license, context.UsageMode) Then
                Return New EditLicense(license)
            Else
                Throw New LicenseException(type)
            End If
        End Function

        ''' <summary>
        ''' Decrypts the Base64 key with TripleDES, deriving the key from a fixed passphrase, and
        ''' compares the UTF-8 text with the accepted forms. At design time these forms include one
        ''' built from the startup drive's volume serial number. A recognised demo key sets v_init.
        ''' </summary>
        Protected Function IsKeyValid(ByVal sCheckKey As String, ByVal LicenseType As LicenseUsageMode) As Boolean
            Dim sDriveName As String
            Dim LMags As String
            Dim LocalSerial As String = ""
            Dim DESDecoder As System.Security.Cryptography.TripleDESCryptoServiceProvider
            Dim DESHasher As PasswordDeriveBytes
            Dim decryptedBytes As Byte()
            Dim encryptedBytes As Byte()
            Dim replyVal As String
            Dim stream As MemoryStream
            Dim Decoder As CryptoStream

            ' Drive part of the startup path: a path beginning "C:\" gives "C:".
            sDriveName = Mid(Application.StartupPath, 1, 2)
            LMags = "LICENSE_PASSPHRASE"

            ' The volume serial is needed only at design time, so the WMI query runs only then.
            If LicenseType = LicenseUsageMode.Designtime Then
                ' Looks up the Win32_LogicalDisk entry for that drive through WMI to read its
                ' VolumeSerialNumber.
                Dim Disco As New Management.ManagementObject("win32_logicaldisk.deviceid=""" & sDriveName & """")
                Disco.Get()
                LocalSerial = CStr(Disco.Properties("VolumeSerialNumber").Value())
            End If

            ' TripleDES with a 128-bit key from CryptDeriveKey over the passphrase.
            DESDecoder = New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            DESDecoder.IV = New Byte(7) {}
            DESHasher = New PasswordDeriveBytes(LMags, New Byte(-1) {})
            DESDecoder.Key = DESHasher.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})


            ' The key text must be valid Base64; otherwise FromBase64String throws.
            encryptedBytes = Convert.FromBase64String(sCheckKey)
            stream = New MemoryStream(sCheckKey.Length)

            ' Decryption is done by writing through a CryptoStream into the memory stream;
            ' FlushFinalBlock completes the last block.
            Decoder = New CryptoStream(stream, DESDecoder.CreateDecryptor(), CryptoStreamMode.Write)
            Decoder.Write(encryptedBytes, 0, encryptedBytes.Length)

            'flush the final block
            Decoder.FlushFinalBlock()

            'initialize the buffer
            ReDim decryptedBytes(CInt(stream.Length - 1))

            ' The decrypted bytes are read back from the start of the memory stream.
            stream.Position = 0
            stream.Read(decryptedBytes, 0, CInt(stream.Length))


            Decoder.Close()

            replyVal = ""
            ' The decrypted bytes are read as UTF-8 text for the comparisons below.
            replyVal = System.Text.Encoding.UTF8.GetString(decryptedBytes)


            ' At design time only the demo text or the form tied to this drive's serial is
            ' accepted.
            If LicenseType = LicenseUsageMode.Designtime Then

                If replyVal = "IMGDEMOCOMPONENTEDIT" Then

                    'When no license is detected, show the form with number of registration
                    If Manager.clsImgManager.RegCode = "Error" Then
                        ' The registration code is built only once, while
                        ' Manager.clsImgManager.RegCode still holds its "Error" placeholder.
                        Dim j As Integer = 0
                        Dim Reg_Code As String = ""

                        ' Character codes of the serial joined by dashes: a serial "AB12" gives
                        ' "65-66-49-50".
                        For j = 1 To LocalSerial.Length
                            If j = LocalSerial.Length Then
                                Reg_Code = Reg_Code & Asc(Mid(LocalSerial, j, 1))
                            Else
                                Reg_Code = Reg_Code & Asc(Mid(LocalSerial, j, 1)) & "-"
                            End If
                        Next
                        ' Stored in a shared field so the registration form can show it.
                        Manager.clsImgManager.RegCode = Reg_Code
                    End If

                    ' Turns on demo limits for every instance, since v_init is Shared.
                    v_init = True

                    ' The registration form opens only while RegVisible is False.
                    If Manager.clsImgManager.RegVisible = False Then
                        'Show Registration Form
                        Dim f As New Manager.frmRegistration
                        f.ShowDialog()
                    End If

                    Return True
                ElseIf replyVal = "IMG" & LocalSerial & "EDIT" Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' At run time the demo text also turns on demo mode, and a text with the expected
                ' fixed beginning and ending is accepted.
                If replyVal = "IMGDEMOCOMPONENTEDIT" Then
                    v_init = True
                    Return True
                ElseIf Mid(replyVal, 1, 3) = "IMG" And Strings.Right(replyVal, 4) = "EDIT" Then
                    ' Accepted at run time without a drive check.
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
    End Class


    'The EditLicense class in the licensing module provides a license for your usercontrol only when the 'IsKeyValid' in the above licensing module returns TRUE
    Friend Class EditLicense
        Inherits License

        ''' <summary>
        ''' The key that passed validation, returned by LicenseKey.
        ''' </summary>
        Private sSoftwareKey As String = String.Empty

        ''' <summary>
        ''' Stores the accepted key text for LicenseKey.
        ''' </summary>
        Friend Sub New(ByVal sValidKey As String)

            ' save the key
            MyBase.New()
            sSoftwareKey = sValidKey

        End Sub

        ''' <summary>
        ''' Returns the same key text IsKeyValid accepted.
        ''' </summary>
        Public Overrides ReadOnly Property LicenseKey() As String

            Get
                Return sSoftwareKey
            End Get

        End Property

        ''' <summary>
        ''' Holds no resources, so disposing does nothing.
        ''' </summary>
        Public Overrides Sub Dispose()
        End Sub
    End Class

#End Region

#End Region

End Class
