Public Class PolygonTests

    <Fact>
    Public Sub AreaOfRectangle()
        Dim p As New Polygon
        p.Points.SetToRectangle(New PointF(0, 0), New PointF(10, 5))
        Assert.Equal(50.0, CDbl(p.GetArea()), 3)
    End Sub

End Class
