Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shown by the licence providers of ImgEdit and ImgAnnotations for a demo key at design time:
''' it gives the registration code of this machine (clsImgManager.RegCode), once a session.
''' </summary>
Public Class frmRegistration
    Inherits Form

    Private lblCode As New Label
    Private txtCode As New TextBox
    Private btnOK As New Button

    Public Sub New()
        lblCode.Text = "Registration code:"
        lblCode.SetBounds(12, 12, 300, 20)
        txtCode.ReadOnly = True
        txtCode.SetBounds(12, 36, 300, 20)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(237, 68, 75, 25)
        Me.Text = "Registration"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(324, 105)
        Me.AcceptButton = btnOK
        Me.Controls.AddRange(New Control() {lblCode, txtCode, btnOK})
    End Sub

    Private Sub frmRegistration_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        txtCode.Text = clsImgManager.RegCode
        clsImgManager.RegVisible = True
    End Sub

End Class
