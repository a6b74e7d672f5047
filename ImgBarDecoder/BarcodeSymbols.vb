''' <summary>
''' One symbol of a symbology: its value, its text (Text1 and Text2 for Code 128's sets B and C),
''' the parity an EAN digit is written with, and its bars as narrow and wide letters.
''' </summary>
Friend Class BarcodeSymbols
    Friend Value As Integer
    Friend Text As String
    Friend Text1 As String
    Friend Text2 As String
    Friend Parity As String
    Friend Encoding As String

    Friend Sub New(ByVal Value As Integer, ByVal Text As String, ByVal Parity As String, ByVal Encoding As String)
        Me.New(Value, Text, "", "", Parity, Encoding)
    End Sub

    Friend Sub New(ByVal Value As Integer, ByVal Text As String, ByVal Text1 As String, ByVal Text2 As String, ByVal Parity As String, ByVal Encoding As String)
        Me.Value = Value
        Me.Text = Text
        Me.Text1 = Text1
        Me.Text2 = Text2
        Me.Parity = Parity
        Me.Encoding = Encoding
    End Sub
End Class
