' Abstract base for graphics drawn from an image, which each subclass supplies through GetImage.
Imports System.Drawing
Imports System.Drawing.Drawing2D

<Serializable()> _
Public MustInherit Class ImageGraphic
    Inherits GraphicObject
    Protected Sub New()
        MyBase.New()
    End Sub

    Public MustOverride Function GetImage() As Image

End Class
