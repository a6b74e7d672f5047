''' <summary>
''' Holds one undo history entry as UndoRedo.Store creates it: a page number, the bitmap for that
''' page and a description text.
''' </summary>
Public Class Properties

    Private mPage As Integer = 0
    Private mDescription As [String] = ""
    Private mImage As System.Drawing.Bitmap = Nothing

    ''' <summary>
    ''' Only the page and image are set here, and the bitmap reference is kept as given, not copied;
    ''' the description stays empty until PropDescription is assigned.
    ''' </summary>
    Friend Sub New(ByVal Page As Integer, ByVal Image As System.Drawing.Bitmap)
        mPage = Page
        mImage = Image
    End Sub

    Friend Property PropImage() As System.Drawing.Bitmap
        Get
            Return mImage
        End Get
        Set(ByVal Value As System.Drawing.Bitmap)
            mImage = Value
        End Set
    End Property

    Friend Property PropPage() As Integer
        Get
            Return mPage
        End Get
        Set(ByVal Value As Integer)
            mPage = Value
        End Set
    End Property

    Friend Property PropDescription() As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

End Class
