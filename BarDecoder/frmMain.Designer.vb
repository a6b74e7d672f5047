<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnPagePrevious = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPageNext = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFitTo = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOriginalSize = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBestFit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFitToWidth = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRotate = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRotateLeft = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRotateFlip = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRotateRight = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRotateMirror = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMoreZoom = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLessZoom = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBarcodes = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBarcodeType = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCode11 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCode39 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuInterleaved2of5 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCodabar = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCode93 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEAN8 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuUPCA = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEAN13 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCode128 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAuto = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBarcodeDirection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLeftToRight = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTopToBottom = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRightToLeft = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBottomToTop = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStopOnFirstResult = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDeskewItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReadBarcodes = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.tsTop = New System.Windows.Forms.ToolStrip
        Me.tsbtnOpen = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbtnRotateLeft = New System.Windows.Forms.ToolStripButton
        Me.tsbtnFlip = New System.Windows.Forms.ToolStripButton
        Me.tsbtnRotateRight = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbtnZoomUp = New System.Windows.Forms.ToolStripButton
        Me.tsbtnZoomDown = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbtnPageDown = New System.Windows.Forms.ToolStripButton
        Me.tstxtPages = New System.Windows.Forms.ToolStripTextBox
        Me.tsbtnPageUp = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.tsbtnActualSize = New System.Windows.Forms.ToolStripButton
        Me.tsbtnBestFit = New System.Windows.Forms.ToolStripButton
        Me.tsbtnFitWidth = New System.Windows.Forms.ToolStripButton
        Me.tsbtnHelp = New System.Windows.Forms.ToolStripButton
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.BarcodeReader = New ImgBarDecoder.BarcodeReader(Me.components)
        Me.ImgEdit1 = New ImgEdit.ImgEdit
        Me.MenuStrip1.SuspendLayout()
        Me.tsTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ViewToolStripMenuItem, Me.mnuBarcodes, Me.mnuHelp})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(526, 24)
        Me.MenuStrip1.TabIndex = 4
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.ToolStripSeparator5, Me.mnuExit})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(111, 22)
        Me.mnuOpen.Text = "Open"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(108, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(111, 22)
        Me.mnuExit.Text = "Exit"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPage, Me.mnuFitTo, Me.mnuRotate, Me.mnuMoreZoom, Me.mnuLessZoom})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'mnuPage
        '
        Me.mnuPage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnPagePrevious, Me.mnuPageNext})
        Me.mnuPage.Name = "mnuPage"
        Me.mnuPage.Size = New System.Drawing.Size(122, 22)
        Me.mnuPage.Text = "Page"
        '
        'mnPagePrevious
        '
        Me.mnPagePrevious.Name = "mnPagePrevious"
        Me.mnPagePrevious.Size = New System.Drawing.Size(126, 22)
        Me.mnPagePrevious.Text = "Previous"
        '
        'mnuPageNext
        '
        Me.mnuPageNext.Name = "mnuPageNext"
        Me.mnuPageNext.Size = New System.Drawing.Size(126, 22)
        Me.mnuPageNext.Text = "Next"
        '
        'mnuFitTo
        '
        Me.mnuFitTo.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOriginalSize, Me.mnuBestFit, Me.mnuFitToWidth})
        Me.mnuFitTo.Name = "mnuFitTo"
        Me.mnuFitTo.Size = New System.Drawing.Size(122, 22)
        Me.mnuFitTo.Text = "Fit To"
        '
        'mnuOriginalSize
        '
        Me.mnuOriginalSize.Name = "mnuOriginalSize"
        Me.mnuOriginalSize.Size = New System.Drawing.Size(143, 22)
        Me.mnuOriginalSize.Text = "Original Size"
        '
        'mnuBestFit
        '
        Me.mnuBestFit.Name = "mnuBestFit"
        Me.mnuBestFit.Size = New System.Drawing.Size(143, 22)
        Me.mnuBestFit.Text = "Best Fit"
        '
        'mnuFitToWidth
        '
        Me.mnuFitToWidth.Name = "mnuFitToWidth"
        Me.mnuFitToWidth.Size = New System.Drawing.Size(143, 22)
        Me.mnuFitToWidth.Text = "Fit To Width"
        '
        'mnuRotate
        '
        Me.mnuRotate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRotateLeft, Me.mnuRotateFlip, Me.mnuRotateRight, Me.mnuRotateMirror})
        Me.mnuRotate.Name = "mnuRotate"
        Me.mnuRotate.Size = New System.Drawing.Size(122, 22)
        Me.mnuRotate.Text = "Rotate"
        '
        'mnuRotateLeft
        '
        Me.mnuRotateLeft.Name = "mnuRotateLeft"
        Me.mnuRotateLeft.Size = New System.Drawing.Size(113, 22)
        Me.mnuRotateLeft.Text = "Left"
        '
        'mnuRotateFlip
        '
        Me.mnuRotateFlip.Name = "mnuRotateFlip"
        Me.mnuRotateFlip.Size = New System.Drawing.Size(113, 22)
        Me.mnuRotateFlip.Text = "Flip"
        '
        'mnuRotateRight
        '
        Me.mnuRotateRight.Name = "mnuRotateRight"
        Me.mnuRotateRight.Size = New System.Drawing.Size(113, 22)
        Me.mnuRotateRight.Text = "Right"
        '
        'mnuRotateMirror
        '
        Me.mnuRotateMirror.Name = "mnuRotateMirror"
        Me.mnuRotateMirror.Size = New System.Drawing.Size(113, 22)
        Me.mnuRotateMirror.Text = "Mirror"
        '
        'mnuMoreZoom
        '
        Me.mnuMoreZoom.Name = "mnuMoreZoom"
        Me.mnuMoreZoom.Size = New System.Drawing.Size(122, 22)
        Me.mnuMoreZoom.Text = "Zoom +"
        '
        'mnuLessZoom
        '
        Me.mnuLessZoom.Name = "mnuLessZoom"
        Me.mnuLessZoom.Size = New System.Drawing.Size(122, 22)
        Me.mnuLessZoom.Text = "Zoom -"
        '
        'mnuBarcodes
        '
        Me.mnuBarcodes.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBarcodeType, Me.mnuBarcodeDirection, Me.mnuStopOnFirstResult, Me.mnuDeskewItem, Me.mnuReadBarcodes})
        Me.mnuBarcodes.Name = "mnuBarcodes"
        Me.mnuBarcodes.Size = New System.Drawing.Size(63, 20)
        Me.mnuBarcodes.Text = "Barcodes"
        '
        'mnuBarcodeType
        '
        Me.mnuBarcodeType.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCode11, Me.mnuCode39, Me.mnuInterleaved2of5, Me.mnuCodabar, Me.mnuCode93, Me.mnuEAN8, Me.mnuUPCA, Me.mnuEAN13, Me.mnuCode128, Me.mnuAuto})
        Me.mnuBarcodeType.Name = "mnuBarcodeType"
        Me.mnuBarcodeType.Size = New System.Drawing.Size(179, 22)
        Me.mnuBarcodeType.Text = "Barcode Type"
        '
        'mnuCode11
        '
        Me.mnuCode11.CheckOnClick = True
        Me.mnuCode11.Name = "mnuCode11"
        Me.mnuCode11.Size = New System.Drawing.Size(172, 22)
        Me.mnuCode11.Text = "Code11"
        '
        'mnuCode39
        '
        Me.mnuCode39.CheckOnClick = True
        Me.mnuCode39.Name = "mnuCode39"
        Me.mnuCode39.Size = New System.Drawing.Size(172, 22)
        Me.mnuCode39.Text = "Code39"
        '
        'mnuInterleaved2of5
        '
        Me.mnuInterleaved2of5.CheckOnClick = True
        Me.mnuInterleaved2of5.Name = "mnuInterleaved2of5"
        Me.mnuInterleaved2of5.Size = New System.Drawing.Size(172, 22)
        Me.mnuInterleaved2of5.Text = "Interleaved 2 of 5"
        '
        'mnuCodabar
        '
        Me.mnuCodabar.CheckOnClick = True
        Me.mnuCodabar.Name = "mnuCodabar"
        Me.mnuCodabar.Size = New System.Drawing.Size(172, 22)
        Me.mnuCodabar.Text = "Codabar"
        '
        'mnuCode93
        '
        Me.mnuCode93.Name = "mnuCode93"
        Me.mnuCode93.Size = New System.Drawing.Size(172, 22)
        Me.mnuCode93.Text = "Code93"
        '
        'mnuEAN8
        '
        Me.mnuEAN8.CheckOnClick = True
        Me.mnuEAN8.Name = "mnuEAN8"
        Me.mnuEAN8.Size = New System.Drawing.Size(172, 22)
        Me.mnuEAN8.Text = "EAN8"
        '
        'mnuUPCA
        '
        Me.mnuUPCA.CheckOnClick = True
        Me.mnuUPCA.Name = "mnuUPCA"
        Me.mnuUPCA.Size = New System.Drawing.Size(172, 22)
        Me.mnuUPCA.Text = "UPCA"
        '
        'mnuEAN13
        '
        Me.mnuEAN13.CheckOnClick = True
        Me.mnuEAN13.Name = "mnuEAN13"
        Me.mnuEAN13.Size = New System.Drawing.Size(172, 22)
        Me.mnuEAN13.Text = "EAN13"
        '
        'mnuCode128
        '
        Me.mnuCode128.CheckOnClick = True
        Me.mnuCode128.Name = "mnuCode128"
        Me.mnuCode128.Size = New System.Drawing.Size(172, 22)
        Me.mnuCode128.Text = "Code128"
        '
        'mnuAuto
        '
        Me.mnuAuto.Checked = True
        Me.mnuAuto.CheckOnClick = True
        Me.mnuAuto.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuAuto.Name = "mnuAuto"
        Me.mnuAuto.Size = New System.Drawing.Size(172, 22)
        Me.mnuAuto.Text = "Auto"
        '
        'mnuBarcodeDirection
        '
        Me.mnuBarcodeDirection.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLeftToRight, Me.mnuTopToBottom, Me.mnuRightToLeft, Me.mnuBottomToTop, Me.mnuAll})
        Me.mnuBarcodeDirection.Name = "mnuBarcodeDirection"
        Me.mnuBarcodeDirection.Size = New System.Drawing.Size(179, 22)
        Me.mnuBarcodeDirection.Text = "Barcode Direction"
        '
        'mnuLeftToRight
        '
        Me.mnuLeftToRight.Checked = True
        Me.mnuLeftToRight.CheckOnClick = True
        Me.mnuLeftToRight.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLeftToRight.Name = "mnuLeftToRight"
        Me.mnuLeftToRight.Size = New System.Drawing.Size(155, 22)
        Me.mnuLeftToRight.Text = "Left To Right"
        '
        'mnuTopToBottom
        '
        Me.mnuTopToBottom.CheckOnClick = True
        Me.mnuTopToBottom.Name = "mnuTopToBottom"
        Me.mnuTopToBottom.Size = New System.Drawing.Size(155, 22)
        Me.mnuTopToBottom.Text = "Top To Bottom"
        '
        'mnuRightToLeft
        '
        Me.mnuRightToLeft.CheckOnClick = True
        Me.mnuRightToLeft.Name = "mnuRightToLeft"
        Me.mnuRightToLeft.Size = New System.Drawing.Size(155, 22)
        Me.mnuRightToLeft.Text = "Right To Left"
        '
        'mnuBottomToTop
        '
        Me.mnuBottomToTop.CheckOnClick = True
        Me.mnuBottomToTop.Name = "mnuBottomToTop"
        Me.mnuBottomToTop.Size = New System.Drawing.Size(155, 22)
        Me.mnuBottomToTop.Text = "Bottom To Top"
        '
        'mnuAll
        '
        Me.mnuAll.CheckOnClick = True
        Me.mnuAll.Name = "mnuAll"
        Me.mnuAll.Size = New System.Drawing.Size(155, 22)
        Me.mnuAll.Text = "All"
        '
        'mnuStopOnFirstResult
        '
        Me.mnuStopOnFirstResult.CheckOnClick = True
        Me.mnuStopOnFirstResult.Name = "mnuStopOnFirstResult"
        Me.mnuStopOnFirstResult.Size = New System.Drawing.Size(179, 22)
        Me.mnuStopOnFirstResult.Text = "Stop on First Result"
        '
        'mnuDeskewItem
        '
        Me.mnuDeskewItem.Name = "mnuDeskewItem"
        Me.mnuDeskewItem.Size = New System.Drawing.Size(179, 22)
        Me.mnuDeskewItem.Text = "Deskew"
        '
        'mnuReadBarcodes
        '
        Me.mnuReadBarcodes.Name = "mnuReadBarcodes"
        Me.mnuReadBarcodes.Size = New System.Drawing.Size(179, 22)
        Me.mnuReadBarcodes.Text = "Read Barcodes"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(40, 20)
        Me.mnuHelp.Text = "Help"
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(114, 22)
        Me.mnuAbout.Text = "About"
        '
        'tsTop
        '
        Me.tsTop.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbtnOpen, Me.ToolStripSeparator1, Me.tsbtnRotateLeft, Me.tsbtnFlip, Me.tsbtnRotateRight, Me.ToolStripSeparator2, Me.tsbtnZoomUp, Me.tsbtnZoomDown, Me.ToolStripSeparator3, Me.tsbtnPageDown, Me.tstxtPages, Me.tsbtnPageUp, Me.ToolStripSeparator4, Me.tsbtnActualSize, Me.tsbtnBestFit, Me.tsbtnFitWidth, Me.tsbtnHelp})
        Me.tsTop.Location = New System.Drawing.Point(0, 24)
        Me.tsTop.Name = "tsTop"
        Me.tsTop.Size = New System.Drawing.Size(526, 25)
        Me.tsTop.TabIndex = 5
        Me.tsTop.Text = "ToolStrip1"
        '
        'tsbtnOpen
        '
        Me.tsbtnOpen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnOpen.Image = CType(resources.GetObject("tsbtnOpen.Image"), System.Drawing.Image)
        Me.tsbtnOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnOpen.Name = "tsbtnOpen"
        Me.tsbtnOpen.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnOpen.Text = "Open"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'tsbtnRotateLeft
        '
        Me.tsbtnRotateLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnRotateLeft.Image = CType(resources.GetObject("tsbtnRotateLeft.Image"), System.Drawing.Image)
        Me.tsbtnRotateLeft.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnRotateLeft.Name = "tsbtnRotateLeft"
        Me.tsbtnRotateLeft.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnRotateLeft.Text = "Rotate Left"
        '
        'tsbtnFlip
        '
        Me.tsbtnFlip.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnFlip.Image = CType(resources.GetObject("tsbtnFlip.Image"), System.Drawing.Image)
        Me.tsbtnFlip.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnFlip.Name = "tsbtnFlip"
        Me.tsbtnFlip.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnFlip.Text = "Flip"
        '
        'tsbtnRotateRight
        '
        Me.tsbtnRotateRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnRotateRight.Image = CType(resources.GetObject("tsbtnRotateRight.Image"), System.Drawing.Image)
        Me.tsbtnRotateRight.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnRotateRight.Name = "tsbtnRotateRight"
        Me.tsbtnRotateRight.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnRotateRight.Text = "Rotate Right"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tsbtnZoomUp
        '
        Me.tsbtnZoomUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnZoomUp.Image = CType(resources.GetObject("tsbtnZoomUp.Image"), System.Drawing.Image)
        Me.tsbtnZoomUp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnZoomUp.Name = "tsbtnZoomUp"
        Me.tsbtnZoomUp.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnZoomUp.Text = "Zoom +"
        '
        'tsbtnZoomDown
        '
        Me.tsbtnZoomDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnZoomDown.Image = CType(resources.GetObject("tsbtnZoomDown.Image"), System.Drawing.Image)
        Me.tsbtnZoomDown.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnZoomDown.Name = "tsbtnZoomDown"
        Me.tsbtnZoomDown.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnZoomDown.Text = "Zoom -"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'tsbtnPageDown
        '
        Me.tsbtnPageDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnPageDown.Image = CType(resources.GetObject("tsbtnPageDown.Image"), System.Drawing.Image)
        Me.tsbtnPageDown.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnPageDown.Name = "tsbtnPageDown"
        Me.tsbtnPageDown.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnPageDown.Text = "Previous Page"
        '
        'tstxtPages
        '
        Me.tstxtPages.AutoSize = False
        Me.tstxtPages.MaxLength = 3
        Me.tstxtPages.Name = "tstxtPages"
        Me.tstxtPages.Size = New System.Drawing.Size(30, 22)
        Me.tstxtPages.Text = "0"
        Me.tstxtPages.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'tsbtnPageUp
        '
        Me.tsbtnPageUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnPageUp.Image = CType(resources.GetObject("tsbtnPageUp.Image"), System.Drawing.Image)
        Me.tsbtnPageUp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnPageUp.Name = "tsbtnPageUp"
        Me.tsbtnPageUp.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnPageUp.Text = "Next Page"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'tsbtnActualSize
        '
        Me.tsbtnActualSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnActualSize.Image = CType(resources.GetObject("tsbtnActualSize.Image"), System.Drawing.Image)
        Me.tsbtnActualSize.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnActualSize.Name = "tsbtnActualSize"
        Me.tsbtnActualSize.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnActualSize.Text = "Actual Size"
        '
        'tsbtnBestFit
        '
        Me.tsbtnBestFit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnBestFit.Image = CType(resources.GetObject("tsbtnBestFit.Image"), System.Drawing.Image)
        Me.tsbtnBestFit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnBestFit.Name = "tsbtnBestFit"
        Me.tsbtnBestFit.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnBestFit.Text = "Best Fit"
        '
        'tsbtnFitWidth
        '
        Me.tsbtnFitWidth.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnFitWidth.Image = CType(resources.GetObject("tsbtnFitWidth.Image"), System.Drawing.Image)
        Me.tsbtnFitWidth.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnFitWidth.Name = "tsbtnFitWidth"
        Me.tsbtnFitWidth.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnFitWidth.Text = "Fit to Width"
        '
        'tsbtnHelp
        '
        Me.tsbtnHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbtnHelp.Image = CType(resources.GetObject("tsbtnHelp.Image"), System.Drawing.Image)
        Me.tsbtnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbtnHelp.Name = "tsbtnHelp"
        Me.tsbtnHelp.Size = New System.Drawing.Size(23, 22)
        Me.tsbtnHelp.Text = "Help"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 559)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(526, 22)
        Me.StatusStrip1.TabIndex = 6
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        Me.OpenFileDialog1.Filter = "Supported Image Files |*.jpg;*.tif;*.tiff;*.bmp;*.gif;*.png"
        Me.OpenFileDialog1.Title = "Select a image file..."
        '
        'BarcodeReader
        '
        Me.BarcodeReader.BarcodeDirection = ImgBarDecoder.BarcodeReader.ScanDirection.LeftToRight
        Me.BarcodeReader.BarcodeType = ImgBarDecoder.BarcodeReader.Barcode_Type.Auto
        '
        'ImgEdit1
        '
        Me.ImgEdit1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ImgEdit1.AutoScroll = True
        Me.ImgEdit1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ImgEdit1.Cursor = System.Windows.Forms.Cursors.Default
        Me.ImgEdit1.EnabledGlass = False
        Me.ImgEdit1.FileName = ""
        Me.ImgEdit1.Fit = ImgEdit.ImgEdit.ImageFit.BestFit
        Me.ImgEdit1.Location = New System.Drawing.Point(0, 52)
        Me.ImgEdit1.Name = "ImgEdit1"
        Me.ImgEdit1.Page = 0
        Me.ImgEdit1.SetSelection = False
        Me.ImgEdit1.Size = New System.Drawing.Size(526, 506)
        Me.ImgEdit1.TabIndex = 7
        Me.ImgEdit1.View = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(526, 581)
        Me.Controls.Add(Me.ImgEdit1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.tsTop)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BarDecoder - Image Components"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.tsTop.ResumeLayout(False)
        Me.tsTop.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnPagePrevious As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPageNext As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFitTo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOriginalSize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBestFit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFitToWidth As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateFlip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateMirror As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoreZoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLessZoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBarcodes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBarcodeType As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCode11 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCode39 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuInterleaved2of5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCodabar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCode93 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEAN8 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUPCA As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEAN13 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCode128 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAuto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBarcodeDirection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLeftToRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTopToBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRightToLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBottomToTop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReadBarcodes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsTop As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbtnOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbtnRotateLeft As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnFlip As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnRotateRight As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbtnZoomUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnZoomDown As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbtnPageDown As System.Windows.Forms.ToolStripButton
    Friend WithEvents tstxtPages As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents tsbtnPageUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbtnActualSize As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnBestFit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnFitWidth As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbtnHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents BarcodeReader As ImgBarDecoder.BarcodeReader
    Friend WithEvents mnuStopOnFirstResult As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImgEdit1 As ImgEdit.ImgEdit
    Friend WithEvents mnuDeskewItem As System.Windows.Forms.ToolStripMenuItem

End Class
