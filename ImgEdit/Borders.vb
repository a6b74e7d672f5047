Imports System.Drawing.Imaging

''' <summary>
''' Removes the dark borders that a scanner leaves around a page: the outer rows and columns that
''' are mostly dark.
''' </summary>
Friend Class Borders

    Friend Function RemoveBorders(ByVal image As Bitmap) As Bitmap
        Dim page As New Bitmap(image.Width, image.Height, PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(page)
        g.DrawImage(image, 0, 0, image.Width, image.Height)
        g.Dispose()
        Dim p As New Filters.Canvas(page)
        Dim dark(p.Width - 1, p.Height - 1) As Boolean
        For y As Integer = 0 To p.Height - 1
            For x As Integer = 0 To p.Width - 1
                Dim i As Integer = p.At(x, y, 0)
                dark(x, y) = CInt(p.Data(i)) + p.Data(i + 1) + p.Data(i + 2) < 384
            Next
        Next

        ' Each pass peels at most one line off each side whose pixels are mostly dark, and the
        ' passes repeat until none is peeled. The left < right and top < bottom tests keep at
        ' least one column and one row, so the area below is never empty. A side is judged only
        ' between the current bounds of the other sides, so corners already cut away no longer
        ' count.
        Dim left, top As Integer
        Dim right As Integer = p.Width - 1
        Dim bottom As Integer = p.Height - 1
        Do
            Dim trimmed As Boolean = False
            If left < right AndAlso MostlyDark(dark, left, top, left, bottom) Then left += 1 : trimmed = True
            If left < right AndAlso MostlyDark(dark, right, top, right, bottom) Then right -= 1 : trimmed = True
            If top < bottom AndAlso MostlyDark(dark, left, top, right, top) Then top += 1 : trimmed = True
            If top < bottom AndAlso MostlyDark(dark, left, bottom, right, bottom) Then bottom -= 1 : trimmed = True
            If Not trimmed Then Exit Do
        Loop

        ' The bounds are inclusive, hence the + 1: left 2 and right 9 give a width of 8.
        Dim area As New Rectangle(left, top, right - left + 1, bottom - top + 1)
        Dim result As New Bitmap(area.Width, area.Height, PixelFormat.Format24bppRgb)
        ' The cut page keeps the resolution of the scan, so its printed size per pixel stays the
        ' same.
        result.SetResolution(image.HorizontalResolution, image.VerticalResolution)
        g = Graphics.FromImage(result)
        g.DrawImage(page, New Rectangle(0, 0, area.Width, area.Height), area, GraphicsUnit.Pixel)
        g.Dispose()
        page.Dispose()
        Return result
    End Function

    ' More than half of the pixels of the row or column from (x1, y1) to (x2, y2) are dark.
    Private Shared Function MostlyDark(ByVal dark(,) As Boolean, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Boolean
        Dim n, total As Integer
        For y As Integer = y1 To y2
            For x As Integer = x1 To x2
                total += 1
                If dark(x, y) Then n += 1
            Next
        Next
        ' Strictly more than half must be dark: 5 dark of 10 gives 10 > 10, which is False, so
        ' that line stays.
        Return n * 2 > total
    End Function

End Class
