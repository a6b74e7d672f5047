Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The magnifier glass that ImgEdit shows over its image: pic shows the part under the mouse,
''' magnified Zoom times; the user sets Zoom in the box below it, which raises ZoomChanged.
''' ImgEdit places the part by a picture of 100 x 100 pixels and a zoom of 1 to 4.
''' </summary>
Public Class frmGlass
    Inherits Form

    Public WithEvents pic As PictureBox
    Private WithEvents nudZoom As NumericUpDown

    Public Event ZoomChanged(ByVal zoom As Double)

    Public Sub New()
        pic = New PictureBox
        nudZoom = New NumericUpDown
        pic.Dock = DockStyle.Fill
        nudZoom.Dock = DockStyle.Bottom
        nudZoom.Minimum = 1
        nudZoom.Maximum = 4
        nudZoom.Value = 1
        Me.Text = "Glass"
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(100, 100 + nudZoom.Height)
        Me.Controls.Add(pic)
        Me.Controls.Add(nudZoom)
    End Sub

    Public ReadOnly Property Zoom() As Double
        Get
            Return CDbl(nudZoom.Value)
        End Get
    End Property

    Private Sub nudZoom_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudZoom.ValueChanged
        RaiseEvent ZoomChanged(Zoom)
    End Sub

End Class
