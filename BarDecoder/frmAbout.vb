''' <summary>
''' The About box of BarDecoder, shown by Help > About and the toolbar's Help button.
''' </summary>
Public Class frmAbout
    Inherits Form

    Private lblProduct As New Label
    Private lblVersion As New Label
    Private lblDescription As New Label
    Private btnOK As New Button

    Public Sub New()
        lblProduct.Text = "BarDecoder"
        lblProduct.Font = New Font(Me.Font, FontStyle.Bold)
        lblProduct.SetBounds(12, 12, 300, 20)
        ' My.Application.Info.Version reads the version of the running assembly, so this label
        ' changes with each build without any edit here.
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString
        lblVersion.SetBounds(12, 36, 300, 20)
        lblDescription.Text = "Opens an image, views it and reads its barcodes."
        lblDescription.SetBounds(12, 60, 300, 20)
        btnOK.Text = "OK"
        ' With DialogResult set, a click closes a dialog shown by ShowDialog and returns OK to the
        ' caller.
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(237, 92, 75, 25)
        Me.Text = "About BarDecoder"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(324, 129)
        Me.AcceptButton = btnOK
        ' Pointing both AcceptButton and CancelButton at OK lets Enter and Esc each close the box.
        Me.CancelButton = btnOK
        Me.Controls.AddRange(New Control() {lblProduct, lblVersion, lblDescription, btnOK})
    End Sub

End Class
