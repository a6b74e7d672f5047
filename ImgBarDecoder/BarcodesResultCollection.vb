''' <summary>
''' The texts decoded from the rows of one page, in the order first read, with the number of rows
''' each was read on.
''' </summary>
Friend Class BarcodesResultCollection
    Inherits List(Of String)

    Private rows As New Dictionary(Of String, Integer)

    Friend Overloads Sub Add(ByVal text As String)
        If rows.ContainsKey(text) Then
            rows(text) += 1
        Else
            rows.Add(text, 1)
            MyBase.Add(text)
        End If
    End Sub

    ''' <summary>Drops the texts read on fewer rows than a barcode of minHeight rows.</summary>
    Friend Overloads Sub Remove(ByVal minHeight As Integer)
        RemoveAll(Function(text) rows(text) < minHeight)
    End Sub
End Class
