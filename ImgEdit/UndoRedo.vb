''' <summary>
''' Undo/redo history of page bitmaps. arrImages is Shared, so each new instance replaces the list
''' for all instances.
''' </summary>
Friend Class UndoRedo
#Region "Variables"
    Friend Shared arrImages As System.Collections.ArrayList
    Private pMaxValues As Integer = 100
    Private arrPosition As Integer = 0
    Private Can_Undo As Boolean = False
    Private Can_Redo As Boolean = False
    Private tmpprop As Properties = Nothing
#End Region

#Region "Constructors"
    Friend Sub New()
        arrImages = New ArrayList()
        tmpprop = Nothing
    End Sub
#End Region

#Region "Subs"
    ''' <summary>Insert a new Bitmap</summary>
    ''' <param name="Page">Required insert new bitmap's page </param>
    ''' <param name="Image">Bitmap process </param>
    ''' <remarks></remarks>
    Friend Sub Store(ByVal Page As Integer, ByVal Image As System.Drawing.Bitmap)
        'ArrayList full [ drop the first ]
        '-----------------------------------------
        'Insert a new bitmap into the stack
        If Not tmpprop Is Nothing Then
            ' The entry last reached by Undo or Redo is added again ahead of the new image, once.
            arrImages.Add(tmpprop)
            tmpprop = Nothing
        End If
        ' The oldest entries are dropped, so every position moves down by one for each.
        While arrImages.Count >= pMaxValues
            arrImages.RemoveAt(0)
            arrPosition -= 1
        End While
        Dim oNewImage As New Properties(Page, Image)
        arrImages.Add(oNewImage)
        ' After every store the position is the newest entry, which is where Undo starts.
        arrPosition = arrImages.Count - 1
        Can_Undo = arrPosition > 0
        Can_Redo = False
    End Sub

    Friend Sub Clear_Table()
        arrImages.Clear()
        arrPosition = 0
        tmpprop = Nothing
        Can_Undo = False
        Can_Redo = False
    End Sub

#End Region

#Region "Properties"
    Friend Property MaxValues() As Integer
        Get
            Return pMaxValues
        End Get
        Set(ByVal Value As Integer)
            ' Negative values fall back to 100. Zero is accepted.
            If Value < 0 Then
                pMaxValues = 100
            Else
                pMaxValues = Value
            End If
        End Set
    End Property

    Friend ReadOnly Property ImageValue() As Properties
        Get
            ' The list must hold an entry at arrPosition, or the ArrayList throws.
            Return CType(arrImages(arrPosition), Properties)
        End Get
    End Property

    Friend ReadOnly Property CanUndo() As Boolean
        Get
            Return Can_Undo
        End Get
    End Property

    Friend ReadOnly Property CanRedo() As Boolean
        Get
            Return Can_Redo
        End Get
    End Property
#End Region

#Region "Functions"
    Friend Sub Undo()
        ' Undo never moves below index 0.
        If arrPosition > 0 Then
            arrPosition -= 1
            tmpprop = CType(arrImages(arrPosition), Properties)
            Can_Redo = True
            If arrPosition = 0 Then
                Can_Undo = False

            Else
                Can_Undo = True
            End If
        End If
    End Sub

    Friend Sub Redo()
        ' Redo never moves past the last entry or past pMaxValues.
        If arrPosition < pMaxValues And arrPosition < arrImages.Count - 1 Then
            arrPosition += 1
            tmpprop = CType(arrImages(arrPosition), Properties)
            Can_Undo = True
            If arrPosition = pMaxValues - 1 Or arrPosition = arrImages.Count - 1 Then
                Can_Redo = False
            Else
                Can_Redo = True
            End If
        End If
    End Sub
#End Region
End Class
