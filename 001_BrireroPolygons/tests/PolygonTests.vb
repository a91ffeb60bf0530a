Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Brirero.ImageProcessing

Public Class PolygonPointsTests

    <Fact>
    Public Sub EditsRaiseChangedWithTypeAndIndex()
        Dim pts As New PolygonPoints
        Dim events As New List(Of CollectionChangedEventArgs)
        ' Every event is recorded so that the sequence of types can be compared with what each
        ' edit raised.
        AddHandler pts.Changed, Sub(s, e) events.Add(e)
        pts.Add(New PointF(0, 0))
        pts.Add(New PointF(10, 0))
        ' Inserting at 1 between (0,0) and (10,0) reports ItemAdded with Index 1 and gives
        ' (0,0),(5,5),(10,0). SetPoint(2) then makes the last point (10,10), and RemoveAt(0)
        ' leaves (5,5),(10,10).
        pts.Insert(1, New PointF(5, 5))
        pts.SetPoint(2, 10, 10)
        pts.RemoveAt(0)
        ' Two points added together raise a single ItemsAdded, so six events come before the
        ' Clear.
        pts.AddRange(New PointF() {New PointF(1, 1), New PointF(2, 2)})
        Assert.Equal(New CollectionChangedEventArgs.EventType() {
            CollectionChangedEventArgs.EventType.ItemAdded, CollectionChangedEventArgs.EventType.ItemAdded,
            CollectionChangedEventArgs.EventType.ItemAdded, CollectionChangedEventArgs.EventType.ItemSet,
            CollectionChangedEventArgs.EventType.ItemDeleted, CollectionChangedEventArgs.EventType.ItemsAdded},
            events.ConvertAll(Function(e) e.Type).ToArray())
        Assert.Equal(1, events(2).Index)
        Assert.Equal(New PointF(5, 5), pts(0))
        Assert.Equal(New PointF(10, 10), pts(1))
        ' Clear reports one ItemsDeleted, the seventh event, rather than one deletion per point.
        pts.Clear()
        Assert.Equal(CollectionChangedEventArgs.EventType.ItemsDeleted, events(6).Type)
    End Sub

    <Fact>
    Public Sub ShapesAreClosedAndTransformsMoveEveryPoint()
        Dim pts As New PolygonPoints
        ' The rectangle runs (0,0),(4,0),(4,3),(0,3) and repeats the first corner to close, hence
        ' five points with the opposite corner third.
        pts.SetToRectangle(New PointF(0, 0), New PointF(4, 3))
        Assert.Equal(5, pts.Count)
        Assert.True(pts.IsClosed())
        Assert.Equal(New PointF(4, 3), pts(2))
        ' Four segments around centre (1,1) with radius 2 give five points, the first at angle
        ' zero. Its X is therefore 1 + 2 = 3, compared to four decimals because it comes from
        ' trigonometry.
        pts.SetToCircle(New PointF(1, 1), 2, 4)
        Assert.Equal(5, pts.Count)
        Assert.True(pts.IsClosed())
        Assert.Equal(3.0F, pts(0).X, 4)
        ' From (3,1), Move adds (1,2) to give (4,3), Scale doubles about the origin to (8,6), and
        ' translating by (-8,-6) brings the point to (0,0).
        pts.Move(1, 2)
        Assert.Equal(New PointF(4, 3), pts(0))
        pts.Scale(2)
        Assert.Equal(New PointF(8, 6), pts(0))
        Using m As New Matrix()
            m.Translate(-8, -6)
            pts.Transform(m)
        End Using
        Assert.Equal(New PointF(0, 0), pts(0))
        ' Moving only point 0 by (1,1) also moves the closing copy at index 4, which keeps the
        ' polygon closed.
        pts.Move(0, 1, 1)
        Assert.True(pts.IsClosed())
        Assert.Equal(New PointF(1, 1), pts(4))
    End Sub

    <Fact> ' the subdivision adds the last point once
    Public Sub QuantizeSplitsLongSegmentsAndDropsShortOnes()
        Dim pts As New PolygonPoints
        pts.AddRange(New PointF() {New PointF(0, 0), New PointF(10, 0), New PointF(10, 10)})
        ' With -1 first nothing is dropped. Each 10-long segment is cut into four steps of 2.5,
        ' none over 3, giving 4 + 4 points plus the final (10,10), nine in all.
        pts.Quantize(-1, 3)
        Assert.Equal(9, pts.Count)
        Assert.Equal(New PointF(2.5, 0), pts(1))
        Assert.Equal(New PointF(10, 7.5), pts(7))
        Assert.Equal(New PointF(10, 10), pts(8))

        pts.Clear()
        pts.AddRange(New PointF() {New PointF(0, 0), New PointF(1, 0), New PointF(5, 0), New PointF(6, 0), New PointF(9, 0)})
        ' (1,0) is 1 from (0,0) and (6,0) is 1 from (5,0), both under 2, so they go while (5,0)
        ' and (9,0) stay.
        pts.Quantize(2, -1)
        Assert.Equal(New PointF() {New PointF(0, 0), New PointF(5, 0), New PointF(9, 0)}, DirectCast(pts.ToArray(GetType(PointF)), PointF()))
    End Sub

