Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO

''' <summary>
''' Only the path is serialized; the bitmap is loaded again on first use. LinkDemand requires
''' the direct caller's assembly to carry the given strong name.
''' </summary>
<Serializable(), Security.Permissions.StrongNameIdentityPermissionAttribute(Security.Permissions.SecurityAction.LinkDemand, PublicKey:="00240000048000009400000006020000002400005253413100040000010001009d6b63880a5a794e1dbd07c5abe84701be96132954b87cc67b89124d7f9d5f6f03a6bf4fc2ec5f2195d990e2300bd7cfe9f0ede43078c5c7b540f14408a5abf8171b04d173e5f0d8a16af7044bbc7e36b62cf93a5622152d99e9e38fce58b5dcd2abfe32a61ea99863a91d20aa98e55d0d316dfc45968f6da66e08ded75256b7")> _
Public Class LinkedImageGraphic
    Inherits ImageGraphic

    Protected m_ImagePath As String
    ''' <summary>
    ''' Not serialized; after deserialization it is Nothing until GetImage reloads it from
    ''' m_ImagePath.
    ''' </summary>
    <NonSerialized()> _
    Protected m_Image As Image

    ''' <summary>
    ''' The assembly of f and that of the code that calls must pass VerifyAssembly. Every
    ''' failure, including f being Nothing, surfaces as a plain Exception with the inner message
    ''' appended.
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


    Public Sub New(ByVal graphicPosition As Point, ByVal ImagePath As String, ByVal f As Object)
        MyClass.New(f)
        Me.SetPosition(graphicPosition)
        Me.ImagePath = ImagePath
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal ImagePath As String, ByVal f As Object)
        MyClass.New(graphicPosition, ImagePath, f)
        Me.SetSize(graphicSize)
        Me.AutoSize = False
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal Rotation As Single, ByVal ImagePath As String, ByVal f As Object)
        MyClass.New(graphicPosition, ImagePath, f)
        Me.Rotation = Rotation
    End Sub

    Public Sub New(ByVal graphicPosition As Point, ByVal graphicSize As Size, ByVal Rotation As Single, ByVal ImagePath As String, ByVal f As Object)
        MyClass.New(graphicPosition, Rotation, ImagePath, f)
        Me.SetSize(graphicSize)
        Me.AutoSize = False
    End Sub

    ''' <summary>
    ''' Compares a 31-character slice starting at "PublicKeyToken" in a's name and in the name of
    ''' this assembly, which GetCallingAssembly gives here: 15 characters for "PublicKeyToken="
    ''' plus 16 hex digits. An unsigned name ends "PublicKeyToken=null", too short, so Substring
    ''' throws and False is returned.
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
    ''' Loads once and caches. A missing or unreadable file gives Nothing, and since nothing is
    ''' cached the load is tried again on the next call.
    ''' </summary>
    Public Overrides Function GetImage() As Image
        Dim img As Image
        Try
            If (m_Image Is Nothing) Then
                Me.m_Image = New Bitmap(m_ImagePath)
            End If
            img = m_Image
        Catch ex As Exception
            img = Nothing
        End Try
        Return img
    End Function

    Public Property ImagePath() As String
        Get
            Return (m_ImagePath)
        End Get
        Set(ByVal Value As String)
            ' A new path drops the cached bitmap so the next GetImage loads the new file.
            ' Setting the same path keeps the cache.
            If (Value <> Me.m_ImagePath) Then
                ' Keep this shared string constant to minimize 
                ' the amount of state information stored during
                ' serialization and rebuild the embedded image from the path
                ' and size information
                m_ImagePath = Value
                If m_Image IsNot Nothing Then m_Image.Dispose()
                m_Image = Nothing
            End If
        End Set
    End Property

    Public Overrides Sub Draw(ByVal g As Graphics)
        Dim objState As GraphicsContainer
        Dim returnTransform As Matrix
        Dim img As Image
        Dim imgWidth As Double
        Dim imgHeight As Double
        objState = g.BeginContainer
        ' Graphics.Transform returns a copy, so rotating it does not affect g until it is
        ' assigned back.
        returnTransform = g.Transform

        ' If the graphic is rotated, translate the transform
        ' matrix our rotation amount. If the graphic is not rotated
        ' there is no need to modify the matrix as it already
        ' defaults to the identity matrix.
        If Me.m_Rotation <> 0.0 Then
            Dim m As Matrix = returnTransform
            m.RotateAt(Me.m_Rotation, New PointF(CType(Me.X, Single), CType(Me.Y, Single)), MatrixOrder.Prepend)
            g.Transform = m
        End If
        img = GetImage()
        If (Not img Is Nothing) Then
            ' Adjust dimensions only if graphic size mode is 
            ' set to autosize
            ' Note: Dividing by zero Horizontal or Vertical Resolution
            ' could cause an unrecoverable expection.
            If Me.AutoSize Then
                imgWidth = ((img.Width / img.HorizontalResolution) * Me.Container.HorizontalResolution)
                imgHeight = ((img.Height / img.VerticalResolution) * Me.Container.VerticalResolution)
                ' CType rounds to the nearest integer, with halves going to the even value.
                Me.Height = CType(imgHeight, Integer)
                Me.Width = CType(imgWidth, Integer)
            End If
            ' Draw the graphic to the Graphics Context
            g.DrawImage(img, Me.X, Me.Y, Me.Width, Me.Height)
        End If
        ' Closing the container restores g's transform for the next object.
        g.EndContainer(objState)
        returnTransform.Dispose()
    End Sub

End Class
