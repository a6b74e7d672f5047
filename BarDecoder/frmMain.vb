' Provides the main window of a barcode decoding tool, tying an image viewer control (ImgEdit1) to
' a BarcodeReader component. Menu and toolbar handlers forward viewing commands (open, page, fit,
' rotate, zoom) to the viewer. They also keep the symbology and scan-direction menus behaving as
' exclusive groups that set BarcodeType and BarcodeDirection on the reader. A read copies the menu
' options into the reader and passes it the displayed bitmap. Scan_Result appends each reported
' barcode to the form fields, and Scan_Finished shows them, so the fields are cleared just before
' every read.
#Region "Imports Statements"
Imports System.ComponentModel
Imports ImgBarDecoder.BarcodeReader
#End Region

Partial Public Class frmMain
#Region "Class Variables"
    ''' <summary>
    ''' Holds one "Barcode: ..., Type: ..." line per Scan_Result event since the last read began. It
    ''' is emptied at the start of mnuReadBarcodes_Click, so results from an earlier image never
    ''' appear in a later report.
    ''' </summary>
    Dim BarcodeResult As String = ""
    ''' <summary>
    ''' Counts Scan_Result events since the last reset and is shown as the prefix of the report, for
    ''' example "2 Result(s):".
    ''' </summary>
    Dim ResultCount As Integer = 0
    ''' <summary>
    ''' Mirrors the check state of mnuDeskewItem. It is copied into BarcodeReader.Deskew only when a
    ''' read starts.
    ''' </summary>
    Dim DeskewImage As Boolean = False
#End Region

    ''' <summary>
    ''' Filters typing in the page box so only backspace (8), Enter (13) and the digits 0-9 (48 to
    ''' 57) reach the text. For example, typing "a" gives 97, falls to Case Else, is zeroed and is
    ''' then swallowed.
    ''' </summary>
    Private Sub tstxtPages_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tstxtPages.KeyPress
        Dim KeyAscii As Integer = Asc(e.KeyChar)

        Select Case KeyAscii
            Case 8
                'A = Allows Backspace

            Case 13
                'A = Allows Enter
            Case 48 To 57
                'A = Allows 0 To 9 the numbers
            Case Else
                KeyAscii = 0 'This resets the keys'
        End Select
        ' A zero code marks a rejected key; setting Handled to True stops the text box from
        ' inserting that character, while False lets the allowed keys through.
        If Not KeyAscii = 0 Then
            e.Handled = False
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' The success flag is not consulted; the box is shown whenever the reader finishes. With no
    ''' results it reads "0 Result(s):" followed by an empty list.
    ''' </summary>
    Private Sub BarcodeReader_Scan_Finished(ByVal Sucess As Boolean) Handles BarcodeReader.Scan_Finished
        MsgBox(ResultCount.ToString + " Result(s):" + vbNewLine + BarcodeResult, MsgBoxStyle.OkOnly, "ImgBarcodes")
    End Sub

    ''' <summary>
    ''' Runs once per decoded barcode. For example, result "12345" of type "Code39" raises the count
    ''' by one and appends "Barcode: 12345, Type: Code39" plus a line break.
    ''' </summary>
    Private Sub BarcodeReader_Scan_Result(ByVal BarcodeType As String, ByVal Result As String) Handles BarcodeReader.Scan_Result
        ResultCount += 1
        BarcodeResult &= "Barcode: " + Result & ", Type: " & BarcodeType + vbNewLine
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        OpenFileDialog1.ShowDialog()
    End Sub

    ''' <summary>
    ''' FileOk fires only when the dialog is confirmed, so cancelling leaves the current image in
    ''' place. The file name is set before Display, and the best fit is applied after the new image
    ''' is shown.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        ImgEdit1.FileName = OpenFileDialog1.FileName
        ImgEdit1.Display()
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.BestFit, True)
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' After moving, the page box is rewritten from Selected_Page, so it shows the page the viewer
    ''' reports rather than a count kept by the form.
    ''' </summary>
    Private Sub mnPagePrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnPagePrevious.Click
        ImgEdit1.PreviousPage()
        tstxtPages.Text = ImgEdit1.Selected_Page.ToString
    End Sub

    Private Sub mnuPageNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPageNext.Click
        ImgEdit1.NextPage()
        tstxtPages.Text = ImgEdit1.Selected_Page.ToString
    End Sub

    ''' <summary>
    ''' Jumps to the typed page only on Enter and only when the text is numeric. An empty box fails
    ''' IsNumeric and does nothing.
    ''' </summary>
    Private Sub tstxtPages_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tstxtPages.KeyDown
        If e.KeyCode = Keys.Enter AndAlso IsNumeric(tstxtPages.Text) Then
            ImgEdit1.Page = CInt(tstxtPages.Text)
        End If
    End Sub

    ''' <summary>
    ''' These three fit modes are duplicated by the toolbar buttons below and by the best fit
    ''' applied on file open.
    ''' </summary>
    Private Sub mnuOriginalSize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOriginalSize.Click
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
    End Sub

    Private Sub mnuBestFit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBestFit.Click
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.BestFit, True)
    End Sub

    Private Sub mnuFitToWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFitToWidth.Click
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.FitToWidth, True)
    End Sub

    ''' <summary>
    ''' The rotate, flip and mirror commands go straight to the viewer; the form keeps no
    ''' orientation state of its own.
    ''' </summary>
    Private Sub mnuRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateLeft.Click
        ImgEdit1.RotateLeft()
    End Sub

    Private Sub mnuRotateFlip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateFlip.Click
        ImgEdit1.Flip()
    End Sub

    Private Sub mnuRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateRight.Click
        ImgEdit1.RotateRight()
    End Sub

    Private Sub mnuRotateMirror_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRotateMirror.Click
        ImgEdit1.Mirror()
    End Sub

    ''' <summary>
    ''' Zoom steps are left entirely to the viewer; the form tracks no zoom level.
    ''' </summary>
    Private Sub mnuMoreZoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMoreZoom.Click
        ImgEdit1.MoreZoom()
    End Sub

    Private Sub mnuLessZoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLessZoom.Click
        ImgEdit1.LessZoom()
    End Sub

    ''' <summary>
    ''' A new About form is created on each click and shown modally, so the main window waits until
    ''' it closes.
    ''' </summary>
    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Dim AboutForm As New frmAbout
        AboutForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Each of the ten symbology handlers clears the other nine entries and then sets BarcodeType,
    ''' making the menu act as a single-choice group. The clicked entry's own check is not set in
    ''' these handlers, and adding a symbology means adding a line to every handler in the group.
    ''' </summary>
    Private Sub mnuCode11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCode11.Click
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Code11
    End Sub

    ''' <summary>
    ''' Same group pattern as Code11: nine other entries cleared, then Code128 selected on the
    ''' reader.
    ''' </summary>
    Private Sub mnuCode128_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCode128.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Code128

    End Sub

    Private Sub mnuCode39_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCode39.Click
        mnuCode11.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Code39

    End Sub

    Private Sub mnuCode93_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCode93.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Code93
    End Sub

    Private Sub mnuEAN13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEAN13.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.EAN13
    End Sub

    Private Sub mnuEAN8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEAN8.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.EAN8
    End Sub

    Private Sub mnuUPCA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUPCA.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.UPCA
    End Sub

    Private Sub mnuInterleaved2of5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInterleaved2of5.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuCodabar.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Interleaved2of5
    End Sub

    Private Sub mnuCodabar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCodabar.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuAuto.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Codabar
    End Sub


    ''' <summary>
    ''' Auto is part of the same exclusive group, so choosing it clears any specific symbology both
    ''' in the menu and on the reader.
    ''' </summary>
    Private Sub mnuAuto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAuto.Click
        mnuCode11.Checked = False
        mnuCode39.Checked = False
        mnuCode93.Checked = False
        mnuEAN8.Checked = False
        mnuEAN13.Checked = False
        mnuInterleaved2of5.Checked = False
        mnuCodabar.Checked = False
        mnuCode128.Checked = False
        mnuUPCA.Checked = False
        BarcodeReader.BarcodeType = Barcode_Type.Auto
    End Sub

    ''' <summary>
    ''' Each of the five direction handlers clears the other four entries and then sets
    ''' BarcodeDirection; All is one choice in this group, not a combination of the others.
    ''' </summary>
    Private Sub mnuLeftToRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLeftToRight.Click
        mnuTopToBottom.Checked = False
        mnuRightToLeft.Checked = False
        mnuBottomToTop.Checked = False
        mnuAll.Checked = False
        BarcodeReader.BarcodeDirection = ScanDirection.LeftToRight
    End Sub

    Private Sub mnuTopToBottom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTopToBottom.Click
        mnuLeftToRight.Checked = False
        mnuRightToLeft.Checked = False
        mnuBottomToTop.Checked = False
        mnuAll.Checked = False
        BarcodeReader.BarcodeDirection = ScanDirection.TopToBottom
    End Sub

    Private Sub mnuRightToLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRightToLeft.Click
        mnuTopToBottom.Checked = False
        mnuLeftToRight.Checked = False
        mnuBottomToTop.Checked = False
        mnuAll.Checked = False
        BarcodeReader.BarcodeDirection = ScanDirection.RightToLeft
    End Sub

    Private Sub mnuBottomToTop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBottomToTop.Click
        mnuTopToBottom.Checked = False
        mnuRightToLeft.Checked = False
        mnuLeftToRight.Checked = False
        mnuAll.Checked = False
        BarcodeReader.BarcodeDirection = ScanDirection.BottomToTop
    End Sub

    ''' <summary>
    ''' Choosing All unchecks the four single directions, and choosing any single direction unchecks
    ''' All.
    ''' </summary>
    Private Sub mnuAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAll.Click
        mnuTopToBottom.Checked = False
        mnuRightToLeft.Checked = False
        mnuBottomToTop.Checked = False
        mnuLeftToRight.Checked = False
        BarcodeReader.BarcodeDirection = ScanDirection.All
    End Sub

