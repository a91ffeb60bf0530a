''' <summary>
''' Shared geometry helpers for a zoomed, panned view, where the offset is an image-space point that
''' is subtracted before scaling by the zoom. Image-to-client conversion rounds to integer pixels,
''' and the reverse conversion returns exact floating-point values. Further helpers grow a bounding
''' rectangle and build square hit boxes around points.
''' </summary>
Public Class Util

    ''' <summary>
    ''' An empty destination is replaced outright, and an empty source is ignored; otherwise Union
    ''' with a (0,0,0,0) rectangle would stretch the bounds to the origin. Example: empty plus
    ''' (10,10,5,5) gives (10,10,5,5), and adding empty afterwards leaves it unchanged.
    ''' </summary>
    Public Shared Sub RectangleUnion(ByRef rectDst As Rectangle, ByVal rectSrc As Rectangle)
        If rectDst.IsEmpty Then
            rectDst = rectSrc
        ElseIf Not rectSrc.IsEmpty Then
            rectDst = Rectangle.Union(rectDst, rectSrc)
        End If
    End Sub

    ''' <summary>
    ''' Math.Round rounds halves to even. Example: point (12.5,3), zoom 2, offset (10,0) gives
    ''' (5,6).
    ''' </summary>
    Public Shared Function ImageToClientCoordinates(ByVal objPt As PointF, ByVal sZoom As Single, _
            ByVal objOffset As Point) As Point
        Return New Point( _
            Math.Round((objPt.X - objOffset.X) * sZoom), _
            Math.Round((objPt.Y - objOffset.Y) * sZoom))
    End Function

    ''' <summary>
    ''' The origin is floored and the size ceilinged separately, so partial pixels are covered.
    ''' Example: (3,3,3,3) at zoom 0.5 gives (1,1,2,2).
    ''' </summary>
    Public Shared Function ImageToClientCoordinates(ByVal objRect As Rectangle, ByVal sZoom As Single, _
            ByVal objOffset As Point) As Rectangle
        Return New Rectangle( _
            Math.Floor((objRect.X - objOffset.X) * sZoom), _
            Math.Floor((objRect.Y - objOffset.Y) * sZoom), _
            Math.Ceiling(objRect.Width * sZoom), _
            Math.Ceiling(objRect.Height * sZoom))
    End Function

    ''' <summary>
    ''' Exact inverse of the point conversion with no rounding: (5,6) at zoom 2 and offset (10,0)
    ''' gives (12.5,3). A zoom of 0 yields infinities instead of an error.
    ''' </summary>
    Public Shared Function ClientToImageCoordinates(ByVal objPt As Point, ByVal sZoom As Single, _
            ByVal objOffset As Point) As PointF
        Return New PointF(objPt.X / sZoom + objOffset.X, objPt.Y / sZoom + objOffset.Y)
    End Function

    Public Shared Function ClientToImageCoordinates(ByVal objRect As Rectangle, ByVal sZoom As Single, _
            ByVal objOffset As Point) As RectangleF
        Return New RectangleF(objRect.X / sZoom + objOffset.X, objRect.Y / sZoom + objOffset.Y, _
            objRect.Width / sZoom, objRect.Height / sZoom)
    End Function

    ''' <summary>
    ''' Square of side sRectSize centered on the point: (10,10) with size 4 gives (8,8,4,4).
    ''' </summary>
    Public Shared Function PointToRectangle(ByVal objPt As Point, ByVal sRectSize As Single) As RectangleF
        Dim objRect As RectangleF
        objRect.X = objPt.X - sRectSize / 2
        objRect.Y = objPt.Y - sRectSize / 2
        objRect.Width = sRectSize
        objRect.Height = sRectSize
        Return objRect
    End Function

    Public Shared Function PointToRectangle(ByVal objPt As PointF, ByVal sRectSize As Single) As RectangleF
        Dim objRect As RectangleF
        objRect.X = objPt.X - sRectSize / 2
        objRect.Y = objPt.Y - sRectSize / 2
        objRect.Width = sRectSize
        objRect.Height = sRectSize
        Return objRect
    End Function

    ''' <summary>
    ''' Each output element matches the input point at the same index, and an empty array gives an
    ''' empty result.
    ''' </summary>
    Public Shared Function PointToRectangle(ByVal objPts() As Point, ByVal sRectSize As Single) As RectangleF()
        Dim i As Int32, objRects(objPts.Length - 1) As RectangleF
        For i = 0 To objPts.Length - 1
            objRects(i) = PointToRectangle(objPts(i), sRectSize)
        Next
        Return objRects
    End Function

    Public Shared Function PointToRectangle(ByVal objPts() As PointF, ByVal sRectSize As Single) As RectangleF()
        Dim i As Int32, objRects(objPts.Length - 1) As RectangleF
        For i = 0 To objPts.Length - 1
            objRects(i) = PointToRectangle(objPts(i), sRectSize)
        Next
        Return objRects
    End Function
End Class
