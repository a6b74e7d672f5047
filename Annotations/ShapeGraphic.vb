' Abstract base that stores line and fill settings for shape graphics and leaves Draw to
' subclasses. Only LineWidth checks its input; the color, fill and transparency setters accept any
' value.
Imports System.Drawing

<Serializable()> _
Public MustInherit Class ShapeGraphic
    Inherits GraphicObject
    Protected m_lineWidth As Single = 1.0F
    Protected m_lineColor As Color = Color.Black
    Protected m_fillColor As Color = Color.White
    Protected m_fill As Boolean = False
    ''' <summary>
    ''' Defaults to 255 and is stored unchecked, so any Integer, including values outside 0 to 255,
    ''' is kept as given.
    ''' </summary>
    Protected m_fillTransparency As Integer = 255

    Public Sub New()

    End Sub

    Public Overridable Property LineWidth() As Single
        Get
            Return m_lineWidth
        End Get
        Set(ByVal Value As Single)
            ' Zero or a negative width throws ArgumentOutOfRangeException. A fractional width such
            ' as 0.5 is accepted.
            If (Value > 0) Then
                m_lineWidth = Value
            Else
                Throw New System.ArgumentOutOfRangeException("LineWidth", "Line Width must be > 0")
            End If
        End Set
    End Property

    Public Overridable Property LineColor() As Color
        Get
            Return m_lineColor
        End Get

        Set(ByVal Value As Color)
            m_lineColor = Value
        End Set
    End Property

    Public Overridable Property Fill() As Boolean
        Get
            Return m_fill
        End Get

        Set(ByVal Value As Boolean)
            m_fill = Value
        End Set
    End Property

    Public Overridable Property FillColor() As Color
        Get
            Return m_fillColor
        End Get

        Set(ByVal Value As Color)
            m_fillColor = Value
        End Set
    End Property

    Public Overridable Property Fill_Transparency() As Integer
        Get
            Return m_fillTransparency
        End Get

        Set(ByVal Value As Integer)
            m_fillTransparency = Value
        End Set
    End Property

End Class
