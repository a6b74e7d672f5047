Imports System.Drawing
Imports System.Drawing.Drawing2D

<Serializable()> _
Partial Public MustInherit Class GraphicObject
    ''' <summary>
    ''' Position and size are in pixels of the page. Rotation is in degrees, clockwise, about
    ''' the upper left corner (X, Y).
    ''' </summary>
    Protected m_Position As Point
    Protected m_Size As Size
    Protected m_Rotation As Single
    Protected m_AutoSize As Boolean
    Protected m_Container As GraphicObjectCollection

    Public MustOverride Sub Draw(ByVal g As Graphics)

    ''' <summary>
    ''' The assembly of the code that asks for an object: the first frame of the stack outside
    ''' this assembly. The constructors check it as they check the object handed in.
    ''' </summary>
    Protected Shared Function CallingAssembly() As System.Reflection.Assembly
        Return New StackTrace().GetFrames().Select(Function(s) s.GetMethod.DeclaringType.Assembly).First(Function(a) a IsNot GetType(GraphicObject).Assembly)
    End Function

    Property Container() As GraphicObjectCollection
        Get
            Container = m_Container
        End Get
        Set(ByVal Value As GraphicObjectCollection)
            m_Container = Value
        End Set
    End Property

    ''' <summary>
    ''' Rotates the object's rectangle about (X, Y) as Draw does, then tests the point against
    ''' the rotated outline, not the unrotated box.
    ''' </summary>
    Public Overridable Overloads Function HitTest(ByVal pt As Point) As Boolean
        Dim transformedPath As GraphicsPath = New GraphicsPath
        Dim matrix As Matrix = New Matrix

        ' Translation is already baked into the path
        ' Add the rectangle to the graphics path then rotate it about
        ' its upper left corner. 
        transformedPath.AddRectangle(New Rectangle(X, Y, Width, Height))
        If Rotation <> 0 Then
            matrix.RotateAt(Rotation, New PointF(CType(X, Single), CType(Y, Single)), MatrixOrder.Append)
        End If

        ' Let the Transform method of the path apply the rotation.
        transformedPath.Transform(matrix)
        HitTest = transformedPath.IsVisible(pt)
        transformedPath.Dispose()
        matrix.Dispose()
    End Function

    ''' <summary>
    ''' True only when rect wholly contains the rounded axis-aligned bounds of the rotated
    ''' outline; partial overlap gives False. Example: 100x20 at (0,0) rotated 90 has bounds
    ''' (-20,0,20,100).
    ''' </summary>
    Public Overridable Overloads Function HitTest(ByVal rect As Rectangle) As Boolean
        Dim transformedPath As GraphicsPath = New GraphicsPath
        Dim bounds As Rectangle
        Dim matrix As Matrix = New Matrix

        ' Translation is already baked into the path
        ' Add the rectangle to the graphics path then rotate it about
        ' its upper left corner. 
        transformedPath.AddRectangle(New Rectangle(X, Y, Width, Height))
        If Rotation <> 0 Then
            matrix.RotateAt(Rotation, New PointF(CType(X, Single), CType(Y, Single)), MatrixOrder.Append)
        End If
        transformedPath.Transform(matrix)
        ' Get the bounds of the path to determine if it contains the rectangle
        bounds = Rectangle.Round(transformedPath.GetBounds)
        transformedPath.Dispose()
        matrix.Dispose()
        Return (rect.Contains(bounds))
    End Function

    ''' <summary>
    ''' Every constructor starts here: an object sizes itself (AutoSize) until a size is given.
    ''' </summary>
    Protected Sub New()
        m_AutoSize = True
    End Sub

    Protected Sub New(ByVal graphicPosition As Point)
        MyClass.New()
        SetPosition(graphicPosition)
    End Sub

    ''' <summary>
    ''' Giving a size turns AutoSize off, so Draw keeps this size instead of deriving it from
    ''' the image.
    ''' </summary>
    Protected Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size)
        MyClass.New(graphicPosition)
        Me.SetSize(graphicSize)
        Me.AutoSize = False
    End Sub

    ''' <summary>
    ''' Rotation goes through the property, so an out of range value throws here.
    ''' </summary>
    Protected Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single)
        MyClass.New()
        Me.SetPosition(graphicPosition)
        Me.Rotation = Rotation
    End Sub

    Protected Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal Rotation As Single)
        MyClass.New(graphicPosition, Rotation)
        Me.SetSize(graphicSize)
        Me.AutoSize = False
    End Sub

    Public Overridable Property AutoSize() As Boolean
        Get
            Return (m_AutoSize)
        End Get
        Set(ByVal Value As Boolean)
            If (Value <> m_AutoSize) Then
                m_AutoSize = Value
            End If
        End Set
    End Property

    Public Overridable Property X() As Integer
        Get
            Return (m_Position.X)
        End Get
        Set(ByVal Value As Integer)
            m_Position.X = Value
        End Set
    End Property

    Public Overridable Property Y() As Integer
        Get
            Return (m_Position.Y)
        End Get
        Set(ByVal Value As Integer)
            m_Position.Y = Value
        End Set
    End Property

    ''' <summary>
    ''' Point is a value type, so the returned copy can be changed without moving the object.
    ''' </summary>
    Public Overridable Function GetPosition() As Point
        Dim curPosition As Point = New Point(m_Position.X, m_Position.Y)
        Return (curPosition)
    End Function

    Public Overridable Sub SetPosition(ByVal Value As Point)
        m_Position = Value
    End Sub

    Public Overridable Property Height() As Integer
        Get
            Return (m_Size.Height)
        End Get
        Set(ByVal Value As Integer)
            m_Size.Height = Value
        End Set
    End Property

    Public Overridable Property Width() As Integer
        Get
            Return (m_Size.Width)
        End Get
        Set(ByVal Value As Integer)
            m_Size.Width = Value
        End Set
    End Property

    Public Overridable Sub SetSize(ByVal Value As Size)
        m_Size = Value
    End Sub

    Public Overridable Function GetSize() As Size
        Dim curSize As Size = New Size(m_Size.Width, m_Size.Height)
        Return (curSize)
    End Function

    ''' <summary>
    ''' Only magnitudes strictly below 360 are stored: 359.9 and -359.9 pass, while 360, -360
    ''' and NaN throw and leave the old value.
    ''' </summary>
    Public Overridable Property Rotation() As Single
        Get
            Return (m_Rotation)
        End Get
        Set(ByVal Value As Single)
            If (Math.Abs(Value) < 360) Then
                m_Rotation = Value
            Else
                Throw New System.ArgumentOutOfRangeException("Rotation", "Rotation must be between -360.0 and 360.0")
            End If
        End Set
    End Property

End Class
