Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Annotations
Imports Xunit

''' <summary>
''' Each object gets the test instance as its last constructor argument, which the objects accept.
''' The last test shows that a FactAttribute, a Bitmap or Nothing in that place throws instead.
''' </summary>
Public Class AnnotationsTests

    ''' <summary>
    ''' A 200 x 200 page cleared to opaque white, so Painted counts only what an object adds.
    ''' </summary>
    Private Shared Function Blank() As Bitmap
        Dim b As New Bitmap(200, 200)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.White)
        End Using
        Return b
    End Function

    ''' <summary>
    ''' Counts the pixels that are not opaque white. Right and Bottom are exclusive, so
    ''' Rectangle(15, 15, 70, 50) scans x 15 to 84 and y 15 to 64. The area must lie inside the
    ''' bitmap, or GetPixel throws.
    ''' </summary>
    Private Shared Function Painted(ByVal b As Bitmap, ByVal area As Rectangle) As Integer
        Dim n As Integer = 0
        For y As Integer = area.Top To area.Bottom - 1
            For x As Integer = area.Left To area.Right - 1
                If b.GetPixel(x, y).ToArgb <> Color.White.ToArgb Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>
    ''' One object of each of the ten kinds, all anchored at (20, 20) and reaching at most (80, 60).
    ''' The file behind picture must exist before a LinkedImageGraphic is drawn, so callers save it
    ''' first.
    ''' </summary>
    Private Function EachKind(ByVal picture As String) As GraphicObject()
        Dim font As New Font(FontFamily.GenericSansSerif, 14)
        Return New GraphicObject() {
            New TextGraphic(New Point(20, 20), "Note", font, Color.Black, Me),
            New StampGraphic(New Point(20, 20), "Stamp", font, Color.Red, Me),
            New LineGraphic(New Point(20, 20), New Point(80, 60), 3, Color.Blue, Me),
            New ArrowGraphic(New Point(20, 20), New Point(80, 60), 3, Color.Blue, Me),
            New HighlightGraphic(New Point(20, 20), New Size(60, 40), Me),
            New HideGraphic(New Point(20, 20), New Size(60, 40), Me),
            New EllipseGraphic(New Point(20, 20), New Size(60, 40), Me),
            New ZoneGraphic(New Point(20, 20), New Size(60, 40), Me),
            New EmbeddedImageGraphic(New Point(20, 20), New Size(60, 40), Solid(Color.Green), Me),
            New LinkedImageGraphic(New Point(20, 20), New Size(60, 40), picture, Me)}
    End Function

    <Fact>
    Public Sub EachKindDrawsWhereItStands()
        ' The linked picture is written to disk before any object is built or drawn.
        Dim picture As String = Path.Combine(TempFolder(), "linked.png")
        Solid(Color.Green).Save(picture)
        For Each o As GraphicObject In EachKind(picture)
            Dim c As New GraphicObjectCollection
            c.Add(o)
            Dim b As Bitmap = Blank()
            Using g As Graphics = Graphics.FromImage(b)
                c.DrawObjects(g, 1.0F)
            End Using
            ' The check area has a margin of 5 pixels around the 20..80 x 20..60 box. The corner
            ' from (120, 120) to (199, 199) must stay white, so nothing is drawn far from where
            ' the object stands.
            Assert.True(Painted(b, New Rectangle(15, 15, 70, 50)) > 0, o.GetType.Name & " drew nothing")
            Assert.Equal(0, Painted(b, New Rectangle(120, 120, 80, 80)))
        Next
        ' A text or a stamp given its own size draws in it.
        Dim font As New Font(FontFamily.GenericSansSerif, 14)
        ' Here each object is drawn through its own Draw rather than the collection, with AutoSize
        ' off so that SetSize, not the text, decides the box.
        For Each o As GraphicObject In New GraphicObject() {New TextGraphic(New Point(20, 20), "Note", font, Color.Black, Me), New StampGraphic(New Point(20, 20), "Stamp", font, Color.Red, Me)}
            o.AutoSize = False
            o.SetSize(New Size(60, 40))
            Dim b As Bitmap = Blank()
            Using g As Graphics = Graphics.FromImage(b)
                o.Draw(g)
            End Using
            Assert.True(Painted(b, New Rectangle(15, 15, 70, 50)) > 0, o.GetType.Name & " drew nothing")
        Next
    End Sub

    <Fact>
    Public Sub DrawingAtAScaleAndRotatedMovesTheMarks()
        Dim c As New GraphicObjectCollection
        Dim h As New HighlightGraphic(New Point(20, 20), New Size(60, 40), Me)
        h.Fill = True
        h.FillColor = Color.Yellow
        c.Add(h)
        Dim b As Bitmap = Blank()
        Using g As Graphics = Graphics.FromImage(b)
            ' At scale 2, the box 20..80 x 20..60 becomes 40..160 x 40..120, so (150, 90) is
            ' inside it. At scale 1 that point would lie right of x 80.
            c.DrawObjects(g, 2.0F)
        End Using
        Assert.NotEqual(Color.White.ToArgb, b.GetPixel(150, 90).ToArgb)

        ' Worked: turning 90 degrees on screen maps an offset (dx, dy) from the corner to (-dy,
        ' dx). The offsets 0..60 x 0..40 become -40..0 x 0..60, so the box spans x -20 to 20 and y
        ' 20 to 80. The yellow fill makes its inside, such as (5, 70), non-white.
        h.Rotation = 90
        b = Blank()
        Using g As Graphics = Graphics.FromImage(b)
            c.DrawObjects(g, 1.0F)
        End Using
        ' Turned about (20, 20): the box now covers x 20-40 left of the corner, y 20 to 80.
        Assert.NotEqual(Color.White.ToArgb, b.GetPixel(5, 70).ToArgb)
        ' (60, 30) lay inside the unturned box, so it shows that the box really moved.
        Assert.Equal(Color.White.ToArgb, b.GetPixel(60, 30).ToArgb)
    End Sub

    <Fact>
    Public Sub TurnedMarksAndTheSelectionStandWhereTheViewPutsThem()
        ' The view moves the page by (100, 100) and doubles it: an object turned by 90 degrees
        ' about its corner (20, 20) covers x 60 to 140 and y 140 to 260, and nothing right of it.
        Dim picture As String = Path.Combine(TempFolder(), "linked.png")
        ' Worked: the turned box at x -20..20 and y 20..80 is doubled to -40..40 x 40..160, then
        ' shifted by 100 to 60..140 x 140..260. The checked area adds a margin of about 6 pixels.
        Solid(Color.Green).Save(picture)
        For Each o As GraphicObject In EachKind(picture)
            o.Rotation = 90
            Dim c As New GraphicObjectCollection
            c.Add(o)
            ' The same place must hold whether the object is drawn plainly or as the selection,
            ' and the selection's marks must also stay left of x 150.
            For Each selection As Boolean In {False, True}
                Dim b As New Bitmap(400, 400)
                Using g As Graphics = Graphics.FromImage(b)
                    g.Clear(Color.White)
                    g.TranslateTransform(100, 100)
                    If selection Then c.DrawSelectedObject(g, o, 2.0F) Else c.DrawObjects(g, 2.0F)
                End Using
                Assert.True(Painted(b, New Rectangle(54, 136, 92, 130)) > 0, o.GetType.Name & " is not where it stands")
                Assert.Equal(0, Painted(b, New Rectangle(150, 0, 250, 400)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' A point hits inside the outline. A rectangle hits only when it encloses the whole outline:
    ''' (10, 0, 100, 20) overlaps most of it and still fails.
    ''' </summary>
    <Fact>
    Public Sub HitTestFollowsTheRotatedOutline()
        Dim z As New ZoneGraphic(New Point(0, 0), New Size(100, 20), Me)
        Assert.True(z.HitTest(New Point(90, 10)))
        Assert.True(z.HitTest(New Rectangle(-1, -1, 102, 22)))
        Assert.False(z.HitTest(New Rectangle(10, 0, 100, 20)))
        ' Turned 90 degrees about (0, 0), the zone spans x -20..0 and y 0..100. (-10, 90) is now
        ' inside, (90, 10) is not, and the rectangle that exactly matches the new outline counts
        ' as enclosing it.
        z.Rotation = 90
        Assert.False(z.HitTest(New Point(90, 10)))
        Assert.True(z.HitTest(New Point(-10, 90)))
        Assert.True(z.HitTest(New Rectangle(-20, 0, 20, 100)))
        Assert.False(z.HitTest(New Rectangle(-1, -1, 102, 22)))

        Dim l As New LineGraphic(New Point(0, 0), New Point(100, 0), 4, Color.Black, Me)
        Assert.True(l.HitTest(New Point(50, 1)))
        Assert.False(l.HitTest(New Point(50, 10)))
    End Sub

    ''' <summary>
    ''' The object added later lies on top. At (60, 60), which both objects cover, the later one is
    ''' returned; a point that no object covers gives Nothing.
    ''' </summary>
    <Fact>
    Public Sub FindObjectAtPointTakesTheTopMost()
        Dim c As New GraphicObjectCollection
        Dim under As New HideGraphic(New Point(0, 0), New Size(100, 100), Me)
        Dim over As New HideGraphic(New Point(50, 50), New Size(100, 100), Me)
        c.Add(under)
        c.Add(over)
        Assert.Same(over, c.FindObjectAtPoint(New Point(60, 60)))
        Assert.Same(under, c.FindObjectAtPoint(New Point(10, 10)))
        Assert.Null(c.FindObjectAtPoint(New Point(190, 10)))
    End Sub

    ''' <summary>
    ''' The round trip must keep the order of the objects, the text, the rotation of 30 given to the
    ''' constructor, the position, and the linked path. x.png need not exist, since only the path is
    ''' kept. The embedded picture's pixels are kept too.
    ''' </summary>
    <Fact>
    Public Sub CollectionSurvivesBinaryFormatter()
        Dim c As New GraphicObjectCollection
        c.Add(New TextGraphic(New Point(5, 6), "kept", New Font(FontFamily.GenericSansSerif, 12), Color.Red, 30, Me))
        c.Add(New LinkedImageGraphic(New Point(1, 2), New Size(3, 4), "x.png", Me))
        c.Add(New EmbeddedImageGraphic(New Point(7, 8), Solid(Color.Green), Me))
        Dim ms As New MemoryStream
        Dim bf As New BinaryFormatter
        bf.Serialize(ms, c)
        ms.Position = 0
        Dim back As GraphicObjectCollection = CType(bf.Deserialize(ms), GraphicObjectCollection)
        Assert.Equal(3, back.Count)
        Dim t As TextGraphic = CType(back(0), TextGraphic)
        Assert.Equal("kept", t.Text)
        Assert.Equal(30.0F, t.Rotation)
        Assert.Equal(New Point(5, 6), t.GetPosition)
        Assert.Equal("x.png", CType(back(1), LinkedImageGraphic).ImagePath)
        Assert.Equal(Color.Green.ToArgb, CType(CType(back(2), EmbeddedImageGraphic).Image, Bitmap).GetPixel(1, 1).ToArgb)
    End Sub

    <Fact>
    Public Sub ObjectsRefuseACallerSignedWithAnotherKey()
        ' The message is checked word for word, so changing the text of this exception breaks the
        ' test.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New TextGraphic(New Point(0, 0), "x", Nothing, Color.Black, New Xunit.FactAttribute))
        Assert.Equal("Error recognizing assembly. Unrecognized assembly.", ex.Message)
        Assert.Throws(Of Exception)(Function() New ZoneGraphic(New Xunit.FactAttribute))
        Assert.Throws(Of Exception)(Function() New EmbeddedImageGraphic(Nothing))
        ' An object from the framework is no object of the suite.
        Assert.Throws(Of Exception)(Function() New LinkedImageGraphic(New Point(0, 0), "x.png", New Bitmap(1, 1)))
    End Sub

End Class
