Option Strict On
Option Explicit On
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Security.Permissions


''' <summary>
''' A custom graphic class based on GraphicObject superclass.  Draws a text label, optionally on a filled and outlined box, on the graphics object passed.
''' </summary>
<Serializable()> _
<StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> _
Public Class TextGraphic
    Inherits GraphicObject

#Region " Class Member Declarations "
    ''' <summary>
    ''' Defaults give black text with no box. Font starts as Nothing and must be set before
    ''' Draw, because MeasureString throws on a null font.
    ''' </summary>
    Protected m_Font As Font
    Protected m_Text As String = ""
    Protected m_Color As Color = Color.Black
    Protected m_lineWidth As Single = 1.0F
    Protected m_lineColor As Color = Color.Black
    Protected m_fillColor As Color = Color.White
    Protected m_fill As Boolean = False
    ''' <summary>
    ''' Alpha for the box fill: 255 is opaque and 0 is fully transparent.
    ''' </summary>
    Protected m_fillTransparency As Integer = 255
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Rejects the object unless the assembly of f's type and that of the calling code pass
    ''' verify. A null f fails at GetType and is reported the same way.
    ''' </summary>
    Public Sub New(ByVal f As Object)
        Try
            Dim callerAssembly As Assembly = Assembly.GetAssembly(f.GetType())
            If Not verify(callerAssembly) OrElse Not verify(CallingAssembly()) Then
                Throw New Exception("Unrecognized assembly.")
            End If
        Catch ex As Exception
            ' The "Unrecognized assembly." exception is caught here as well, so the caller
            ' sees "Error recognizing assembly. Unrecognized assembly."
            Throw New Exception("Error recognizing assembly. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a text graphic at the given position with the given text, font and color.
    ''' </summary>
    Public Sub New(ByVal graphicPosition As Point, ByVal text As String, ByVal textFont As Font, ByVal textColor As Color, ByVal f As Object)
        ' The assembly check runs before any property is set, so a rejected caller never gets
        ' a configured object.
        Me.New(f)
        Me.SetPosition(graphicPosition)
        Me.Font = textFont
        Me.Text = text
        Me.Color = textColor
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal text As String, ByVal textFont As Font, ByVal textColor As Color, ByVal Rotation As Single, ByVal f As Object)
        Me.New(graphicPosition, text, textFont, textColor, f)
        ' Rotation is applied last. Draw reads it as degrees about the graphic's position.
        Me.Rotation = Rotation
    End Sub

    ''' <summary>
    ''' Compares the public key token in the name of the given assembly with the token of the
    ''' assembly that GetCallingAssembly reports: this one, whose constructor calls verify.
    ''' </summary>
    Private Function verify(ByVal callerAssembly As Assembly) As Boolean
        Try
            Dim ownName As String = callerAssembly.FullName
            Dim callerToken, ownToken As String
            Dim callingName As String = Assembly.GetCallingAssembly().FullName
            Dim callingIndex As Integer = callingName.LastIndexOf("PublicKeyToken")
            Dim ownIndex As Integer = ownName.LastIndexOf("PublicKeyToken")
            ' The 31 characters are "PublicKeyToken=" (15) plus a 16-digit hex token. A name
            ' ending in "PublicKeyToken=null" is too short, so Substring throws and the Catch
            ' returns False. A missing token gives index -1 and fails the same way.
            callerToken = callingName.Substring(callingIndex, 31)
            ownToken = ownName.Substring(ownIndex, 31)
            verify = callerToken.Equals(ownToken)
        Catch
            verify = False
        End Try

    End Function
#End Region

#Region "Line Properties"
    Public Overridable Property LineWidth() As Single
        Get
            Return m_lineWidth
        End Get
        Set(ByVal Value As Single)
            ' This also rejects NaN, since NaN > 0 is False.
            If Value > 0 Then
                m_lineWidth = Value
            Else
                Throw New ArgumentOutOfRangeException("LineWidth", "Line Width must be > 0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Controls the color of lines used to draw the graphic.
    ''' </summary>
    Public Overridable Property LineColor() As Color
        Get
            Return m_lineColor
        End Get
        Set(ByVal Value As Color)
            m_lineColor = Value
        End Set
    End Property


#End Region

#Region "Fill Properties"
    Public Overridable Property FillTransparency() As Integer
        Get
            Return m_fillTransparency
        End Get
        Set(ByVal Value As Integer)
            ' There is no range check here. A value outside 0 to 255 is stored, and Draw then
            ' throws from Color.FromArgb when Fill is on.
            m_fillTransparency = Value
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

#End Region

#Region "Text Properties"
    Public Property Font() As Font
        Get
            Return m_Font
        End Get
        Set(ByVal Value As Font)
            m_Font = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal Value As String)
            m_Text = Value
        End Set
    End Property

    Public Property Color() As Color
        Get
            Return m_Color
        End Get
        Set(ByVal Value As Color)
            m_Color = Value
        End Set
    End Property

#End Region



#Region "Drawing"
    ''' <summary>
    ''' This function sets the graphics rotation transform for drawing the figure shape.
    ''' </summary>
    ''' <param name="g">Drawing surface</param>
    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)

        ' The container restores the caller's transform and state at EndContainer, so the
        ' rotation below does not carry over to later drawing.
        Dim container As GraphicsContainer = g.BeginContainer

        ' Save the matrix transformation
        Dim saveMatrix As Matrix = g.Transform
        ' Unrotated graphics keep the caller's transform unchanged.
        If Not (Me.m_Rotation = 0.0!) Then
            'Rotate the shape about its position
            saveMatrix.RotateAt(m_Rotation, New PointF(X, Y), MatrixOrder.Prepend)
            ' g.Transform hands back a copy, so the rotation only takes effect once the matrix
            ' is assigned back.
            g.Transform = saveMatrix
        End If

        ' With AutoSize the box takes the size of the text; without, it keeps the size given.
        If AutoSize Then 'If autosize then
            Dim TextSize As SizeF = g.MeasureString(m_Text, m_Font) 'compute the bounding box
            ' The size is reset to the measured text on every draw. CInt rounds half to even,
            ' so 52.5 becomes 52 and 53.5 becomes 54.
            Me.Width = CInt(TextSize.Width)
            Me.Height = CInt(TextSize.Height)
        End If
        If m_fill Then
            Dim rect As New Rectangle(X, Y, Width, Height)
            Dim linePen As New Pen(m_lineColor, m_lineWidth)
            Dim fillBrush As New SolidBrush(Color.FromArgb(m_fillTransparency, Me.m_fillColor))
            ' The fill goes before the outline so the border stays visible, and both go
            ' before the text so the text sits on top.
            g.FillRectangle(fillBrush, rect)
            g.DrawRectangle(linePen, rect)
            fillBrush.Dispose()
            linePen.Dispose()
        End If
        Dim textBrush As New SolidBrush(m_Color)
        g.DrawString(m_Text, m_Font, textBrush, X, Y)
        textBrush.Dispose()
        g.EndContainer(container)
        saveMatrix.Dispose()
    End Sub
#End Region

End Class
