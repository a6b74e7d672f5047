''' <summary>
''' Lets an annotation side file (.anN) bring back only what Save_Annotations writes into it: the
''' objects of the Annotations library and the drawing values that they hold. Any other type in the
''' file stops the read before an object of it is made.
''' </summary>
Friend Class AnnotationsBinder
    Inherits System.Runtime.Serialization.SerializationBinder

    Private Shared ReadOnly Values() As Type = {GetType(ArrayList), GetType(Bitmap), GetType(Color), GetType(Font), GetType(FontStyle), GetType(GraphicsUnit), GetType(Point), GetType(Size)}

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim found As Type = Type.GetType(typeName & ", " & assemblyName)
        If found IsNot Nothing AndAlso (found.Assembly Is GetType(GraphicObjectCollection).Assembly OrElse Values.Contains(found)) Then Return found
        Throw New Runtime.Serialization.SerializationException("An annotation file holds no " & typeName & ".")
    End Function
End Class
