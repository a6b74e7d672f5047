' Holds GraphicObject items in a CollectionBase list and sets each object's Container to this
' collection when it is added or inserted, so image objects can read HorizontalResolution and
' VerticalResolution from here when they autosize in Draw. DrawObjects paints the items in list
' order under a scale, and PrintObjects paints them with no scale. FindObjectAtPoint searches in
' the opposite order, so the object painted last is the one picked. DrawSelectedObject applies the
' same scale as DrawObjects, then outlines one object with a dashed rectangle.
Imports System.Collections
Imports System.Drawing.Drawing2D
Imports System.Drawing

<Serializable()> _
Public Class GraphicObjectCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Default of 72 per inch. Autosizing image objects compute image pixels divided by image DPI,
    ''' times this value: a 144-pixel-wide image at 96 DPI gets a width of 144 / 96 * 72 = 108.
    ''' </summary>
    Protected m_HorizRes As Integer = 72
    Protected m_VertRes As Integer = 72

    Public Sub DrawSelectedObject(ByVal g As Graphics, ByVal selectedObject As GraphicObject, ByVal Scale As Single)
        Dim gsContainer As GraphicsContainer
        Dim gsContainer2 As GraphicsContainer
        Dim selectedPen As Pen

        gsContainer = g.BeginContainer
        ' Prepend scales the object coordinates before any transform the caller already set, as
        ' DrawObjects does, so the outline lands on the drawn object.
        g.ScaleTransform(Scale, Scale, MatrixOrder.Prepend)
        ' Ending the inner and then the outer container restores the caller's Graphics state,
        ' which removes the scale, the page unit and the rotation set below.
        gsContainer2 = g.BeginContainer
        g.PageUnit = GraphicsUnit.Pixel
        If (Not selectedObject Is Nothing) Then
            selectedPen = New Pen(Color.FromKnownColor(KnownColor.HotTrack))
            selectedPen.DashStyle = Drawing2D.DashStyle.Dash
            selectedPen.Width = 2.0
            ' Rotates about the object's top-left corner (X, Y), the same pivot the image Draw
            ' methods use. Prepending applies the rotation in object coordinates before the scale,
            ' so the outline turns with the drawn object.
            If selectedObject.Rotation <> 0.0 Then
                Dim m As Matrix = g.Transform
                m.RotateAt(selectedObject.Rotation, New PointF(CType(selectedObject.X, Single), CType(selectedObject.Y, Single)), Drawing2D.MatrixOrder.Prepend)
                g.Transform = m
                ' The Transform getter returns a copy and the setter copies the matrix in, so m
                ' can be disposed once it is assigned.
                m.Dispose()
            End If
            g.DrawRectangle(selectedPen, selectedObject.X, selectedObject.Y, selectedObject.Width, selectedObject.Height)
            selectedPen.Dispose()
        End If
        g.EndContainer(gsContainer2)
        g.EndContainer(gsContainer)
    End Sub

    Public Sub DrawObjects(ByVal g As Graphics, ByVal Scale As Single)
        Dim ObjectIdx As Integer
        Dim graphObj As GraphicObject
        Dim returnTransform As Matrix
        Dim gsContainer As GraphicsContainer

        ' Saved here and assigned back after the container ends, so the scale set below does not
        ' reach later drawing on g.
        returnTransform = g.Transform
        gsContainer = g.BeginContainer()
        g.PageUnit = GraphicsUnit.Pixel
        ' ScaleTransform prepends by default, matching DrawSelectedObject. With Scale 2, an object
        ' at X = 10 is drawn at 20 pixels.
        g.ScaleTransform(Scale, Scale)

        If (Not InnerList Is Nothing) AndAlso InnerList.Count > 0 Then
            For ObjectIdx = 0 To InnerList.Count() - 1
                ' Objects are drawn in list order, so a later item paints over an earlier one
                ' where they overlap.
                graphObj = CType(InnerList.Item(ObjectIdx), GraphicObject)
                graphObj.Draw(g)
            Next
        End If
        g.EndContainer(gsContainer)
        g.Transform = (returnTransform)
    End Sub

    ''' <summary>
    ''' Applies no container and no scale, and leaves PageUnit set to Pixel on the caller's Graphics
    ''' afterwards.
    ''' </summary>
    Public Sub PrintObjects(ByVal g As Graphics)
        Dim ObjectIdx As Integer
        Dim graphObj As GraphicObject

        g.PageUnit = GraphicsUnit.Pixel

        If (Not InnerList Is Nothing) AndAlso InnerList.Count > 0 Then
            For ObjectIdx = 0 To InnerList.Count() - 1
                graphObj = CType(InnerList.Item(ObjectIdx), GraphicObject)
                graphObj.Draw(g)
            Next
        End If
    End Sub

    Public Function FindObjectAtPoint(ByVal pt As Point) As GraphicObject
        Dim ObjectIdx As Integer
        Dim graphObj As GraphicObject

        If (Not InnerList Is Nothing) AndAlso InnerList.Count > 0 Then
            ' Walks from the end of the list, so the topmost (last drawn) object that contains the
            ' point wins. Returns Nothing for an empty list or when nothing is hit.
            For ObjectIdx = InnerList.Count - 1 To 0 Step -1
                graphObj = CType(InnerList.Item(ObjectIdx), GraphicObject)
                If graphObj.HitTest(pt) Then
                    Return graphObj
                End If
            Next
        End If
        Return Nothing
    End Function

    Property HorizontalResolution() As Integer
        Get
            Return m_HorizRes
        End Get
        Set(ByVal Value As Integer)
            m_HorizRes = Value
        End Set
    End Property

    Property VerticalResolution() As Integer
        Get
            Return m_VertRes
        End Get
        Set(ByVal Value As Integer)
            m_VertRes = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies references through Add, so each shared object's Container now points to this new
    ''' collection rather than the source.
    ''' </summary>
    Public Sub New(ByVal value As GraphicObjectCollection)
        Me.AddRange(value)
    End Sub

    Public Sub New(ByVal value() As GraphicObject)
        Me.AddRange(value)
    End Sub

    Default Public Overloads Property Item(ByVal index As Integer) As GraphicObject
        Get
            Return CType(List(index), GraphicObject)
        End Get
        Set(ByVal Value As GraphicObject)
            ' Unlike Add and Insert, this setter leaves the object's Container unchanged.
            List(index) = Value
        End Set
    End Property

    Public Function Add(ByVal value As GraphicObject) As Integer
        ' Dereferences value before adding, so Nothing throws here. Insert checks for Nothing
        ' instead.
        value.Container = Me
        Return (List.Add(value))
    End Function

    Public Sub AddRange(ByVal value() As GraphicObject)
        Dim I As Integer = 0
        While (I < value.Length)
            Me.Add(value(I))
            I = I + 1
        End While
    End Sub

    Public Sub AddRange(ByVal value As GraphicObjectCollection)
        Dim I As Integer = 0
        While (I < value.Count)
            ' Reads through the default Item property, so every element is cast to GraphicObject.
            Me.Add(value(I))
            I = I + 1
        End While
    End Sub

    Public Function Contains(ByVal value As GraphicObject) As Boolean
        Return (List.Contains(value))
    End Function

    Public Sub CopyTo(ByVal array() As GraphicObject, ByVal index As Integer)
        List.CopyTo(array, index)
    End Sub

    Public Function IndexOf(ByVal value As GraphicObject) As Integer
        Return (List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As GraphicObject)
        If (Not value Is Nothing) Then
            value.Container = Me
        End If
        List.Insert(index, value)
    End Sub

    ''' <summary>
    ''' Returns the typed enumerator so For Each over the collection yields GraphicObject instead of
    ''' Object.
    ''' </summary>
    Public Function GetEnumerator() As GraphicObjectCollection.GraphicObjectEnumerator
        Return New GraphicObjectCollection.GraphicObjectEnumerator(Me)
    End Function

    Public Class GraphicObjectEnumerator
        Implements System.Collections.IEnumerator
        Private baseEnumerator As IEnumerator

        Public Sub New(ByVal mappings As GraphicObjectCollection)
            Me.baseEnumerator = CType(mappings, IEnumerable).GetEnumerator
        End Sub

        Public ReadOnly Property Current() As GraphicObject
            Get
                Return CType(Me.baseEnumerator.Current, GraphicObject)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return baseEnumerator.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean
            Return baseEnumerator.MoveNext()
        End Function

        Public Function IEnumerator_MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Return baseEnumerator.MoveNext
        End Function

        Public Sub Reset()
            baseEnumerator.Reset()
        End Sub

        Public Sub IEnumerator_Reset() Implements System.Collections.IEnumerator.Reset
            baseEnumerator.Reset()
        End Sub
    End Class

    ''' <summary>
    ''' Removal does not clear the object's Container, which still points to this collection.
    ''' </summary>
    Public Sub Remove(ByVal value As GraphicObject)
        List.Remove(value)
    End Sub

End Class