End Class

Public Class PolygonTests

    <Fact>
    Public Sub MeasuresOfARectangle()
        Dim p As New Polygon
        ' A 10 by 6 rectangle from (2,1) has area 60, perimeter 2 × (10 + 6) = 32 and its centroid
        ' in the middle at (7,4).
        p.Points.SetToRectangle(New PointF(2, 1), New PointF(12, 7))
        Assert.Equal(60.0, p.GetArea(), 3)
        Assert.Equal(32.0, p.GetPerimeter(), 3)
        Assert.Equal(New PointF(7, 4), p.GetCentroid())
        Assert.Equal(New Rectangle(2, 1, 10, 6), p.GetBoundingBox())
        ' The expected compactness is built from the area and perimeter just checked, compared to
        ' six decimals.
        Assert.Equal(Math.Sqrt(60) * 3.53 / 32, p.GetCompactness(), 6)
        Assert.True(p.GetRegion().IsVisible(5, 3))
        ' (1,3) lies left of the edge at x = 2, so the region excludes it.
        Assert.False(p.GetRegion().IsVisible(1, 3))
        ' The first separator joins X and Y, the second joins the points, in rectangle order with
        ' the closing corner last.
        Assert.Equal("2,1;12,1;12,7;2,7;2,1", p.ToString(",", ";"))
        ' Left of and across the origin the centroid keeps its sign.
        p.Points.SetToRectangle(New PointF(-6, -4), New PointF(-2, -2))
        Assert.Equal(New PointF(-4, -3), p.GetCentroid())
        p.Points.SetToRectangle(New PointF(-3, -1), New PointF(1, 1))
        Assert.Equal(New PointF(-1, 0), p.GetCentroid())
    End Sub

    <Fact>
    Public Sub PolygonsFromTheObjectsOfAMask()
        Dim mask As New Bitmap(30, 20, PixelFormat.Format1bppIndexed)
        ' Two separate objects, a 5 by 5 square and a 10 by 6 rectangle, far enough apart to be
        ' traced as two polygons.
        Dim objects As New Region(New Rectangle(2, 2, 5, 5))
        objects.Union(New Rectangle(15, 8, 10, 6))
        Image1.Fill(mask, objects)
        Dim polygons As Polygon() = Polygon.FromImage(mask, 2)
        Assert.Equal(2, polygons.Length)
        Dim areas As New List(Of Double)
        For Each p As Polygon In polygons
            areas.Add(p.GetArea())
        Next
        ' The areas are sorted so that nothing rests on the order in which FromImage returns the
        ' polygons.
        areas.Sort()
        ' Border pixels are traced through their centres, so a 5 by 5 square spans 4 by 4, at scale 2.
        Assert.Equal(64.0, areas(0), 3)
        ' The 10 by 6 rectangle spans 9 by 5 between pixel centres, and scale 2 multiplies the
        ' area by 4, giving 180.
        Assert.Equal(4 * 9 * 5, areas(1), 3)
    End Sub

End Class
