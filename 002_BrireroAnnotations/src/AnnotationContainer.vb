' Keeps a group of annotations together with shared display settings, and lazily builds one
' combined region from the annotations' own regions. Events from the owned collection mark that
' region stale and are re-raised to listeners, while the property setters raise Changed. Reading
' the private Region property rebuilds the region when it is stale, and area, hit testing, cloning
' and drawing all read it. FromImage builds a container from the object borders found in a 1 bit
' mask. Scale, Move and GetArea need the container to be attached to an AnnotatedImage.
Option Strict On

Imports Brirero.ImageProcessing

Public Class AnnotationContainer
    Implements IDisposable

    ''' <summary>
    ''' Raised by every property setter. The other three events re-raise the events of the owned
    ''' collection.
    ''' </summary>
    Public Event Changed(ByVal sender As Object)
    Public Event AnnotationChanged(ByVal sender As Object)
    Public Event AnnotationPointCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Event AnnotationCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

    Private WithEvents _annotations As New AnnotationCollection(Me)
    Private _text As String
    Private _regionVisible As Boolean = False
    Private _enabled As Boolean
    ''' <summary>
    ''' Dirty flag for _region. It starts False, so _region stays Nothing until the collection
    ''' reports a change.
    ''' </summary>
    Private _needCachedObjectsUpdate As Boolean
    Private _visible As Boolean = True
    Private _textVisible As Boolean
    Private _color As Color
    ''' <summary>
    ''' Friend so other types in the assembly can set these. This class never assigns them.
    ''' </summary>
    Friend _annotatedImage As AnnotatedImage
    Friend _key As String
    Private _region As Region
    Private _updating As Boolean = False
    ''' <summary>
    ''' Alpha given to the palette colour in FromImage. Its default of 64 makes the fill about a
    ''' quarter opaque.
    ''' </summary>
    Public Shared DefaultOpacity As Integer = 64
    Public Sub New()
        Me.New(Color.Transparent)
    End Sub
    Public Sub New(ByVal color As Color)
        _regionVisible = True
        _enabled = True
        _color = color
        _needCachedObjectsUpdate = False
    End Sub
    Public Overloads Shared Function FromImage(ByVal mask As Bitmap, ByVal image As Bitmap) As AnnotationContainer
        ' Scale is the image width over the mask width. For example, a 100 px mask over a 400 px
        ' image gives 4, so each border point is multiplied by 4.
        Return FromImage(mask, CSng(image.Width / mask.Width))
    End Function
    Public Overloads Shared Function FromImage(ByVal mask As Bitmap, ByVal scale As Single) As AnnotationContainer
        ' Only 1 bpp indexed masks are accepted, because the colour is read from palette entry 1.
        If mask.PixelFormat <> Imaging.PixelFormat.Format1bppIndexed Then
            Throw New System.ArgumentException("Can only create an annotation container from a 1 bit image")
        Else
            Dim p As Imaging.ColorPalette = mask.Palette
            Dim c As New AnnotationContainer(Color.FromArgb(DefaultOpacity, p.Entries(1)))
            ' Each element is one border as integer points. It becomes one closed annotation,
            ' drawn with a point size of 0.
            Dim objpoints As Point()() = Image1.GetObjectBorderPoints(mask)

            For i As Integer = 1 To c.Annotations.Count - 1
                c.Annotations.Remove(1)
            Next

            For i As Integer = 0 To objpoints.GetUpperBound(0)
                Dim objpoint As Point() = objpoints(i)
                Dim pntsF As PointF() = New PointF(objpoint.Length - 1) {}

                Dim ann As New Annotation()

                For j As Integer = 0 To objpoint.Length - 1
                    pntsF(j).X = objpoint(j).X * scale
                    pntsF(j).Y = objpoint(j).Y * scale
                Next
                ann.PointSize = 0
                ann.CloseOnCreation = True
                ann.Points.AddRange(pntsF)
                ' Keys are the border indices as strings ("0", "1", ...).
                c.Annotations.Add(ann, i.ToString())
            Next

            Return c
        End If
    End Function
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Annotations are disposed only when disposing is True. The cached region is released in
    ''' either case.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Dim ann As Annotation
            For Each ann In Me._annotations
                ann.Dispose()
            Next ann
        End If
        If Not Me._region Is Nothing Then
            Me._region.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Any collection change marks the combined region for rebuild before the event goes out to
    ''' listeners.
    ''' </summary>
    Private Sub Annotations_Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotations.Changed
        _needCachedObjectsUpdate = True
        RaiseEvent AnnotationCollectionChanged(sender, e)
    End Sub

    Private Sub AnnotationPoints_Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotations.AnnotationPointCollectionChanged
        _needCachedObjectsUpdate = True
        RaiseEvent AnnotationPointCollectionChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Like the two handlers above, this marks the region for rebuild, since the add mode may
    ''' have changed.
    ''' </summary>
    Private Sub Annotation_Changed(ByVal sender As Object) Handles _annotations.AnnotationChanged
        _needCachedObjectsUpdate = True
        RaiseEvent AnnotationChanged(sender)
    End Sub
    Public ReadOnly Property Annotations() As AnnotationCollection
        Get
            Return _annotations
        End Get
    End Property
    Public ReadOnly Property AnnotatedImage() As AnnotatedImage
        Get
            Return _annotatedImage
        End Get
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _enabled = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public Property Visible() As Boolean
        Get
            Return _visible
        End Get
        Set(ByVal Value As Boolean)
            _visible = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public Property RegionVisible() As Boolean
        Get
            Return _regionVisible
        End Get
        Set(ByVal Value As Boolean)
            _regionVisible = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public ReadOnly Property Key() As String
        Get
            Return _key
        End Get
    End Property
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal Value As String)
            _text = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal Value As Color)
            _color = Value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Private ReadOnly Property Region() As Region
        Get
            ' Brings _region up to date first, so callers never see a stale combination.
            UpdateCachedObjects()
            Return _region
        End Get
    End Property

    Public Sub Scale(ByVal sScale As Single)
        ' Sets Updating for the duration of the bulk point edit. Throws if the container is not
        ' attached to an AnnotatedImage.
        Me.AnnotatedImage.Updating = True
        Dim ann As Annotation
        For Each ann In _annotations
            ann.Points.Scale(sScale)
        Next ann
        Me.AnnotatedImage.Updating = False
    End Sub
    Public Sub Move(ByVal dx As Single, ByVal dy As Single)
        Me.AnnotatedImage.Updating = True
        Dim ann As Annotation
        For Each ann In _annotations
            ann.Points.Move(dx, dy)
        Next
        Me.AnnotatedImage.Updating = False
    End Sub
    Public Function GetArea() As Single
        Return _annotatedImage.GetArea(Region)
    End Function
    Public Function GetRegion() As Region
        Dim r As Region = Region
        ' Returns a clone so callers can dispose or modify it without touching the cache.
        If r Is Nothing Then Return Nothing
        Return r.Clone()
    End Function
    ''' <summary>
    ''' Folds oRgn into oCombinedRgn using the annotation's add mode. A null oRgn is skipped. The
    ''' accumulator is created empty on first use, so Complement on the first annotation yields its
    ''' own region, while Intersect yields an empty region.
    ''' </summary>
    Private Sub CombineRegions(ByRef oCombinedRgn As Region, _
                            ByVal oRgn As Region, _
                            ByVal iAddMode As Annotation.RegionAddMode)
        If oRgn Is Nothing Then Exit Sub

        If oCombinedRgn Is Nothing Then
            oCombinedRgn = New Region()
            oCombinedRgn.MakeEmpty()
        End If
        Select Case iAddMode
            Case Annotation.RegionAddMode.Complement
                oCombinedRgn.Complement(oRgn)
            Case Annotation.RegionAddMode.Intersect
                oCombinedRgn.Intersect(oRgn)
            Case Annotation.RegionAddMode.Union
                oCombinedRgn.Union(oRgn)
            Case Annotation.RegionAddMode.XorMode
                oCombinedRgn.Xor(oRgn)
        End Select
    End Sub
    Public Function IsVisible(ByVal oPt As Point) As Boolean
        Dim r As Region = Region
        ' Nothing means no annotation has supplied a region yet, so the point is reported as
        ' outside.
        If r Is Nothing Then Return False
        Return r.IsVisible(oPt)
    End Function
    Public Function IsSelected() As Boolean
        Dim Selected As Boolean = False
        If Not StandAlone() Then
            ' A container not attached to an image is never selected.
            Selected = Object.ReferenceEquals(Me, _annotatedImage.SelectedItem)
        End If
        Return Selected
    End Function
    Private Sub UpdateCachedObjects()
        'nothing to update so exit
        If Not _needCachedObjectsUpdate Then Exit Sub
        ' Reuses the existing Region object instead of allocating a new one. If every annotation
        ' region is Nothing, _region stays Nothing.
        If Not _region Is Nothing Then
            _region.MakeEmpty()
        End If
        Dim ann As Annotation
        ' Combines in collection order, so the result depends on that order. For example, Union A
        ' then Xor B differs from Xor A then Union B.
        For Each ann In _annotations
            CombineRegions(_region, ann.Region, ann.AddMode)
        Next
        _needCachedObjectsUpdate = False
    End Sub
    Friend Sub Draw(ByVal g As Graphics, ByVal sZoom As Single)
        If Not (_visible And _annotations.Count > 0) Then Exit Sub
        Dim Selected As Boolean = IsSelected()
        Dim n As Integer
        With Me._annotations
            For n = 0 To .Count - 1
                .Item(n).Draw(g, sZoom, Selected, Me._text)
            Next
        End With
        Dim Brush As SolidBrush
        ' Reading Region triggers the rebuild, which is why _region can be filled directly
        ' afterwards.
        If _regionVisible AndAlso Not Region Is Nothing Then
            If Selected Then
                ' A selected container is filled at double alpha, clamped to 32..255. Alpha 64
                ' becomes 128, 200 becomes 255, and 0 becomes 32.
                Brush = New SolidBrush(Color.FromArgb(Math.Min(255, Math.Max(32, 2 * _color.A)), _color))
            Else
                Brush = New SolidBrush(_color)
            End If
            g.FillRegion(Brush, Me._region)
            Brush.Dispose()
        End If
    End Sub
    Private Function StandAlone() As Boolean
        Dim bStandAlone As Boolean = True
        If Not _annotatedImage Is Nothing Then
            bStandAlone = False
        End If
        Return bStandAlone
    End Function
End Class