#Region "Toolbar"
    ''' <summary>
    ''' The toolbar region repeats menu commands one for one, so a change to a menu action has to be
    ''' copied to the matching button.
    ''' </summary>
    Private Sub tsbtnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnOpen.Click
        OpenFileDialog1.ShowDialog()
    End Sub

    Private Sub tsbtnRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnRotateLeft.Click
        ImgEdit1.RotateLeft()
    End Sub

    Private Sub tsbtnFlip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnFlip.Click
        ImgEdit1.Flip()
    End Sub

    Private Sub tsbtnRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnRotateRight.Click
        ImgEdit1.RotateRight()
    End Sub

    Private Sub tsbtnZoomUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnZoomUp.Click
        ImgEdit1.MoreZoom()

    End Sub

    Private Sub tsbtnZoomDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnZoomDown.Click
        ImgEdit1.LessZoom()
    End Sub

    ''' <summary>
    ''' PageDown maps to PreviousPage and PageUp to NextPage, and both resync the page box just as
    ''' the menu items do.
    ''' </summary>
    Private Sub tsbtnPageDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnPageDown.Click
        ImgEdit1.PreviousPage()
        tstxtPages.Text = ImgEdit1.Selected_Page.ToString
    End Sub

    Private Sub tsbtnPageUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnPageUp.Click
        ImgEdit1.NextPage()
        tstxtPages.Text = ImgEdit1.Selected_Page.ToString
    End Sub

    Private Sub tsbtnActualSize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnActualSize.Click
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
    End Sub

    Private Sub tsbtnBestFit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnBestFit.Click
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.BestFit, True)
    End Sub

    Private Sub tsbtnFitWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnFitWidth.Click
        ImgEdit1.FitTo(ImgEdit.ImgEdit.ImageFit.FitToWidth, True)
    End Sub

    ''' <summary>
    ''' The Help button opens the same modal About form as the menu entry.
    ''' </summary>
    Private Sub tsbtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnHelp.Click
        Dim AboutForm As New frmAbout
        AboutForm.ShowDialog()
    End Sub
#End Region

    ''' <summary>
    ''' Starts a decode of whatever the viewer currently displays. The results come back only
    ''' through the Scan_Result and Scan_Finished handlers, not from a return value.
    ''' </summary>
    Private Sub mnuReadBarcodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReadBarcodes.Click
        ' Both fields are cleared before anything else, because the event handlers only append and
        ' increment.
        BarcodeResult = ""
        ResultCount = 0
        Dim BarImage As Bitmap = ImgEdit1.GetDisplayedImage
        ' With no image displayed, the handler leaves silently with the fields already cleared,
        ' and no reader call or message follows.
        If BarImage Is Nothing Then Exit Sub

        ' Copies the menu check into the reader on every read, so a change to the option takes
        ' effect at the next read.
        If mnuStopOnFirstResult.Checked = True Then
            BarcodeReader.StopOnFirstResult = True
        Else
            BarcodeReader.StopOnFirstResult = False
        End If
        ' The deskew choice is held in the form field and applied here.
        BarcodeReader.Deskew = DeskewImage
        ' The reader receives the bitmap exactly as the viewer displays it, so a rotation or flip
        ' applied in the viewer affects what is scanned.
        BarcodeReader.ReadBarcodes(BarImage)

    End Sub

    ''' <summary>
    ''' Toggles the menu check and DeskewImage together, so the two always hold the same value after
    ''' each click.
    ''' </summary>
    Private Sub mnuDeskewItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeskewItem.Click
        If mnuDeskewItem.Checked = True Then
            mnuDeskewItem.Checked = False
            DeskewImage = False
        Else
            mnuDeskewItem.Checked = True
            DeskewImage = True
        End If
    End Sub
End Class
