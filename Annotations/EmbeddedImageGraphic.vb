Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Holds the Image itself, so it is serialized with the object. The caller check matches
''' LinkedImageGraphic.
''' </summary>
<Serializable(), Security.Permissions.StrongNameIdentityPermissionAttribute(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> _
Public Class EmbeddedImageGraphic
    Inherits ImageGraphic
    Protected m_Image As Image

    ''' <summary>
    ''' The assembly of f and that of the code that calls must pass VerifyAssembly; any failure,
    ''' including f being Nothing, is rethrown as a plain Exception.
    ''' </summary>
    Public Sub New(ByVal f As Object)
        MyBase.New()
        Try
            Dim a As System.Reflection.Assembly
            a = System.Reflection.Assembly.GetAssembly(f.GetType)
            If Not VerifyAssembly(a) OrElse Not VerifyAssembly(CallingAssembly()) Then
                Throw New Exception("Unrecognized assembly.")
            End If
        Catch ex As Exception
            Throw New Exception("Error recognizing assembly. " & ex.Message)
        End Try
    End Sub


    Public Sub New(ByVal graphicPosition As Point, ByVal startingImage As Image, ByVal f As Object)
        MyClass.New(f)
        Me.SetPosition(graphicPosition)
        Me.Image = startingImage
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal startingImage As Image, ByVal f As Object)
        MyClass.New(graphicPosition, startingImage, f)
        Me.SetSize(graphicSize)
        Me.AutoSize = False
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single, ByVal startingImage As Image, ByVal f As Object)
        MyClass.New(graphicPosition, startingImage, f)
        Me.Rotation = Rotation
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal Rotation As Single, ByVal startingImage As Image, ByVal f As Object)
        MyClass.New(graphicPosition, Rotation, startingImage, f)
        Me.SetSize(graphicSize)
        Me.AutoSize = False
    End Sub

    ''' <summary>
    ''' Same check as in LinkedImageGraphic: the 31-character token slices of a and of this
    ''' assembly must match. A name without a token returns False.
    ''' </summary>
    Private Function VerifyAssembly(ByVal a As System.Reflection.Assembly) As Boolean
        Dim callerKey As String
        Dim key As String
        Try
            key = a.FullName
            Dim i As Integer = System.Reflection.Assembly.GetCallingAssembly.FullName.LastIndexOf("PublicKeyToken")
            Dim ii As Integer = key.LastIndexOf("PublicKeyToken")
            callerKey = System.Reflection.Assembly.GetCallingAssembly.FullName.Substring(i, 31)
            key = key.Substring(ii, 31)
            Return callerKey.Equals(key)
        Catch

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Stores the reference as given, so the caller's image is shared. Nothing makes Draw skip
    ''' the image.
    ''' </summary>
    Public Property Image() As Image
        Get
            Return (m_Image)

        End Get
        Set(ByVal Value As Image)
            Me.m_Image = Value
        End Set
    End Property

    Public Overrides Function GetImage() As Image
        Return (Me.Image)
    End Function

    Public Overrides Sub Draw(ByVal g As Graphics)
        Dim objState As GraphicsContainer
        Dim returnTransform As Matrix
        Dim imgWidth As Double
        Dim imgHeight As Double
        objState = g.BeginContainer
        returnTransform = g.Transform

        ' If the graphic is rotated, translate the transform
        ' matrix our rotation amount. If the graphic is not rotated
        ' there is no need to modify the matrix as it already
        ' defaults to the identity matrix.
        If Me.m_Rotation <> 0.0 Then
            ' Graphics.Transform returns a copy, so g changes only when it is assigned back.
            Dim m As Matrix = returnTransform
            m.RotateAt(Me.m_Rotation, New PointF(CType(Me.X, Single), CType(Me.Y, Single)), MatrixOrder.Prepend)
            g.Transform = (m)
        End If

        If (Not Me.m_Image Is Nothing) Then
            ' Adjust dimensions only if graphic size mode is 
            ' set to autosize
            ' Note: Dividing by zero Horizontal or Vertical Resolution
            ' could cause an unrecoverable expection.
            If Me.AutoSize Then
                ' Same physical-size conversion as LinkedImageGraphic. Example: 600 px at 300
                ' dpi into a 96 dpi collection gives 192 px.
                imgWidth = (Me.m_Image.Width / Me.m_Image.HorizontalResolution * Me.Container.HorizontalResolution)
                imgHeight = (Me.m_Image.Height / Me.m_Image.VerticalResolution * Me.Container.VerticalResolution)
                Me.Height = CType(imgHeight, Integer)
                Me.Width = CType(imgWidth, Integer)
            End If

            ' Draw the graphic to the Graphics Context
            g.DrawImage(Me.m_Image, Me.X, Me.Y, Me.Width, Me.Height)
        End If
        ' Restores g's state so the rotation does not carry over to the next object.
        g.EndContainer(objState)
        returnTransform.Dispose()
    End Sub

End Class
