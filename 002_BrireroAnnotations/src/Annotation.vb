Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports Brirero.Polygons

''' <summary>
''' A Polygon with colour, caption and drawing sizes. It keeps a cached path and region that are
''' rebuilt only after the points change.
''' </summary>
<Serializable()> _
Public Class Annotation
    Inherits Polygon

    Public Delegate Sub ChangedEventHandler(ByVal sender As Object)
    Public Delegate Sub PointsChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

    ''' <summary>
    ''' Marks that no point is selected, and is also returned by IsPointVisible when no point is
    ''' hit.
    ''' </summary>
    Public Const NO_POINT As Integer = -1

    ''' <summary>
    ''' This minimum hit size is divided by DisplayZoom when line width and font are constant on
    ''' screen.
    ''' </summary>
    Private Const ANNOTATIONPOINT_MIN_SELECTION_SIZE As Integer = 5

    Private Const ANNOTATION_MIN_SELECTION_WIDTH As Integer = 3
    Private Const ANNOTATION_TEXT_OFFSET As Integer = 7 ' offset of text to top left corner of annotation bounding box

    ' enum to control the way new regions are added to existing ones
    ' takes values: None, Union, Intersect, XorMode, Complement
    Public Enum RegionAddMode
        None
        Union
        Intersect
        XorMode
        Complement
    End Enum

    Public Event Changed As ChangedEventHandler
    Public Event PointsChanged As PointsChangedEventHandler

    Private _color As Color
    Private _visible As Boolean = True
    Private _closeOnCreation As Boolean = True
    Private _enabled As Boolean = True
    Private _text As String
    Private _AddMode As RegionAddMode = RegionAddMode.XorMode
    Private _maximumNumberOfPointsOnCreation As Integer = -1
    Private _pointSize As Integer = 3
    Private _lineWidth As Integer = 1
    Private _fontSize As Integer = 8
    Private _selectedPointIndex As Integer = NO_POINT
    Private _ImageDimensions As Boolean = False
    ''' <summary>
    ''' Replaced by UpdateCachedPath whenever needPathUpdate is set.
    ''' </summary>
    Private _path As New GraphicsPath() 'Container
    Private _region As Drawing.Region
    ''' <summary>
    ''' Both flags start True so the first access builds the cache.
    ''' </summary>
    Private needPathUpdate As Boolean = True
    Private needRegionUpdate As Boolean = True
    Friend _annotationContainer As AnnotationContainer
    Friend _key As String
    ''' <summary>
    ''' While this is True, the FontSize, PointSize and LineWidth setters do not raise Changed.
    ''' </summary>
    Private _updating As Boolean = False

    ''' <summary>
    ''' Any point change marks both caches stale, so the next Path or Region access rebuilds
    ''' them. The type and item are copied into new args and re-raised with this annotation as
    ''' sender.
    ''' </summary>
    Private Sub PointsChanged_EventHandler(ByVal sender As Object, ByVal e As Brirero.Polygons.CollectionChangedEventArgs) Handles MyBase.Changed

        needPathUpdate = True
        needRegionUpdate = True
        Dim c As CollectionChangedEventArgs = New CollectionChangedEventArgs()
        c.Type = e.Type
        c.Item = e.Item
        c.Index = e.Index

        Select Case e.Type

            Case Brirero.Polygons.CollectionChangedEventArgs.EventType.ItemAdded
                ' new point(s) was added, so path and region must be redrawn
                ' region update will be done at next access
            Case Brirero.Polygons.CollectionChangedEventArgs.EventType.ItemDeleted
                If _selectedPointIndex >= _points.Count Then _selectedPointIndex = _points.Count - 1
            Case Brirero.Polygons.CollectionChangedEventArgs.EventType.ItemsAdded
            Case Brirero.Polygons.CollectionChangedEventArgs.EventType.ItemsDeleted
                ' After a range is removed, a selected index past the end is clamped to the
                ' last point. When the list becomes empty this gives -1, which equals
                ' NO_POINT.
                If _selectedPointIndex >= _points.Count Then _selectedPointIndex = _points.Count - 1
        End Select
        RaiseEvent PointsChanged(Me, c)
    End Sub

    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal poly As Polygon)
        Me.New()
        ' Adding the points raises the base Changed event, which marks the caches stale.
        Me.Points.AddRange(CType(poly.Points.ToArray(GetType(PointF)), PointF()))
    End Sub

    ''' <summary>
    ''' Copies the style settings only. Points, key, container and selection keep their
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal ann As Annotation)
        Me.New()
        _text = ann.Text
        _color = ann.Color
        _visible = ann.Visible
        _enabled = ann.Enabled
        _AddMode = ann.AddMode
        _pointSize = ann.PointSize
        _lineWidth = ann.LineWidth
        _fontSize = ann.FontSize
        _maximumNumberOfPointsOnCreation = ann.MaximumNumberOfPointsOnCreation
        _closeOnCreation = ann.CloseOnCreation
    End Sub


    ''' <summary>
    ''' Only the cached region is released here.
    ''' </summary>
    Public Sub Dispose()

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)

        ' Release any managed resources and 
        ' call Dispose of all owned disposable objects.
        If _region IsNot Nothing Then _region.Dispose()

    End Sub

    Property SelectedPointIndex() As Integer
        ' the (single) selected point for this annotation or NO_POINT
        ' allows resize or move operations at a more granular level than
        ' for the whole annotation
        Get
            Return _selectedPointIndex

        End Get
        Set(ByVal Value As Integer)
            ' The setter neither validates the index nor raises Changed.
            _selectedPointIndex = Value

        End Set
    End Property

    Property ImageDimensions() As Boolean
        ' this property is here to overcome some spaghetti code that relys on Draw being called
        ' with consistent settings for the drawing metrics of the  Annotation
        Get
            Return _ImageDimensions

        End Get
        Set(ByVal Value As Boolean)
            _ImageDimensions = Value

        End Set
    End Property


    ReadOnly Property Key() As String
        Get
            Return _key

        End Get
    End Property

    Property AddMode() As RegionAddMode
        Get
            Return _AddMode

        End Get
        Set(ByVal Value As RegionAddMode)

            _AddMode = Value
            ' Changed is raised on every set, even when the value is unchanged.
            RaiseEvent Changed(Me)

        End Set
    End Property


    Property Color() As Color
        Get
            Return _color

        End Get
        Set(ByVal Value As Color)

            _color = Value
            RaiseEvent Changed(Me)

        End Set
    End Property

    Property Visible() As Boolean
        ' this property indicates whether the Annotation is visible and can be drawn
        Get
            Return _visible

        End Get
        Set(ByVal Value As Boolean)

            _visible = Value
            RaiseEvent Changed(Me)

        End Set
    End Property

    Property Enabled() As Boolean
        ' when not enabled, the Annotation cannot be selected or changed by the mouse
        Get
            Return _enabled

        End Get
        Set(ByVal Value As Boolean)

            _enabled = Value
            RaiseEvent Changed(Me)

        End Set
    End Property


    Property Text() As String
        Get
            Return _text

        End Get
        Set(ByVal Value As String)

            _text = Value
            RaiseEvent Changed(Me)

        End Set
    End Property

    Property CloseOnCreation() As Boolean
        ' if true, the end point of the annotation is connected to the start point as soon as the user places
        ' the end point of the boundary, thus "closing" the boundary while drawing.
        Get
            Return _closeOnCreation

        End Get
        Set(ByVal Value As Boolean)

            ' Unlike the style properties, this setter raises no Changed event.
            _closeOnCreation = Value

        End Set

    End Property

    Property MaximumNumberOfPointsOnCreation() As Integer
        Get
            Return _maximumNumberOfPointsOnCreation

        End Get
        Set(ByVal Value As Integer)

            _maximumNumberOfPointsOnCreation = Value

        End Set

    End Property

    Property FontSize() As Integer
        Get
            Return _fontSize

        End Get
        Set(ByVal Value As Integer)

            _fontSize = Value
            If Not _updating Then RaiseEvent Changed(Me)

        End Set
    End Property

    Property PointSize() As Integer
        Get
            Return _pointSize

        End Get
        Set(ByVal Value As Integer)

            _pointSize = Value
            If Not _updating Then RaiseEvent Changed(Me)

        End Set
    End Property

    Property LineWidth() As Integer
        Get
            Return _lineWidth

        End Get
        Set(ByVal Value As Integer)

            _lineWidth = Value
            If Not _updating Then RaiseEvent Changed(Me)

        End Set
    End Property

    ReadOnly Property AnnotationContainer() As AnnotationContainer
        Get
            Return _annotationContainer

        End Get
    End Property

    ' Region returns a reference to the cached region.
    ' Warning: the user should not modify the region

    Friend ReadOnly Property Region() As Drawing.Region
        Get
            ' Returns Nothing when there are fewer than two points.
            UpdateCachedRegion()
            Return _region

        End Get
    End Property

    ' Path returns a reference to the cached path.
    ' Warning: the user should not modify the path

    Friend ReadOnly Property Path() As GraphicsPath
        Get
            UpdateCachedPath()
            Return _path

        End Get
    End Property

    ' returns true if the point p is part of the annotation
    Function IsVisible(ByVal oPt As Point) As Boolean
        Dim oRegion As Drawing.Region = Me.Region

        If oRegion Is Nothing Then Return False
        ' A single point has no region, so it is never hit here. IsPointVisible handles that
        ' case.
        Return oRegion.IsVisible(oPt)

    End Function

    ' returns true if the point p is within the selection width of 
    ' any part of the annotation's boundary
    Function IsOutlineVisible(ByVal pt As PointF) As Boolean

        ' if the annotation is a polygon
        If Points.Count > 1 Then
            Dim oPen As Pen
            Dim selectWidth As Single = Me.LineWidth
            Dim minSelectionWidth As Single = ANNOTATION_MIN_SELECTION_WIDTH
            ' A stand-alone annotation uses its widths unscaled, in its own coordinates.
            If Not StandAlone() Then
                If Not Me.AnnotationContainer.AnnotatedImage.ConstantLineWidthAndFont Then
                    'the width of the AnnotatedImage lines change when AnnotatedImage.Zoom > 1
                    selectWidth *= Me.AnnotationContainer.AnnotatedImage.DisplayZoom
                Else
                    ' the line thickness is constant, so the minimum line width does nog get
                    ' zoomed
                    minSelectionWidth /= Me.AnnotationContainer.AnnotatedImage.DisplayZoom
                End If
            End If
            ' The pen is the larger of the scaled line width and the minimum, so thin lines
            ' stay hittable. Example: constant mode with LineWidth 1 and DisplayZoom 0.5 gives
            ' a minimum of 3 / 0.5 = 6, so the pen is 6 image units, which is 3 on screen.
            oPen = New Pen(Color.Black, Max(selectWidth, minSelectionWidth))
            Dim hit As Boolean = Me.Path.IsOutlineVisible(pt, oPen)
            oPen.Dispose()
            Return hit

        ElseIf Points.Count = 1 Then    'if the Annotation is a point
            ' A single point is hit-tested with the point square instead of a pen.
            If Me.IsPointVisible(pt) > -1 Then
                Return True
            Else
                Return False
            End If
        Else : Return False
        End If

    End Function

    ' returns the index of the point in Points that is within the selection size
    ' of the point pt. 
    Function IsPointVisible(ByVal pt As PointF) As Integer

        Dim i As Integer
        Dim size As Single
        Dim selectWidth As Single = Me.PointSize
        Dim minSelectionSize As Single = ANNOTATIONPOINT_MIN_SELECTION_SIZE
        'cast minSelectionSize to a Single, otherwise PointSize gets into the real function call
        If Not StandAlone() Then
            If Not Me.AnnotationContainer.AnnotatedImage.ConstantLineWidthAndFont Then
                selectWidth *= Me.AnnotationContainer.AnnotatedImage.DisplayZoom
            Else
                ' the point size (width) is constant, so the minimum point size 
                ' does not get zoomed
                minSelectionSize /= Me.AnnotationContainer.AnnotatedImage.DisplayZoom
            End If
        End If
        ' The hit square's side is the larger of the point size and the minimum, and it is
        ' centred on pt. Example: PointSize 3 with minimum 5 gives a side of 5, spanning pt -
        ' 2.5 to pt + 2.5.
        size = Max(selectWidth, minSelectionSize)

        size /= 2
        selectWidth = 2 * size
        Dim selectRect As New RectangleF(pt.X - size, pt.Y - size, selectWidth, selectWidth)
        ' Points are scanned in list order, so where squares overlap the lowest index wins.
        For i = 0 To Points.Count - 1
            If selectRect.Contains(Points.Item(i)) Then Return i
        Next
        Return NO_POINT

    End Function
    Function IsSelected() As Boolean
        Dim bRes As Boolean = False
        ' only an annotation working on an annotated image can get selected
        If Not Me.StandAlone Then
            ' Selection compares by reference, so only this exact instance counts as selected.
            If Me Is Me.AnnotationContainer.AnnotatedImage.SelectedItem Then
                bRes = True
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' The caller owns the clone, and gets Nothing when there is no region.
    ''' </summary>
    Public Overrides Function GetRegion() As Drawing.Region
        'The cached region must be copied, otherwise the graphicspath of 
        'the polygon is affected when the region is changed.

        Dim regClone As Drawing.Region = Me.Region

        If regClone Is Nothing Then
            Return Nothing
        Else
            Return (regClone.Clone)
        End If

    End Function


    ' draws the annotation, zoomed by "zoom"
    ' if the Annotation is stand-alone, the Annotation will be drawn
    ' in the coordinate system used by the Annotated Image as if zoom were the
    ' zoom parameter of this image
    Friend Overloads Sub Draw(ByVal g As Graphics, ByVal zoom As Single, ByVal containerSelected As Boolean, ByVal containerText As String)

        ' Nothing is drawn when the annotation is hidden or has no points.
        If Visible And _points.Count > 0 Then

            Dim outlinePath As GraphicsPath = Me.Path
            Dim bsb As SolidBrush
            Dim scaledFontSize As Single
            Dim drawingUnit As Single
            Dim pt As PointF
            Dim bp As Pen
            Dim tmpPath As GraphicsPath
            Dim tmpString As String
            Dim tmpFont As Font
            Dim tmpRect As RectangleF
            Dim pt1 As PointF()

            ' pt anchors the caption and, for a single point, its square. For polygons it is
            ' the first path point.
            If _points.Count = 1 Then
                ' make a non-empty rectangle if there is only one point in the Annotaion

                pt = _points(0)
            Else

                pt = outlinePath.PathPoints(0)
            End If

            ' Sizes are multiplied by this unit to stay constant on screen. Example: zoom 2
            ' gives a unit of 0.5, so PointSize 3 becomes 1.5 units, which is 3 pixels after
            ' the zoom.
            drawingUnit = GetDrawUnit(zoom)

            ' if the annotatedImage has been zoomed by the zoom factor,  the drawing unit
            ' must be zoomed by the inverse of the zoom factor in order to keep the pen width, 
            ' font size and pointsize
            ' constant 
            bp = Me.GetBasicLinePen(drawingUnit, zoom)

            ' draw the annotation
            ' if the annotation is not selected or when it is selected but no 
            ' point is selected (_selectedPointIndex == NO_POINT) then draw the annotation in
            ' the basic line style

            If Not (IsSelected()) And Not (containerSelected) _
            Or (IsSelected() And Not (SelectedPointIndex = NO_POINT)) Then

                ' Lines need a positive width and at least two points.
                If _lineWidth > 0 And _points.Count > 1 Then
                    g.DrawPath(bp, outlinePath)
                End If

                bsb = New SolidBrush(_color)

                ' draw the image points as rectangles that are _pointSize in 
                ' canvas units
                ' the size must be zoomed by the drawingunit to keep it on-screen
                ' constant when zoomed together with the annotatedImage
                If _points.Count > 1 Then
                    ' One square is drawn per path point.
                    g.FillRectangles(bsb, Util.PointToRectangle(outlinePath.PathPoints, (_pointSize * drawingUnit)))
                Else
                    g.FillRectangle(bsb, Util.PointToRectangle(pt, (_pointSize * drawingUnit)))
                End If

                ' draw the text, if any
                tmpString = _text
                If tmpString IsNot Nothing Then
                    If tmpString.Length > 0 Then
                        If containerText IsNot Nothing Then
                            If containerText.Length > 0 Then
                                ' When both texts are non-empty, the caption is prefixed with
                                ' the container text and a colon.
                                tmpString = containerText + ":" + tmpString
                            End If
                        End If

                        ' The font is never below 8 / zoom units, which is 8 on screen.
                        ' Example: with ImageDimensions set and zoom 0.5, FontSize 8 gives
                        ' max(8, 16) = 16 units.
                        scaledFontSize = Max(_fontSize * drawingUnit, 8 / zoom)

                        tmpFont = New Font(FontFamily.GenericSansSerif, _
                        scaledFontSize, FontStyle.Bold)

                        g.DrawString(tmpString, _
                            tmpFont, bsb, _
                            pt.X + ANNOTATION_TEXT_OFFSET, _
                            pt.Y + ANNOTATION_TEXT_OFFSET)

                        ' The font is created per call, so it is disposed immediately after
                        ' drawing.
                        tmpFont.Dispose()

                    End If
                End If

                ' The selected point is overlaid as a white square with a black border.
                If SelectedPointIndex <> NO_POINT Then

                    bsb.Color = Color.White
                    bp.Color = Color.Black
                    ' The border width is at most one screen pixel, 1 / zoom units.
                    bp.Width = Min(2 * drawingUnit, 1 / zoom)

                    ' SelectedPointIndex must be a valid index into _points here, because its
                    ' setter does not check the range.
                    tmpRect = Util.PointToRectangle(_points(SelectedPointIndex), _
                    _pointSize * drawingUnit)
                    g.FillRectangle(bsb, tmpRect)
                    g.DrawRectangle(bp, tmpRect.X, tmpRect.Y, tmpRect.Width, tmpRect.Height)
                End If

            Else ' draw the annotation in a "selected style"

                If _lineWidth > 0 And _points.Count > 1 Then

                    Dim mydash As Single()
                    mydash = New Single(1) {}
                    mydash(0) = 3
                    mydash(1) = 3
                    bp.Color = Color.White
                    bp.DashPattern = mydash
                    g.DrawPath(bp, outlinePath)
                    ' The black dashes are shifted by one dash length so they fill the gaps
                    ' left by the white dashes. The outline then shows on both light and dark
                    ' images.
                    bp.DashOffset = bp.DashPattern(0)
                    bp.Color = Color.Black
                    g.DrawPath(bp, outlinePath)
                End If

                tmpPath = New Drawing2D.GraphicsPath
                If _points.Count > 1 Then
                    pt1 = outlinePath.PathPoints
                    If _points.IsClosed Then
                        ' On closed outlines the final path point is dropped before the
                        ' squares are built. This matches GetBoundingBox, whose index wrapping
                        ' treats the last stored point as the first one.
                        ReDim Preserve pt1(pt1.Length - 2)
                    End If
                    tmpPath.AddRectangles(Util.PointToRectangle(pt1, drawingUnit * _pointSize))
                Else
                    tmpPath.AddRectangle( _
                    Util.PointToRectangle(pt, drawingUnit * _pointSize))
                End If

                tmpString = _text
                If tmpString IsNot Nothing Then
                    If tmpString.Length > 0 Then
                        If containerText IsNot Nothing Then
                            If containerText.Length > 0 Then
                                tmpString = containerText + ":" + _text
                            End If
                        End If
                        ' The selected caption is 4 larger, with a floor of 12 / zoom units.
                        scaledFontSize = Max((_fontSize + 4) * drawingUnit, 12 / zoom)
                        ' Point squares and caption share one path, so they are outlined in
                        ' black and filled in white together.
                        tmpPath.AddString(tmpString, FontFamily.GenericSansSerif, 1, scaledFontSize, _
                          New PointF(pt.X + ANNOTATION_TEXT_OFFSET, pt.Y + ANNOTATION_TEXT_OFFSET), StringFormat.GenericDefault)
                    End If
                End If

                bsb = New SolidBrush(Color.White)
                bp.DashStyle = Drawing.Drawing2D.DashStyle.Solid
                bp.Width = Min(2 * drawingUnit, 1 / zoom)
                ' The fill comes after the outline and covers its inner half, leaving a thin
                ' black rim.
                g.DrawPath(bp, tmpPath)
                g.FillPath(bsb, tmpPath)
                tmpPath.Dispose()

                bsb.Dispose()
                bp.Dispose()
            End If

            bp.Dispose()
            bsb.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' The caller owns the returned pen. Its width never falls below half a screen pixel, 0.5 /
    ''' zoom units. Round joins and caps smooth the corners of thick lines.
    ''' </summary>
    Friend Function GetBasicLinePen(ByVal drawUnit As Single, ByVal zoom As Single) As Pen
        ' if the annotation is on an annotated image, the thickness of the standard pen
        ' to draw the  annotation must be scaled by the DisplayZoom, otherwse the
        ' pen will draw lines (relatively) thinner or wider compared to the zooming
        ' of the annotated image itself 

        'If constant line width and font has been set for the annotated image, the 
        ' uniform zoom factor for scaling the drawing unit is the inverse of the zoomfactor
        ' this results in a constant drawing unit

        'otherwise the drawing unit is proportional to the zoom factor

        ' the methods makes sure that zooming the annotation also zooms the LineWidth
        ' however, when zoom is small, that an a point is "zoomed" in, the line
        ' width can become zero, so it is max(LineWidth,.5 / Zoom)
        Dim bp As Pen = New Pen(_color, CSng(Max((drawUnit * _lineWidth), 0.5 / zoom)))

        bp.LineJoin = LineJoin.Round
        bp.EndCap = LineCap.Round
        bp.StartCap = LineCap.Round
        Return bp

    End Function

    ''' <summary>
    ''' Example: zoom 4 gives 0.25, and ImageDimensions gives 1. zoom must be nonzero.
    ''' </summary>
    Friend Function GetDrawUnit(ByVal zoom As Single) As Single
        ' if the width of the annotation itself should be in image units, zoom must
        ' be ignored in scaling the annotation
        If Me._ImageDimensions Then
            Return 1.0
        End If

        Return CSng(1.0 / zoom)
    End Function


    ''' <summary>
    ''' The region is rebuilt only when stale. It is Nothing for fewer than two points, so
    ''' callers must check for that.
    ''' </summary>
    Private Sub UpdateCachedRegion()
        ' only do the computations when the cached region is outdated
        If needRegionUpdate Then
            If _region IsNot Nothing Then _region.Dispose()
            _region = CreateRegion()
            needRegionUpdate = False
        End If


    End Sub

    Private Sub UpdateCachedPath()
        ' only do the computations when the cached path is outdated
        If needPathUpdate Then
            If _path IsNot Nothing Then _path.Dispose()
            _path = CreateGraphicsPath()
            needPathUpdate = False
        End If
    End Sub

    Private Function CreateRegion() As Drawing.Region

        ' Empty and single-point annotations have no region.
        If Me.Points.Count > 1 Then
            ' A region fills the figure as if it were closed. Closing a copy of the path gives
            ' the same region, and keeps libgdiplus from treating the open figure as empty when
            ' regions are combined.
            Dim closedPath As GraphicsPath = CType(Me.Path.Clone(), GraphicsPath)
            closedPath.CloseAllFigures()
            Return (New Drawing.Region(closedPath))
        Else
            Return Nothing
        End If
    End Function

    ' standalone means that the Annotation's coordinate system need not be adjusted
    ' before drawing and hit testing. It indicates that the Annotation is not part of an 
    ' Annotated Image
    Private Function StandAlone() As Boolean
        ' Stand-alone unless both the container and its image exist. Code must check this
        ' before reading AnnotationContainer.AnnotatedImage.
        Dim bRes As Boolean = True
        If Not Me._annotationContainer Is Nothing Then
            If Not Me._annotationContainer._annotatedImage Is Nothing Then
                bRes = False
            End If
        End If
        Return bRes

    End Function

    ' returns the bounding box of the boundary segment that ends in Points(index)
    Private Function GetBoundingBox(ByVal index As Integer) As Rectangle

        ' With three or more points the box covers the point and its neighbours. On closed
        ' lists, the next index after the end wraps to 1 and the previous index before 0 wraps
        ' to Count - 2, so the repeated end point is skipped. With fewer than three points the
        ' whole bounding box is returned.
        If Points.Count > 2 Then
            If Points.IsClosed Then
                Dim nextIndex As Integer = index + 1
                If nextIndex = Points.Count Then nextIndex = 1
                Dim previousIndex As Integer = index - 1
                If previousIndex < 0 Then previousIndex = Points.Count - 2
                Return GetBoundingBox(Points.Item(index), _
                    Points.Item(nextIndex), _
                    Points.Item(previousIndex))
            Else
                If index = Points.Count - 1 Then
                    Return GetBoundingBox(Points.Item(index), _
                        Points.Item(index - 1))
                ElseIf index = 0 Then
                    Return GetBoundingBox(Points.Item(index), _
                        Points.Item(index + 1))
                Else
                    Return GetBoundingBox(Points.Item(index), _
                        Points.Item(index + 1), _
                        Points.Item(index - 1))
                End If
            End If
        Else
            Return MyBase.GetBoundingBox()
        End If

    End Function

    ''' <summary>
    ''' Right and bottom are saved before X and Y move, so the box keeps its far edges while it
    ''' is widened to include pt1.
    ''' </summary>
    Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal index As Integer) As Rectangle
        Dim right As Integer
        Dim bottom As Integer
        Dim bb As Rectangle = GetBoundingBox(index)
        right = bb.Right
        bottom = bb.Bottom
        bb.X = CInt(Floor(Min(bb.X, pt1.X)))
        bb.Y = CInt(Floor(Min(bb.Y, pt1.Y)))
        bb.Width = CInt(Ceiling(Max(right - bb.X, pt1.X - bb.X)))
        bb.Height = CInt(Ceiling(Max(bottom - bb.Y, pt1.Y - bb.Y)))
        Return bb

    End Function
    ''' <summary>
    ''' Mins are floored and maxes ceiled, so the integer box encloses fractional points.
    ''' Example: (1.2, 3.7) and (4.5, 2.1) give X 1, Y 2, width 4, height 2.
    ''' </summary>
    Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal pt2 As PointF) As Rectangle
        Dim MaxX As Integer = -Integer.MaxValue
        Dim MaxY As Integer = -Integer.MaxValue
        Dim MinX As Integer = Integer.MaxValue
        Dim MinY As Integer = Integer.MaxValue

        If pt1.X > MaxX Then MaxX = CInt(Ceiling(pt1.X))
        If pt1.Y > MaxY Then MaxY = CInt(Ceiling(pt1.Y))
        If pt1.X < MinX Then MinX = CInt(Floor(pt1.X))
        If pt1.Y < MinY Then MinY = CInt(Floor(pt1.Y))
        If pt2.X > MaxX Then MaxX = CInt(Ceiling(pt2.X))
        If pt2.Y > MaxY Then MaxY = CInt(Ceiling(pt2.Y))
        If pt2.X < MinX Then MinX = CInt(Floor(pt2.X))
        If pt2.Y < MinY Then MinY = CInt(Floor(pt2.Y))

        Return New Rectangle(MinX, MinY, MaxX - MinX, MaxY - MinY)
    End Function

    Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal pt2 As PointF, _
        ByVal pt3 As PointF) As Rectangle

        ' These start values make the first point set both the min and the max.
        Dim MaxX As Integer = -Integer.MaxValue
        Dim MaxY As Integer = -Integer.MaxValue
        Dim MinX As Integer = Integer.MaxValue
        Dim MinY As Integer = Integer.MaxValue

        If pt1.X > MaxX Then MaxX = CInt(Ceiling(pt1.X))
        If pt1.Y > MaxY Then MaxY = CInt(Ceiling(pt1.Y))
        If pt1.X < MinX Then MinX = CInt(Floor(pt1.X))
        If pt1.Y < MinY Then MinY = CInt(Floor(pt1.Y))
        If pt2.X > MaxX Then MaxX = CInt(Ceiling(pt2.X))
        If pt2.Y > MaxY Then MaxY = CInt(Ceiling(pt2.Y))
        If pt2.X < MinX Then MinX = CInt(Floor(pt2.X))
        If pt2.Y < MinY Then MinY = CInt(Floor(pt2.Y))
        If pt3.X > MaxX Then MaxX = CInt(Ceiling(pt3.X))
        If pt3.Y > MaxY Then MaxY = CInt(Ceiling(pt3.Y))
        If pt3.X < MinX Then MinX = CInt(Floor(pt3.X))
        If pt3.Y < MinY Then MinY = CInt(Floor(pt3.Y))

        Return New Rectangle(MinX, MinY, MaxX - MinX, MaxY - MinY)
    End Function

    Private Function GetBoundingBox(ByVal pt1 As PointF, ByVal pt2 As PointF, _
        ByVal pt3 As PointF, ByVal pt4 As PointF) As Rectangle

        Dim MaxX As Integer = 0
        Dim MaxY As Integer = 0
        Dim MinX As Integer = 2000000000
        Dim MinY As Integer = 2000000000

        If pt1.X > MaxX Then MaxX = CInt(Ceiling(pt1.X))
        If pt1.Y > MaxY Then MaxY = CInt(Ceiling(pt1.Y))
        If pt1.X < MinX Then MinX = CInt(Floor(pt1.X))
        If pt1.Y < MinY Then MinY = CInt(Floor(pt1.Y))
        If pt2.X > MaxX Then MaxX = CInt(Ceiling(pt2.X))
        If pt2.Y > MaxY Then MaxY = CInt(Ceiling(pt2.Y))
        If pt2.X < MinX Then MinX = CInt(Floor(pt2.X))
        If pt2.Y < MinY Then MinY = CInt(Floor(pt2.Y))
        If pt3.X > MaxX Then MaxX = CInt(Ceiling(pt3.X))
        If pt3.Y > MaxY Then MaxY = CInt(Ceiling(pt3.Y))
        If pt3.X < MinX Then MinX = CInt(Floor(pt3.X))
        If pt3.Y < MinY Then MinY = CInt(Floor(pt3.Y))
        If pt4.X > MaxX Then MaxX = CInt(Ceiling(pt4.X))
        If pt4.Y > MaxY Then MaxY = CInt(Ceiling(pt4.Y))
        If pt4.X < MinX Then MinX = CInt(Floor(pt4.X))
        If pt4.Y < MinY Then MinY = CInt(Floor(pt4.Y))

        Return New Rectangle(MinX, MinY, MaxX - MinX, MaxY - MinY)
    End Function


End Class
