''' <summary>Raised when another annotation, or none, is selected.</summary>
Friend Class SelectionChangedEventArgs
    Inherits EventArgs
    Friend ReadOnly GraphicObject As GraphicObject

    Friend Sub New(ByVal graphicObject As GraphicObject)
        Me.GraphicObject = graphicObject
    End Sub
End Class

''' <summary>Raised when an annotation is moved, turned or selected, with a message for a status bar.</summary>
Friend Class StatusUpdateEventArgs
    Inherits EventArgs
    Friend ReadOnly UpdateType As StatusUpdateType
    Friend ReadOnly GraphicObject As GraphicObject
    Friend ReadOnly Message As String
    Friend ReadOnly Position As Point
    Friend ReadOnly Rotation As Single

    Friend Sub New(ByVal updateType As StatusUpdateType, ByVal graphicObject As GraphicObject, ByVal message As String, ByVal position As Point, ByVal rotation As Single)
        Me.UpdateType = updateType
        Me.GraphicObject = graphicObject
        Me.Message = message
        Me.Position = position
        Me.Rotation = rotation
    End Sub
End Class
