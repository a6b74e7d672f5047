Imports System.Drawing.Imaging

''' <summary>The facts of an image and the EXIF fields it carries, one line each, for Image_Information.</summary>
Friend Class ImageExif

    Private ReadOnly image As Bitmap
    ''' <summary>
    ''' Only tags with a key here are listed by GetInformation; any other property item is skipped,
    ''' so a new field needs its id and label added here.
    ''' </summary>
    Private Shared ReadOnly TagNames As New Dictionary(Of Integer, String) From {
        {&H10E, "Description"}, {&H10F, "Camera maker"}, {&H110, "Camera model"}, {&H112, "Orientation"},
        {&H131, "Software"}, {&H132, "Date and time"}, {&H13B, "Artist"}, {&H8298, "Copyright"},
        {&H829A, "Exposure time"}, {&H829D, "F number"}, {&H8827, "ISO speed"}, {&H9003, "Date taken"},
        {&H920A, "Focal length"}, {&HA002, "Pixel width"}, {&HA003, "Pixel height"}}

    Friend Sub New(ByVal image As Bitmap)
        Me.image = image
    End Sub

    Friend Function GetInformation() As ArrayList
        Dim info As New ArrayList
        info.Add("Width: " & image.Width & " pixels")
        info.Add("Height: " & image.Height & " pixels")
        info.Add("Resolution: " & image.HorizontalResolution & " x " & image.VerticalResolution & " dpi")
        info.Add("Pixel format: " & image.PixelFormat.ToString)
        ' Frames are counted along the first frame dimension only, so a plain single-frame image
        ' gives 1.
        info.Add("Pages: " & image.GetFrameCount(New FrameDimension(image.FrameDimensionsList(0))))
        For Each item As PropertyItem In image.PropertyItems
            ' Lines follow the order of PropertyItems, not of this table.
            If TagNames.ContainsKey(item.Id) Then info.Add(TagNames(item.Id) & ": " & Value(item))
        Next
        Return info
    End Function

    ' Text for ASCII fields, numbers for whole numbers, fractions for rational ones.
    Private Shared Function Value(ByVal item As PropertyItem) As String
        Select Case item.Type
            Case 2
                ' Trailing NUL terminators are stripped, e.g. bytes "ABC" plus a zero byte give
                ' "ABC".
                Return System.Text.Encoding.ASCII.GetString(item.Value).TrimEnd(Chr(0))
            Case 3
                ' Only the first value is read, in machine byte order; an item holding several
                ' values shows just the first.
                Return BitConverter.ToUInt16(item.Value, 0).ToString
            Case 4
                Return BitConverter.ToUInt32(item.Value, 0).ToString
            Case 5
                ' The fraction is not reduced, and a zero denominator prints as "n/0" without
                ' error.
                Return BitConverter.ToUInt32(item.Value, 0) & "/" & BitConverter.ToUInt32(item.Value, 4)
            Case Else
                ' Bytes are shown as dashed hex, e.g. {1, 255} gives "01-FF".
                Return BitConverter.ToString(item.Value)
        End Select
    End Function

End Class
