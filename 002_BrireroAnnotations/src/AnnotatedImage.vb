' A Windows Forms control that shows a bitmap at a zoom and scroll offset and overlays masks and
' vector annotations grouped in containers. Users select, move, delete and draw annotations with
' the mouse, keys and context menus. Mouse and key handlers convert client positions to image
' coordinates with the current zoom and offset, find the annotation under the pointer, and update
' the shared selection, cursor and last mouse position. Change events from the mask and annotation
' collections are re-raised as this control's own events and trigger a repaint unless Updating is
' set; Updating batches several edits into one repaint when it is released. Creation is a mode:
' StartInteractiveAnnotationCreation arms it for an annotation already in a container, clicks and
' drags add points, and Enter, a double-click, the creation menu or a reached point limit end it.
' Bitmaps and annotations load from and save to file or HTTP URIs, and two saved flags track
' unsaved edits.
Imports Brirero.ImageProcessing
Imports System.IO
Imports System.Net
Imports Brirero.Polygons


''' <summary>
''' Class that contains all the annotation information for an image
''' </summary>
Public Class AnnotatedImage


    ''' <summary>
    ''' Chooses which built-in menu AddContextMenuItem appends to. The image menu has no member
    ''' here, so that method cannot extend it.
    ''' </summary>
    Public Enum ContextMenus
        Annotation = 1
        AnnotationNew = 2
        AnnotationContainer = 3
        Masks = 4
        Mask = 5
    End Enum


#Region "Fields"

    ' The actual image
    Dim _bitmap As Bitmap
    ''' <summary>
    ''' Upper bound for the control's size. SizeControl caps the control to it,
    ''' ComputeInitialDisplayZoom fits a new bitmap into it, and DisplayImageBiggerThanCanvas
    ''' compares the zoomed image against it to decide whether panning applies.
    ''' </summary>
    Dim _maximimumSize As Size
    ''' <summary>
    ''' Backing value for PixelAveragingWindowSize. The W key changes it in steps of 2, so an odd
    ''' starting size stays odd.
    ''' </summary>
    Dim _windowSize As Integer
    ' To keep track if the control needs to be redrawn.
    Dim _dirty As Boolean
    ' To keep track if the control needs to be updated.
    Dim _updating As Boolean
    ' To keep track if control contents have been saved to disc
    Dim _bitmapSaved As Boolean
    ''' <summary>
    ''' Cleared by each annotation, container and point change handler, even while Updating is set.
    ''' Only a load or save of annotations sets it again.
    ''' </summary>
    Dim _annotationsSaved As Boolean
    ''' <summary>
    ''' Annotation visibility as it was when the middle button went down, so MouseUp can restore it
    ''' after a pan has hidden the annotations.
    ''' </summary>
    Dim currentAnnotationsVisibility As Boolean

    ' Displayoptions
    Dim _constantLineWidthAndFont As Boolean
    ''' <summary>
    ''' Screen pixels per image pixel: 1 is actual size and values below 1 shrink the image. The
    ''' display size, the coordinate conversions and the offset clamp all multiply or divide by it.
    ''' </summary>
    Dim _displayZoom As Single
    ''' <summary>
    ''' Top-left of the visible area in image pixels. The paint code adds the client position
    ''' divided by zoom to it to find which part of the bitmap to draw.
    ''' </summary>
    Dim _displayOffset As System.Drawing.Point
    ' URI of the bitmap file correpsonding with this window
    Dim _bitmapURI, _annotationsURI As Uri
    ' Session ID
    Dim _URISessionID As String
    ' Selected item
    Dim _selectedItem As Object
    ' Magnifier
    Dim ctrlMagnifier As Magnifier
    ' Tooltip enabled?
    Dim _tooltipEnabled As Boolean
    ' Optimize bitmap display
    Dim _optimizeBitmapDisplay As Boolean
    ''' <summary>
    ''' Premultiplied 32-bit copy of _bitmap that is drawn instead of it when OptimizeBitmapDisplay
    ''' is on. CreateOptimizedBitmap rebuilds it whenever the bitmap, its pixel data or that option
    ''' changes.
    ''' </summary>
    Dim _optimizedBitmap As Bitmap
    ' Masks and annotations visibility
    Dim _masksVisible As Boolean
    ''' <summary>
    ''' Also gates hit testing: GetAnnotation with visibility required finds nothing while this is
    ''' off, so hidden annotations cannot be picked or dragged with the left button.
    ''' </summary>
    Dim _annotationsVisible As Boolean
    ' Interact with user?
    Dim _enableContextMenus As Boolean
    ''' <summary>
    ''' DoubleClick checks this before it opens a properties dialog. The Properties items of the
    ''' context menus open their dialogs without checking it.
    ''' </summary>
    Dim _enablePropertyDialogs As Boolean

    ' Masks
    Dim WithEvents _masks As MaskCollection
    ' Annotated image (should only be one annotations element per class)
    Dim WithEvents _annotationContainers As AnnotationContainerCollection
    ''' <summary>
    ''' Companion window built with this control as its argument. Its VisibleChanged event is passed
    ''' on as a Changed event of kind AnnotationsManagerVisible.
    ''' </summary>
    Dim WithEvents annotationsManager As AnnotationsManager

    ' Interactive annotation creation
    Dim _creatingAnnotation As Boolean
    ''' <summary>
    ''' The annotation that receives points while _creatingAnnotation is true. It already belongs to
    ''' a container, which lets cancel remove it from there and lets redo add its successor to the
    ''' same container.
    ''' </summary>
    Dim _annotationBeingCreated As Annotation

    Const CREATED_ANNOTATION_MIN_DISTANCE As Integer = 2

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The manager reads both collections when it builds its tree, so they are created first.
    ''' The context menus are built once here; ResetContextMenuItems rebuilds them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The container collection also receives this control. Both collections exist before the
        ' manager is constructed.
        _masks = New MaskCollection
        _annotationContainers = New AnnotationContainerCollection(Me)
        annotationsManager = New AnnotationsManager(Me)
        ctrlMagnifier = New Magnifier
        ' Each custom cursor is built from embedded resource bytes wrapped in a memory stream. The
        ' mouse and key handlers switch among these six cursors to show what a press would do at
        ' the pointer.
        cursorCross = New Cursor(New MemoryStream(My.Resources.Cross))
        cursorDraw = New Cursor(New MemoryStream(My.Resources.Draw))
        cursorMove = New Cursor(New MemoryStream(My.Resources.Move))
        cursorSelectAnnotation = New Cursor(New MemoryStream(My.Resources.SelectAnnotation))
        cursorSelectAnnotationContainer = New Cursor(New MemoryStream(My.Resources.SelectAnnotationContainer))
        cursorSelectAnnotationPoint = New Cursor(New MemoryStream(My.Resources.SelectPoint))
        ' Fills the context menus after InitializeComponent. Any menu field that is still Nothing
        ' at that point is created here.
        CreateContextMenus()
    End Sub

#End Region

#Region "Other Properties"

    Public WriteOnly Property TooltipText() As String
        Set(ByVal Value As String)
            ' Text set while tooltips are disabled is dropped. It is not shown later when tooltips
            ' are enabled again.
            If _tooltipEnabled Then Me.ttHint.SetToolTip(Me, Value)
        End Set
    End Property

    Public Property EnableTooltips() As Boolean
        Get
            Return _tooltipEnabled
        End Get
        Set(ByVal Value As Boolean)
            _tooltipEnabled = Value
            ' RemoveAll clears every tooltip registered on the ttHint component, not only the one
            ' for this control.
            If Value = False Then ttHint.RemoveAll()
        End Set
    End Property

    Public ReadOnly Property BitmapSaved() As Boolean
        Get
            Return _bitmapSaved
        End Get
    End Property

    Public ReadOnly Property AnnotationsSaved() As Boolean
        Get
            Return _annotationsSaved
        End Get
    End Property

    Public Property OptimizeBitmapDisplay() As Boolean
        Get
            Return _optimizeBitmapDisplay
        End Get
        Set(ByVal Value As Boolean)
            _optimizeBitmapDisplay = Value
            ' Rebuilds at once so _optimizedBitmap follows the flag: a copy is built when the flag
            ' turns on, and the field is set to Nothing when it turns off. No repaint is requested
            ' here.
            CreateOptimizedBitmap()
        End Set
    End Property

    Public Property ConstantLineWidthAndFont() As Boolean
        Get
            Return _constantLineWidthAndFont
        End Get
        Set(ByVal Value As Boolean)
            _constantLineWidthAndFont = Value
            Draw()
        End Set
    End Property

    Public ReadOnly Property AnnotationContainers() As AnnotationContainerCollection
        Get
            Return Me._annotationContainers
        End Get
    End Property

    Public Property SelectedItem() As Object
        Get
            Return _selectedItem
        End Get
        Set(ByVal Value As Object)

            ' The previous selection is restored first. An annotation loses its selected point (-1
            ' means none), and a mask goes back to default transparency. Only a newly selected
            ' mask gets a visible highlight here, through its selected transparency. Reassigning
            ' the same annotation also resets its point index, which is why MouseDown's Shift case
            ' sets SelectedPointIndex after assigning SelectedItem.
            If TypeOf (_selectedItem) Is Annotation Then
                Dim a As Annotation = DirectCast(_selectedItem, Annotation)
                a.SelectedPointIndex = -1
            ElseIf TypeOf (_selectedItem) Is Mask Then
                Dim m As Mask = DirectCast(_selectedItem, Mask)
                m.SetColorMapTransparency(Mask.DefaultTransparency)
            End If

            If TypeOf (Value) Is Mask Then
                Dim m As Mask = DirectCast(Value, Mask)
                m.SetColorMapTransparency(Mask.SelectedTransparency)
            End If
            _selectedItem = Value

            ' The repaint request comes before ItemSelected, and by then the new selection is
            ' already stored for listeners to read.
            Draw()

            RaiseEvent ItemSelected(Value)
        End Set
    End Property

    ''' <summary>
    ''' URI of the annotations file
    ''' </summary>
    Public Property AnnotationsURI() As Uri
        Get
            Return _annotationsURI
        End Get
        Set(ByVal Value As Uri)
            _annotationsURI = Value
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.AnnotationUri))
        End Set
    End Property

    ' Busy variable and methods
    Dim _busy As Boolean
    ''' <summary>
    ''' Turning Busy on saves the current cursor and shows the wait cursor. Turning it off restores
    ''' the saved cursor, or Cursors.Default when none was saved.
    ''' </summary>
    Public Property Busy() As Boolean
        Get
            Return _busy
        End Get
        Set(ByVal Value As Boolean)
            _busy = Value
            If Value Then
                previousCursor = Cursor
                Cursor = Cursors.WaitCursor
            Else
                If previousCursor Is Nothing Then
                    Cursor = Cursors.Default
                Else
                    Cursor = previousCursor
                End If
            End If
        End Set
    End Property

    Dim previousCursor As Cursor

    Public Property Updating() As Boolean
        Get
            Return _updating
        End Get
        Set(ByVal Value As Boolean)
            ' Updating true suppresses the collection-change relays and the non-forced Draw
            ' overloads. Setting it back to false repaints once and raises Updated, so a batch of
            ' edits costs a single repaint. Busy follows it, so the wait cursor shows during the
            ' batch. Calls do not nest: the first False ends the batch even if True was set twice.
            Busy = Value
            If Value Then
                _updating = True
            Else
                _updating = False
                Draw()
                RaiseEvent Updated(Me)
            End If
        End Set
    End Property

    Public Property EnableContextMenus() As Boolean
        Get
            Return _enableContextMenus
        End Get
        Set(ByVal Value As Boolean)
            _enableContextMenus = Value
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.EnableContextMenus))
        End Set
    End Property

    Public Property EnablePropertyDialogs() As Boolean
        Get
            Return _enablePropertyDialogs
        End Get
        Set(ByVal Value As Boolean)
            _enablePropertyDialogs = Value
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.EnablePropertyDialogs))
        End Set
    End Property

    Private Sub AnnotationsManager_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles annotationsManager.VisibleChanged
        RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.AnnotationsManagerVisible))
    End Sub

    Public Property AnnotationsManagerVisible() As Boolean
        Get
            Return annotationsManager.Visible
        End Get
        Set(ByVal Value As Boolean)
            ' Changed is raised here, and the VisibleChanged handler raises it again when the
            ' manager's visibility actually changes.
            annotationsManager.Visible = Value
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.AnnotationsManagerVisible))
        End Set
    End Property

    Public Property MasksVisible() As Boolean
        Get
            Return _masksVisible
        End Get
        Set(ByVal Value As Boolean)
            _masksVisible = Value
            Draw()
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.MasksVisible))
        End Set
    End Property

    Public Property MagnifierVisible() As Boolean
        Get
            Return ctrlMagnifier.Visible
        End Get
        Set(ByVal Value As Boolean)
            ' Refused at display zoom 1 or more, because the magnifier copies image pixels at 1:1
            ' and would enlarge nothing. The warning goes through SkippableMessage, and the
            ' property exits without changing the magnifier, also when hiding is asked for.
            ' MouseUp depends on this: a refused magnifier stays hidden, so MouseUp restores
            ' annotation visibility instead.
            If DisplayZoom >= 1 Then SkippableMessage.Show(Nothing, "Magnifier", "Magnifier", "There is no point in using the magnifying glass when the displayzoom is already > 1", False, True) : Exit Property
            If Value Then
                ' The view is centred on the pointer's current screen position, converted to
                ' client coordinates.
                DisplayMagnifier(PointToClient(System.Windows.Forms.Control.MousePosition))
            Else
                ctrlMagnifier.Hide()
            End If
        End Set
    End Property

    Public Property AnnotationsVisible() As Boolean
        Get
            Return _annotationsVisible
        End Get
        Set(ByVal Value As Boolean)
            _annotationsVisible = Value
            Draw()
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.AnnotationsVisible))
        End Set
    End Property

    Public Property BitmapURI() As Uri
        Get
            Return _bitmapURI
        End Get
        Set(ByVal Value As Uri)
            _bitmapURI = Value
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.BitmapUri))
        End Set
    End Property

    Public Property URISessionID() As String
        Get
            Return _URISessionID
        End Get
        Set(ByVal value As String)
            _URISessionID = value
        End Set
    End Property

    Public ReadOnly Property Masks() As MaskCollection
        Get
            Return Me._masks
        End Get
    End Property

    Public Property MaximimumSize() As Size
        Get
            Return Me._maximimumSize
        End Get
        Set(ByVal value As Size)
            ' Only stores the bound. The control is not resized until a zoom change or a new
            ' bitmap calls SizeControl.
            Me._maximimumSize = value
        End Set
    End Property

#End Region

#Region "Properties"

    Public Property DisplayOffset() As Point
        Get
            Return _displayOffset
        End Get
        Set(ByVal Value As Point)
            ' Each axis is clamped to the range from 0 to the hidden part of the displayed image
            ' converted back to image pixels. Example: a 2000-pixel-wide image at zoom 0.5 is 1000
            ' wide on screen. In a 600-wide control the largest X is (1000-600)/0.5 = 800. The
            ' 1200 image pixels that are visible then end exactly at the image's right edge.
            If Value.X < 0 Then Value.X = 0
            If Value.Y < 0 Then Value.Y = 0
            Dim iWidth, iHeight As Integer
            With Me.DisplaySize
                iWidth = CType((.Width - Me.Width) / Me.DisplayZoom, Integer)
            End With
            With Me.DisplaySize
                iHeight = CType((.Height - Me.Height) / Me.DisplayZoom, Integer)
            End With
            If Value.X > iWidth Then Value.X = iWidth
            If Value.Y > iHeight Then Value.Y = iHeight
            _displayOffset = Value
            Draw()
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.DisplayOffset))
        End Set
    End Property

    Public Property DisplayZoom() As Single
        Get
            Return _displayZoom
        End Get
        Set(ByVal Value As Single)
            ' Values within 0.001 of 1 snap to exactly 1. Repeated multiplying and dividing by
            ' 1.25 then returns to actual size despite float rounding.
            If Math.Abs(Value - 1) < 0.001 Then
                Value = 1
            End If

            ' The offset is rescaled by the ratio of new to old zoom and rounded. At ratio 1.25,
            ' an offset of (100, 40) becomes (125, 50). When the zoomed image fits inside
            ' MaximimumSize the offset resets to the origin instead.
            Dim zoomFactor As Single = Value / _displayZoom
            _displayZoom = Value

            ' Offset i.f.v. Zoomfactor resetten
            If Not Me.DisplayImageBiggerThanCanvas() Then
                _displayOffset.X = 0
                _displayOffset.Y = 0
            Else
                _displayOffset.X = CType(Math.Round(_displayOffset.X * zoomFactor), Integer)
                _displayOffset.Y = CType(Math.Round(_displayOffset.Y * zoomFactor), Integer)
            End If
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.DisplayZoom))
            ' Changed is raised before SizeControl runs, so handlers see the new zoom but still
            ' the old control size.
            SizeControl()
        End Set
    End Property

    Public Property PhysicalZoom() As Single
        Get
            ' Zoom relative to physical size: the display zoom times the bitmap's horizontal dpi
            ' over 96 screen dpi. Example: a 300-dpi scan at display zoom 0.32 gives 0.32*300/96 =
            ' 1.0, so 300 image pixels fill 96 screen pixels, one inch. The setter inverts this
            ' formula and raises both the DisplayZoom and the PhysicalZoom Changed events.
            Return Me._displayZoom * Me._bitmap.HorizontalResolution / 96
        End Get
        Set(ByVal value As Single)
            Me.DisplayZoom = value * 96 / Me._bitmap.HorizontalResolution
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.PhysicalZoom))
        End Set
    End Property

    Public ReadOnly Property DisplaySize() As System.Drawing.Size
        Get
            ' With no bitmap the size is (0, 0), so DisplayImageBiggerThanCanvas reports false for
            ' any non-negative maximum size.
            If _bitmap Is Nothing Then Return New Size(0, 0)
            Dim sZoom As Single = Me.DisplayZoom
            Return New Size(CType(Math.Round(_bitmap.Width * sZoom), Integer), CType(Math.Round(_bitmap.Height * sZoom), Integer))
        End Get
    End Property

    Public ReadOnly Property ImageSize() As System.Drawing.Size
        Get
            Return New Size(Me._bitmap.Width, Me._bitmap.Height)
        End Get
    End Property

    Public Property Resolution() As Single
        Get
            Return Me._bitmap.HorizontalResolution
        End Get
        Set(ByVal value As Single)
            ' Writes the same dpi to both axes of the bitmap itself. This changes PhysicalZoom but
            ' leaves DisplayZoom and the display untouched.
            Me._bitmap.SetResolution(value, value)
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.Resolution))
        End Set
    End Property

    Public ReadOnly Property ColorDepth() As Integer
        Get
            ' Bits per pixel of the bitmap's pixel format, for example 24 for Format24bppRgb or 8
            ' for an 8-bit indexed bitmap.
            Return System.Drawing.Image.GetPixelFormatSize(Me._bitmap.PixelFormat)
        End Get
    End Property

#End Region

#Region "Bitmaps"

    '------------------------------------------------------------------------
    ' Bitmap
    Public Property Bitmap() As Bitmap
        Get
            Return _bitmap
        End Get
        Set(ByVal Value As Bitmap)
            ' A new bitmap with the same width and height counts as an edit of the same image:
            ' containers, masks and zoom are kept, and only the offset resets. Any other change
            ' clears containers and masks, fits the zoom to MaximimumSize and resizes the control.
            ' Other changes include the first bitmap, a different size, or setting Nothing.
            Dim bMustSizeControl As Boolean = True

            ' Reset if a new image has been loaded
            If (Value IsNot Nothing) And (_bitmap IsNot Nothing) Then
                If (Value.Width = _bitmap.Width) And (Value.Height = _bitmap.Height) Then
                    bMustSizeControl = False
                End If
            End If

            If bMustSizeControl Then
                Me._annotationContainers.Clear()
                Me._masks.Clear()
                _bitmap = Value
                ' The field is assigned directly instead of through DisplayZoom, so the old offset
                ' is not rescaled and no zoom Changed event is raised.
                _displayZoom = Me.ComputeInitialDisplayZoom
                _displayOffset.X = 0
                _displayOffset.Y = 0

                CreateOptimizedBitmap()
                SizeControl()
            Else
                _bitmap = Value
                _displayOffset.X = 0
                _displayOffset.Y = 0
                CreateOptimizedBitmap()
            End If

            ' Both branches mark the bitmap unsaved. LoadBitmap sets the flag back after calling
            ' this setter.
            _bitmapSaved = False
            Draw()
            RaiseEvent BitmapChanged(Value)
        End Set

    End Property

    Public Event BitmapChanged(ByVal sender As Object)
    Public Event BitmapDataChanged(ByVal sender As Object)

    '------------------------------------------------------------------------
    ' PixelAveragingWindowsize
    Public Property PixelAveragingWindowSize() As Integer
        Get
            Return _windowSize
        End Get
        Set(ByVal Value As Integer)
            _windowSize = Value
            RaiseEvent Changed(Me, New AnnotatedImageChangedEventArgs(AnnotatedImageChangedEventArgs.PropertyType.PixelAveragingWindowSize))
        End Set
    End Property

#End Region

#Region "Annotations"

    Public ReadOnly Property CreatingAnnotation() As Boolean
        Get
            Return _creatingAnnotation
        End Get
    End Property

    ''' <summary>
    ''' Set whenever a repaint is queued or a reversible XOR line or frame is drawn. OnPaint clears
    ''' it. The erasable-drawing methods XOR their previous shapes away only while it is set.
    ''' </summary>
    Private Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal Value As Boolean)
            _dirty = Value
        End Set
    End Property

    Public ReadOnly Property AnnotationBeingCreated() As Annotation
        Get
            Return _annotationBeingCreated
        End Get
    End Property

#End Region

#Region "Events"

    Public Event Changed(ByVal sender As Object, ByVal e As AnnotatedImageChangedEventArgs)
    Public Event AnnotationCreationStarted(ByVal sender As Object)
    Public Event AnnotationCreationEnded(ByVal sender As Object, ByVal canceled As Boolean)
    Public Event ItemSelected(ByVal sender As Object)
    Public Event AnnotationContainerCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Event AnnotationContainerChanged(ByVal sender As Object)
    Public Event AnnotationChanged(ByVal sender As Object)
    Public Event AnnotationPointCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Event AnnotationCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Event MaskCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Event Updated(ByVal sender As Object)

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Keyboard shortcuts, ignored without a bitmap. Z zooms (Shift in, plain out), and Ctrl+Z
    ''' undoes the last creation point. W changes the averaging window by 2. Delete removes the
    ''' selection after confirmation, and Esc, Enter and Backspace steer creation. Holding Ctrl or
    ''' Shift shows in the cursor what a click would select.
    ''' </summary>
    Private Sub AnnotatedImage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If _bitmap Is Nothing Then Exit Sub

        Select Case e.KeyCode

            Case Keys.Z
                If e.Control Then
                    If _creatingAnnotation Then
                        Me.RemoveLastAnnotationCreationPoint()
                    End If
                    ' Ctrl+Z never zooms, even when no annotation is being created.
                    Exit Sub
                ElseIf e.Shift Then
                    Me.DisplayZoom *= 1.25!
                Else
                    Me.DisplayZoom /= 1.25!
                End If

            Case Keys.W
                If e.Shift Then
                    ' Shift+W lowers the size only while it is above 1, so an odd size stops at 1:
                    ' 3 becomes 1 and then stays.
                    If Me.PixelAveragingWindowSize > 1 Then
                        Me.PixelAveragingWindowSize -= 2
                    End If
                Else
                    Me.PixelAveragingWindowSize += 2
                End If

            Case Keys.F5
                Me.Draw()

            Case Keys.Delete
                ' Nothing is deleted during creation. An annotation with a selected point loses
                ' only that point; otherwise the whole annotation goes. Any selection that is
                ' neither an annotation nor a mask is cast to a container.
                If Not Me._creatingAnnotation AndAlso Not Me.SelectedItem Is Nothing Then
                    If TypeOf (Me.SelectedItem) Is Annotation Then
                        Dim a As Annotation = DirectCast(Me.SelectedItem, Annotation)
                        If a.SelectedPointIndex <> -1 Then
                            Me.ConfirmDeleteAnnotationPoint(Nothing, a, a.SelectedPointIndex)
                        Else
                            Me.ConfirmDeleteAnnotation(Nothing, a)
                        End If
                    ElseIf TypeOf (Me.SelectedItem) Is Mask Then
                        Me.ConfirmDeleteMask(Nothing, DirectCast(Me.SelectedItem, Mask))
                    Else
                        Me.ConfirmDeleteAnnotationContainer(Nothing, DirectCast(Me.SelectedItem, AnnotationContainer))
                    End If
                End If

            Case Keys.Escape
                If Me._creatingAnnotation Then
                    Me.CancelInteractiveAnnotationCreation()
                End If

            Case Keys.Return
                If Me._creatingAnnotation Then
                    Dim redo As Boolean = False
                    ' Shift+Enter ends creation and at once starts a copy (redo). With a point
                    ' limit set, the request shows a warning and keeps creating until exactly that
                    ' many points exist.
                    If e.Shift Then redo = True
                    If Me.CanOrMustEndInteractiveAnnotationCreation(True) Then Me.EndInteractiveAnnotationCreation(redo)
                End If

            Case Keys.Back
                If Me._creatingAnnotation Then
                    Me.RemoveLastAnnotationCreationPoint()
                End If

            Case Keys.ControlKey
                If Not _creatingAnnotation Then
                    ' Key events carry no position, so the pointer is read from MousePosition.
                    ' Holding Ctrl over a visible annotation shows the container-select cursor,
                    ' matching the Ctrl-click that selects the whole container in MouseDown.
                    Dim imagePt As PointF = ClientToImageCoordinates(PointToClient(System.Windows.Forms.Control.MousePosition), _displayZoom, _displayOffset)
                    Dim a As Annotation = Me.GetAnnotation(imagePt, True)
                    If a IsNot Nothing Then
                        Cursor = cursorSelectAnnotationContainer
                    End If
                End If

            Case Keys.ShiftKey
                If Not _creatingAnnotation Then
                    Dim imagePt As PointF = ClientToImageCoordinates(PointToClient(System.Windows.Forms.Control.MousePosition), _displayZoom, _displayOffset)
                    Dim a As Annotation = Me.GetAnnotation(imagePt, True)
                    If a IsNot Nothing Then
                        ' A result above -1 is the index of the annotation point under the
                        ' pointer. Shift then shows the point-select cursor, the same as
                        ' Shift-click would select.
                        If a.IsPointVisible(imagePt) > -1 Then
                            Cursor = cursorSelectAnnotationPoint
                        Else
                            Cursor = cursorCross
                        End If
                    Else
                        Cursor = cursorCross
                    End If
                End If

        End Select

    End Sub

    Private Sub AnnotatedImage_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        If _bitmap Is Nothing Then Exit Sub

        Select Case e.KeyCode
            Case Keys.ControlKey, Keys.ShiftKey
                If Not _creatingAnnotation Then
                    ' Releasing Ctrl or Shift brings back the plain annotation or crosshair
                    ' cursor, using the same visible-only hit test as KeyDown.
                    Dim a As Annotation = Me.GetAnnotation(ClientToImageCoordinates(PointToClient(System.Windows.Forms.Control.MousePosition), _displayZoom, _displayOffset), True)
                    If a IsNot Nothing Then
                        Cursor = cursorSelectAnnotation
                    Else
                        Cursor = cursorCross
                    End If
                End If
        End Select

    End Sub

    Private Sub AnnotatedImage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        If _bitmap Is Nothing Then Exit Sub
        Dim ptMouse As New Point(e.X, e.Y)

        Select Case e.Button

            Case Windows.Forms.MouseButtons.Middle
                ' Panning needs part of the image to be hidden. Annotations are switched off for
                ' the pan, and their previous visibility is kept for MouseUp to restore.
                If DisplayImageBiggerThanCanvas() Then
                    Cursor = cursorMove
                    lastMousePos.X = e.X
                    lastMousePos.Y = e.Y
                    Me.currentAnnotationsVisibility = Me.AnnotationsVisible
                    Me.AnnotationsVisible = False
                Else
                    ' When the image fits there is nothing to pan, so the middle button shows the
                    ' magnifier instead. The visibility is kept too, for MouseUp to restore when
                    ' the magnifier was refused.
                    Me.currentAnnotationsVisibility = Me.AnnotationsVisible
                    Me.MagnifierVisible = True
                End If

            Case Windows.Forms.MouseButtons.Left

                ' If we are in the annotation creation state, add an annotation point
                If Me._creatingAnnotation Then
                    Me.AddAnnotationCreationPoint(ptMouse, False)
                    Exit Sub
                End If

                ' With no modifier held, pressing on the selected annotation starts a drag. When
                ' one of its points is selected, the press must be on that point. Pressing inside
                ' the selected container also starts a drag. lastMousePos is recorded here and
                ' MouseMove does the moving. Other presses fall through to selection below.
                Dim moving As Boolean = False

                ' If mouse is in a visible annotation...
                Dim oAnn As Annotation = GetAnnotation(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset), True)
                If Not oAnn Is Nothing Then
                    If Control.ModifierKeys = Keys.None Then

                        ' If this is the same annotation then proceed with moving
                        If oAnn.Equals(SelectedItem) Then
                            If oAnn.SelectedPointIndex <> -1 Then
                                If oAnn.IsPointVisible(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset)) = oAnn.SelectedPointIndex Then
                                    moving = True
                                    lastMousePos.X = e.X
                                    lastMousePos.Y = e.Y
                                    Cursor = cursorMove
                                End If
                            Else
                                moving = True
                                lastMousePos.X = e.X
                                lastMousePos.Y = e.Y
                                Cursor = cursorMove
                            End If

                        ElseIf oAnn.AnnotationContainer.Equals(SelectedItem) Then
                            moving = True
                            lastMousePos.X = e.X
                            lastMousePos.Y = e.Y
                            Cursor = cursorMove
                        End If

                    End If

                    If moving Then Exit Sub

                    ' Selection by modifier. Ctrl picks the container. Shift picks one point, and
                    ' a miss clears the selection. Any other combination picks the annotation.
                    ' Each case also records lastMousePos, so a drag can continue from the same
                    ' press.
                    Select Case Control.ModifierKeys
                        Case Keys.Control
                            SelectedItem = oAnn.AnnotationContainer
                            Cursor = cursorMove
                            lastMousePos.X = e.X
                            lastMousePos.Y = e.Y

                        Case Keys.Shift
                            Dim index As Integer = oAnn.IsPointVisible(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset))
                            If index > -1 Then
                                SelectedItem = oAnn
                                oAnn.SelectedPointIndex = index
                                lastMousePos.X = e.X
                                lastMousePos.Y = e.Y
                                Cursor = cursorMove
                            Else
                                SelectedItem = Nothing
                            End If

                        Case Else
                            SelectedItem = oAnn
                            lastMousePos.X = e.X
                            lastMousePos.Y = e.Y
                            Cursor = cursorMove
                    End Select
                Else
                    ' A left click away from every visible annotation clears the selection.
                    SelectedItem = Nothing
                End If

            Case Windows.Forms.MouseButtons.Right
                ' single right mouseclick
                ' show popupmenu
                If _enableContextMenus = True Then
                    If _creatingAnnotation Then
                        Me.creatingAnnotationMenu.Show(Me, ptMouse)
                        Exit Sub
                    End If

                    Dim a As Annotation = Me.GetAnnotation(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset))
                    If Not a Is Nothing Then
                        If a.Equals(Me.SelectedItem) Then
                            If Control.ModifierKeys = Keys.Control Then
                                Me.SelectedItem = a.AnnotationContainer
                                Me.annotationContainerMenu.Show(Me, ptMouse)
                            Else
                                Me.annotationMenu.Show(Me, ptMouse)
                            End If
                        Else
                            If a.AnnotationContainer.Equals(Me.SelectedItem) Then
                                Me.annotationContainerMenu.Show(Me, ptMouse)
                            Else
                                If Control.ModifierKeys = Keys.Control Then
                                    Me.SelectedItem = a.AnnotationContainer
                                    Me.annotationContainerMenu.Show(Me, ptMouse)
                                Else
                                    Me.SelectedItem = a
                                    Me.annotationMenu.Show(Me, ptMouse)
                                End If
                            End If
                        End If

                    Else
                        Me.imageMenu.Show(Me, ptMouse)
                    End If

                End If

        End Select
    End Sub

    Private Sub AnnotatedImage_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If _bitmap Is Nothing Then Exit Sub
        ' Focus is taken on each move, so keyboard shortcuts and the mouse wheel reach this
        ' control without a click.
        If Not Focused Then Focus()


        Dim ptMouse As New Point(e.X, e.Y)
        Dim displayOffsetTopLeft As Point

        Select Case e.Button

            Case Windows.Forms.MouseButtons.Middle
                ' Bereken en set de huidige offset
                If DisplayImageBiggerThanCanvas() Then
                    displayOffsetTopLeft = Me.DisplayOffset
                    ' The pointer's movement since the last event, divided by zoom, is added to
                    ' the offset in image pixels, and the DisplayOffset setter clamps the result.
                    ' Example at zoom 0.5: dragging 10 screen pixels to the left (lastMousePos.X -
                    ' e.X = 10) moves the offset 20 image pixels to the right.
                    Me.DisplayOffset = New Point(CType(Math.Round(displayOffsetTopLeft.X + (lastMousePos.X - e.X) / _displayZoom), Integer), _
                                                 CType(Math.Round(displayOffsetTopLeft.Y + (lastMousePos.Y - e.Y) / _displayZoom), Integer))
                    lastMousePos.X = e.X
                    lastMousePos.Y = e.Y
                Else
                    ' When the image fits, moving with the middle button redraws the magnifier at
                    ' the pointer, so it follows the mouse.
                    MagnifierVisible = True
                End If

            Case Windows.Forms.MouseButtons.Left

                ' If we are creating a new annotation, keep track of the new annotationspoint
                If Me._creatingAnnotation Then
                    ' During creation a left drag draws freehand: each move previews the segment
                    ' and then adds a point. AddAnnotationCreationPoint drops a point equal to the
                    ' previous one.
                    Me.DrawInteractiveCreationErasableLines(ptMouse)
                    Me.AddAnnotationCreationPoint(ptMouse, False)
                    Exit Sub
                End If

                ' Otherwise, move what is selected
                Dim delta As New PointF
                If Control.ModifierKeys = Keys.None Then
                    ' Dragging works only without modifiers. delta is in image pixels: screen
                    ' movement divided by zoom, so at zoom 2 a move of 6 screen pixels shifts the
                    ' item by 3. A selected point moves alone; otherwise the whole annotation or
                    ' container moves. A selected mask does not move. lastMousePos advances only
                    ' when something moved.
                    delta.X = (e.X - lastMousePos.X) / _displayZoom
                    delta.Y = (e.Y - lastMousePos.Y) / _displayZoom
                    If TypeOf Me.SelectedItem Is Annotation Then
                        If Math.Abs(delta.X) > 0 Or Math.Abs(delta.Y) > 0 Then
                            Dim oAnn As Annotation
                            oAnn = DirectCast(Me.SelectedItem, Annotation)
                            If oAnn.SelectedPointIndex <> -1 Then
                                oAnn.Points.Move(oAnn.SelectedPointIndex, delta.X, delta.Y)
                            Else
                                oAnn.Points.Move(delta.X, delta.Y)
                            End If
                            lastMousePos.X = e.X
                            lastMousePos.Y = e.Y
                        End If
                    ElseIf TypeOf Me.SelectedItem Is AnnotationContainer Then
                        If Math.Abs(delta.X) > 0 Or Math.Abs(delta.Y) > 0 Then
                            Dim objAnnContainer As AnnotationContainer
                            objAnnContainer = DirectCast(Me.SelectedItem, AnnotationContainer)
                            objAnnContainer.Move(delta.X, delta.Y)
                            lastMousePos.X = e.X
                            lastMousePos.Y = e.Y
                        End If
                    End If
                End If

            Case MouseButtons.None
                ' If we are creating a new annotation, draw the leasterasing lines.
                If Me._creatingAnnotation Then
                    Me.DrawInteractiveCreationErasableLines(ptMouse)
                    Exit Sub
                End If

                ' Hover feedback mirrors MouseDown. The move cursor shows where a press would
                ' start a drag, and otherwise the cursor shows what a press with the current
                ' modifiers would select. With Shift away from any point the cursor stays as it
                ' was.
                Dim oAnn As Annotation = GetAnnotation(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset), True)
                If Not oAnn Is Nothing Then
                    Dim moving As Boolean = False
                    If oAnn.Equals(SelectedItem) And Control.ModifierKeys = Keys.None Then
                        If oAnn.SelectedPointIndex <> -1 Then
                            If oAnn.IsPointVisible(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset)) = oAnn.SelectedPointIndex Then
                                moving = True
                                lastMousePos.X = e.X
                                lastMousePos.Y = e.Y
                                Cursor = cursorMove
                            End If
                        Else
                            moving = True
                            lastMousePos.X = e.X
                            lastMousePos.Y = e.Y
                            Cursor = cursorMove
                        End If
                    ElseIf oAnn.AnnotationContainer.Equals(SelectedItem) Then
                        moving = True
                        lastMousePos.X = e.X
                        lastMousePos.Y = e.Y
                        Cursor = cursorMove
                    End If

                    If moving Then Exit Sub

                    Select Case (Control.ModifierKeys)
                        Case Keys.Control
                            Cursor = cursorSelectAnnotationContainer
                        Case Keys.Shift
                            If oAnn.IsPointVisible(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset)) > -1 Then
                                Cursor = cursorSelectAnnotationPoint
                            End If
                        Case Else
                            Cursor = cursorSelectAnnotation
                    End Select
                Else
                    Cursor = cursorCross
                End If

        End Select

    End Sub

    Private Sub AnnotatedImage_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        'Properties of selected annotation
        If _creatingAnnotation = False Then
            If _enablePropertyDialogs Then
                Dim ptMouse As Point = Me.PointToClient(System.Windows.Forms.Control.MousePosition)
                Dim oAnn As Annotation = GetAnnotation(ClientToImageCoordinates(ptMouse, _displayZoom, _displayOffset))
                If Not oAnn Is Nothing Then
                    If System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control Then
                        Me.SetAnnotationContainerProperties(oAnn.AnnotationContainer)
                    Else
                        Me.SetAnnotationProperties(oAnn)
                    End If
                End If
            End If
        Else
            Dim redo As Boolean = False
            If Control.ModifierKeys = Keys.Shift Then redo = True
            If Me.CanOrMustEndInteractiveAnnotationCreation(True) Then
                Me.EndInteractiveAnnotationCreation(redo)
            End If
        End If
    End Sub

    Private Sub AnnotatedImage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If Me._bitmap Is Nothing Then Exit Sub

        Select Case (e.Button)

            Case Windows.Forms.MouseButtons.Left
                ' A left release repaints, which commits the look of a drag and wipes XOR
                ' previews, except during creation.
                If Not Me.CreatingAnnotation Then Me.Draw()

            Case Windows.Forms.MouseButtons.Right
                Me.Cursor = Cursors.Default

            Case MouseButtons.Middle
                ' If the magnifier is showing it is hidden. Otherwise the annotation visibility
                ' saved at the press is restored, which also covers a magnifier refused at zoom 1
                ' or more.
                If MagnifierVisible Then
                    MagnifierVisible = False
                Else
                    AnnotationsVisible = currentAnnotationsVisibility
                End If

        End Select

    End Sub

    Private Sub AnnotatedImage_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        ' A positive delta (wheel turned away from the user) zooms out by 1.25, and a negative one
        ' zooms in. Each event gives exactly one step, whatever the size of the delta.
        If e.Delta > 0 Then
            Me.DisplayZoom /= 1.25!
        Else
            Me.DisplayZoom *= 1.25!
        End If
    End Sub

#End Region

#Region "Change events (bypass the Updating property)"

    Private Sub Masks_Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _masks.Changed
        If Updating Then Exit Sub
        ' While Updating is set, mask changes are neither passed on nor drawn. Only deletions call
        ' CheckSelectedItem, so a removed mask does not stay selected. Mask changes do not touch
        ' the saved flags.
        If e.Type = CollectionChangedEventArgs.EventType.ItemDeleted Or e.Type = CollectionChangedEventArgs.EventType.ItemsDeleted Then CheckSelectedItem()
        RaiseEvent MaskCollectionChanged(sender, e)
        Draw()
    End Sub

    Private Sub AnnotationPointCollection_ChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotationContainers.AnnotationPointCollectionChanged
        ' Point changes mark annotations unsaved even during an update batch. sender is cast to
        ' Annotation, so the point collection must report its owning annotation as sender.
        Me._annotationsSaved = False
        If Updating Then Exit Sub
        RaiseEvent AnnotationPointCollectionChanged(sender, e)
        Dim objAnn As Annotation = DirectCast(sender, Annotation)
        Draw()
    End Sub

    Private Sub AnnotationCollection_ChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotationContainers.AnnotationCollectionChanged
        Me._annotationsSaved = False
        If Updating Then Exit Sub
        ' Deleting annotations can remove the selected one, so the selection is checked before
        ' listeners hear of the change.
        If e.Type = CollectionChangedEventArgs.EventType.ItemDeleted Or e.Type = CollectionChangedEventArgs.EventType.ItemsDeleted Then CheckSelectedItem()
        RaiseEvent AnnotationCollectionChanged(sender, e)
        Draw()
        Me._annotationsSaved = False
    End Sub

    Private Sub AnnotationContainerCollection_ChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _annotationContainers.Changed
        Me._annotationsSaved = False
        If Updating Then Exit Sub
        ' Removing containers can take the selected container or annotation with them. The
        ' selection is rechecked first, so listeners never see a deleted object still selected.
        If e.Type = CollectionChangedEventArgs.EventType.ItemDeleted Or e.Type = CollectionChangedEventArgs.EventType.ItemsDeleted Then CheckSelectedItem()
        RaiseEvent AnnotationContainerCollectionChanged(sender, e)
        Draw()
    End Sub

    Private Sub AnnotationContainer_ChangedEvent(ByVal sender As Object) Handles _annotationContainers.AnnotationContainerChanged
        Me._annotationsSaved = False
        If Updating Then Exit Sub
        RaiseEvent AnnotationContainerChanged(sender)
        Draw()
    End Sub

    Private Sub Annotation_ChangedEvent(ByVal sender As Object) Handles _annotationContainers.AnnotationChanged
        Me._annotationsSaved = False
        If Updating Then Exit Sub
        RaiseEvent AnnotationChanged(sender)
        Dim oAnn As Annotation = DirectCast(sender, Annotation)
        ' Only the annotation's bounding box, converted to client coordinates, is invalidated
        ' instead of the whole control. This Draw overload also does nothing while Updating is
        ' set.
        Draw(ImageToClientCoordinates(oAnn.GetBoundingBox, _displayZoom, _displayOffset))
    End Sub

    'in case of pixeldata only
    Public Sub RaiseBitmapDataChangedEvent()
        ' Meant for edits made directly to the bitmap's pixels. The bitmap is marked unsaved at
        ' once. Outside an update batch, the optimized copy is rebuilt, since it would otherwise
        ' still show the old pixels, and then listeners are told and the control repaints.
        Me._bitmapSaved = False
        If Updating Then Exit Sub
        CreateOptimizedBitmap()
        RaiseEvent BitmapDataChanged(Me)
        Draw()
    End Sub

#End Region

#Region "Drawing: Transformations"

    Public Function GetDisplayTransformMatrix() As Drawing2D.Matrix
        Return GetDisplayTransformMatrix(_displayZoom, _displayOffset)
    End Function

    ''' <summary>
    ''' Image-to-client transform. Scale is prepended after Translate, so a point is scaled first
    ''' and then shifted: p maps to zoom*p - zoom*offset = zoom*(p - offset). Example: at zoom 2 and
    ''' offset (10, 5), image point (15, 5) lands at client (10, 0).
    ''' </summary>
    Public Shared Function GetDisplayTransformMatrix(ByVal sZoom As Single, ByVal ptOffset As Point) As Drawing2D.Matrix
        Dim oMatrix As New Drawing2D.Matrix
        oMatrix.Translate(-sZoom * ptOffset.X, -sZoom * ptOffset.Y)
        oMatrix.Scale(sZoom, sZoom)
        Return oMatrix
    End Function

#End Region

#Region "Drawing and Context Menus"

    Const SCREEN_DPI As Integer = 96

    Private cursorSelectAnnotation, cursorSelectAnnotationContainer, cursorSelectAnnotationPoint, cursorDraw, cursorCross, cursorMove As Cursor

    Public Sub ShowAnnotationsManager(ByVal bShow As Boolean)
        ' Owner is the form that hosts this control, so the manager window stays above that form.
        ' FindForm gives Nothing before the control is placed on a form.
        Me.annotationsManager.Visible = bShow
        Me.annotationsManager.Owner = Me.FindForm()
    End Sub

    ' Stuff for interactively drawing annotations
    Dim lastMousePos As Point

    ''' <summary>
    ''' Appends after the built-in items, so the indexes the built-in click handlers check stay
    ''' valid. The new item calls f with the clicked MenuItem as sender.
    ''' </summary>
    Public Sub AddContextMenuItem(ByVal strCaption As String, ByVal iMenu As ContextMenus, ByVal f As EventHandler)
        Select Case iMenu
            Case ContextMenus.Annotation
                annotationMenu.MenuItems.Add(strCaption, f)
            Case ContextMenus.AnnotationContainer
                annotationContainerMenu.MenuItems.Add(strCaption, f)
            Case ContextMenus.AnnotationNew
                creatingAnnotationMenu.MenuItems.Add(strCaption, f)
            Case ContextMenus.Mask
                MaskMenu.MenuItems.Add(strCaption, f)
            Case ContextMenus.Masks
                MasksMenu.MenuItems.Add(strCaption, f)
        End Select
    End Sub

    ''' <summary>
    ''' Removes everything added through AddContextMenuItem by clearing each menu and rebuilding the
    ''' built-in items. The menu objects themselves are reused.
    ''' </summary>
    Public Sub ResetContextMenuItems()
        annotationMenu.MenuItems.Clear()
        creatingAnnotationMenu.MenuItems.Clear()
        imageMenu.MenuItems.Clear()
        annotationContainerMenu.MenuItems.Clear()
        MaskMenu.MenuItems.Clear()
        MasksMenu.MenuItems.Clear()
        CreateContextMenus()
    End Sub

    Private Sub CreateContextMenus()

        ' Item order is part of the logic: each click handler dispatches on MenuItem.Index, and
        ' "-" separators take up indexes too. In the annotation menu the separator is index 3, so
        ' "Copy to clipboard" is 4 and "Convert to mask" is 5. Adding or reordering items here
        ' means changing the matching Select Case.
        If creatingAnnotationMenu Is Nothing Then creatingAnnotationMenu = New ContextMenu
        creatingAnnotationMenu.MenuItems.Add("Done (Enter)", New System.EventHandler(AddressOf AnnotationCreationMenu_Click))
        creatingAnnotationMenu.MenuItems.Add("Done and redo (Shift-Enter)", New System.EventHandler(AddressOf AnnotationCreationMenu_Click))
        creatingAnnotationMenu.MenuItems.Add("Cancel (Esc)", New System.EventHandler(AddressOf AnnotationCreationMenu_Click))
        creatingAnnotationMenu.MenuItems.Add("Undo (Ctrl-z)", New System.EventHandler(AddressOf AnnotationCreationMenu_Click))

        If annotationMenu Is Nothing Then annotationMenu = New ContextMenu
        annotationMenu.MenuItems.Add("Properties", New System.EventHandler(AddressOf AnnotationMenu_Click))
        annotationMenu.MenuItems.Add("Delete", New System.EventHandler(AddressOf AnnotationMenu_Click))
        annotationMenu.MenuItems.Add("Delete container", New System.EventHandler(AddressOf AnnotationMenu_Click))
        annotationMenu.MenuItems.Add("-")
        annotationMenu.MenuItems.Add("Copy to clipboard", New System.EventHandler(AddressOf AnnotationMenu_Click))
        annotationMenu.MenuItems.Add("Convert to mask", New System.EventHandler(AddressOf AnnotationMenu_Click))

        If annotationContainerMenu Is Nothing Then annotationContainerMenu = New ContextMenu
        annotationContainerMenu.MenuItems.Add("Properties", New System.EventHandler(AddressOf AnnotationContainerMenu_Click))
        annotationContainerMenu.MenuItems.Add("New annotation", New System.EventHandler(AddressOf AnnotationContainerMenu_Click))
        annotationContainerMenu.MenuItems.Add("Delete", New System.EventHandler(AddressOf AnnotationContainerMenu_Click))
        annotationContainerMenu.MenuItems.Add("-")
        annotationContainerMenu.MenuItems.Add("Convert to mask", New System.EventHandler(AddressOf AnnotationContainerMenu_Click))

        If imageMenu Is Nothing Then imageMenu = New ContextMenu
        imageMenu.MenuItems.Add("New annotation container", New System.EventHandler(AddressOf imageMenu_Click))
        imageMenu.MenuItems.Add("New annotation in default container", New System.EventHandler(AddressOf imageMenu_Click))
        imageMenu.MenuItems.Add("Delete all containers", New System.EventHandler(AddressOf imageMenu_Click))

        If MaskMenu Is Nothing Then MaskMenu = New ContextMenu
        MaskMenu.MenuItems.Add("Delete", New System.EventHandler(AddressOf MaskMenu_Click))
        MaskMenu.MenuItems.Add("-")
        MaskMenu.MenuItems.Add("Convert to annotation", New System.EventHandler(AddressOf MaskMenu_Click))

        If MasksMenu Is Nothing Then MasksMenu = New ContextMenu
        MasksMenu.MenuItems.Add("Delete all masks", New System.EventHandler(AddressOf MasksMenu_Click))
    End Sub

    ' Masks menu
    Friend MaskMenu, MasksMenu As ContextMenu
    Private Sub MaskMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As MenuItem = DirectCast(sender, MenuItem)
        ' The selection is cast to Mask, so this menu must be shown only while a mask is selected.
        Dim m As Mask = DirectCast(_selectedItem, Mask)

        Select Case oItem.Index
            Case 0 ' Delete
                Me.ConfirmDeleteMask(Nothing, m)
            Case 2 ' Convert to annotation
                Me.Updating = True
                ' The image width over the mask width is passed along with the mask bitmap. For
                ' example, a 500-wide mask over a 2000-wide image gives 4. The container gets the
                ' mask's key, and the Updating pair makes the add and the remove repaint once.
                Dim maskScale As Single = CSng(Me.Bitmap.Width / m.Bitmap.Width)
                Dim key As String = Me.Masks.Key(m)
                Me.AnnotationContainers.Add(m.Bitmap, maskScale, key)
                Me.Masks.Remove(key)
                Me.Updating = False
        End Select
    End Sub

    Private Sub MasksMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As MenuItem = DirectCast(sender, MenuItem)

        Select Case oItem.Index
            Case 0 ' Delete all masks
                ' Clearing raises the collection's change event with a deletion type, which clears
                ' a selected mask through CheckSelectedItem.
                Me.Masks.Clear()
        End Select
    End Sub

    ' Annotation Menu
    Friend annotationMenu As ContextMenu
    Private Sub AnnotationMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As MenuItem = DirectCast(sender, MenuItem)
        ' Case values are item indexes; index 3 is the separator. The selection must be an
        ' Annotation for the cast to succeed.
        Dim a As Annotation = DirectCast(_selectedItem, Annotation)

        Select Case oItem.Index
            Case 0 ' properties
                Me.SetAnnotationProperties(a)
            Case 1 ' Delete annotation
                Me.ConfirmDeleteAnnotation(Nothing, a)
            Case 2 ' Delete container
                Me.ConfirmDeleteAnnotationContainer(Nothing, a.AnnotationContainer)
            Case 4 ' Copy to clipboard
                ' The text comes from the annotation's ToString with commas passed as both
                ' separators. A message box confirms the copy.
                Dim coordinatesText As String = a.ToString(",", ",")
                Clipboard.SetDataObject(coordinatesText)
                MessageBox.Show("The list of coordinates has been placed on the clipboard")
            Case 5 ' Convert to mask
                Me.Updating = True
                ' The mask is created at full image size under the annotation's key, and then the
                ' annotation leaves its container. The Updating pair makes both steps repaint
                ' once.
                Me.Masks.Add(a, Me.Bitmap.Width, Me.Bitmap.Height, a.Key)
                a.AnnotationContainer.Annotations.Remove(a)
                Me.Updating = False
        End Select
    End Sub

    ' Annotation Container Menu
    Friend annotationContainerMenu As ContextMenu
    Private Sub AnnotationContainerMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As MenuItem = DirectCast(sender, MenuItem)
        ' Same index scheme as the annotation menu. Index 1 opens the new-annotation dialog for
        ' this container and then enters creation. Index 4 turns the whole container into one
        ' full-size mask with the container's key and removes the container.
        Dim a As AnnotationContainer = DirectCast(_selectedItem, AnnotationContainer)

        Select Case oItem.Index
            Case 0 ' properties
                Me.SetAnnotationContainerProperties(a)
            Case 1 ' annotation to container
                Me.CreateNewAnnotation(a)
            Case 2 ' remove container
                Me.ConfirmDeleteAnnotationContainer(Nothing, a)
            Case 4 ' Convert to mask
                Me.Updating = True
                Me.Masks.Add(a, Me.Bitmap.Width, Me.Bitmap.Height, a.Key)
                Me.AnnotationContainers.Remove(a)
                Me.Updating = False
        End Select
    End Sub

    ' Image Menu
    Friend imageMenu As ContextMenu
    Private Sub imageMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As MenuItem = DirectCast(sender, MenuItem)

        ' Index 0 opens the new-container dialog. Index 1 draws a new annotation in the container
        ' keyed "Default". Index 2 asks before clearing all containers.
        Select Case oItem.Index

            Case 0
                Me.CreateNewAnnotationContainer()

            Case 1
                Me.CreateNewAnnotationInDefaultContainer()

            Case 2
                Me.ConfirmDeleteAllAnnotationContainers(Nothing)

        End Select
    End Sub

    ' Interactive annotation creation menu
    Friend creatingAnnotationMenu As ContextMenu 'deze is voor tijdens creatie
    Private Sub AnnotationCreationMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As MenuItem = DirectCast(sender, MenuItem)

        ' Same actions as Enter, Shift+Enter, Esc and Ctrl+Z in KeyDown, chosen by item index.
        ' Done needs the point limit, if any, to be met.
        Select Case oItem.Index

            Case 0
                If Me.CanOrMustEndInteractiveAnnotationCreation(True) Then
                    Me.EndInteractiveAnnotationCreation()
                End If

            Case 1
                If Me.CanOrMustEndInteractiveAnnotationCreation(True) Then
                    Me.EndInteractiveAnnotationCreation(True)
                End If

            Case 2
                Me.CancelInteractiveAnnotationCreation()

            Case 3
                Me.RemoveLastAnnotationCreationPoint()

        End Select
    End Sub

    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        ' Paints only the invalidated clip rectangle at the current zoom and offset. Dirty is then
        ' cleared, because the repaint has covered any reversible XOR lines.
        Me.Draw(pe.Graphics, pe.ClipRectangle, _displayZoom, _displayOffset)
        Me.Dirty = False
    End Sub

    Public Function GetRenderedImage() As Bitmap
        ' Renders the whole image at zoom 1 and offset 0 into a new 24-bit bitmap of image size,
        ' with masks and annotations included when they are visible. The caller owns the result.
        ' During creation the shared Draw call also redraws the on-screen XOR preview.
        Dim renderedImage As New Bitmap(Me.Bitmap.Width, Me.Bitmap.Height, Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(renderedImage)
        Me.Draw(g, New Rectangle(0, 0, Me.Bitmap.Width, Me.Bitmap.Height), 1, New Point(0, 0))
        g.Dispose()
        Return renderedImage
    End Function

    Private Overloads Sub Draw(ByVal clipRect As Rectangle)
        Draw(False, clipRect)
    End Sub

    Private Overloads Sub Draw(ByVal bForce As Boolean, ByVal clipRect As Rectangle)
        ' Invalidates only part of the control. bForce paints even during an update batch.
        If Not _updating Or bForce Then
            Me.Dirty = True
            Invalidate(clipRect)
        End If
    End Sub

    Public Delegate Sub DrawDelegate(ByVal bForce As Boolean)

    Public Overloads Sub Draw(ByVal bForce As Boolean)
        ' Calls from other threads go to the UI thread through Invoke. Invalidate only queues a
        ' paint, so the wait cursor set around it is removed again before any painting happens.
        If InvokeRequired Then
            Dim d As New DrawDelegate(AddressOf Draw)
            Invoke(d, bForce)
        Else
            If Not _updating Or bForce Then
                Dim oldCursor As Cursor = Me.Cursor
                Me.Cursor = Cursors.WaitCursor
                Me.Dirty = True
                Invalidate()
                Me.Cursor = oldCursor
            End If
        End If
    End Sub

    Public Overloads Sub Draw()
        Me.Draw(False)
    End Sub

    Private Overloads Sub Draw(ByVal g As Graphics, ByVal clipRect As Rectangle, ByVal sZoom As Single, ByVal ptOffset As Point)

        If Not _bitmap Is Nothing Then
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            Dim ClipRectF As New RectangleF(clipRect.X, clipRect.Y, clipRect.Width, clipRect.Height)
            ' Maps the client clip rectangle to image pixels: source = offset + client / zoom.
            ' Example: at zoom 0.5 and offset (100, 0), a clip at x 40 and width 200 reads image x
            ' 180 and width 400.
            Dim SourceRectF As New RectangleF(ptOffset.X + clipRect.X / sZoom, ptOffset.Y + clipRect.Y / sZoom, clipRect.Width / sZoom, clipRect.Height / sZoom)
            If _optimizeBitmapDisplay Then
                g.DrawImage(_optimizedBitmap, ClipRectF, SourceRectF, GraphicsUnit.Pixel)
            Else
                g.DrawImage(_bitmap, ClipRectF, SourceRectF, GraphicsUnit.Pixel)
            End If

            'Draw masks
            If _masksVisible Then
                ' With nearest-neighbour, scaled mask pixels keep their exact palette colours
                ' instead of being blended into new ones.
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                Dim enu As MaskCollection.MaskCollectionEnumerator = _masks.GetEnumerator
                While enu.MoveNext
                    Dim currentMask As Mask = CType(enu.Current, Mask)
                    ' A mask may have another resolution than the image, so the source rectangle
                    ' is scaled by mask width over image width. For example, a 1000-wide mask over
                    ' a 2000-wide image reads coordinates at half size.
                    Dim maskScale As Double = currentMask.Bitmap.Width / _bitmap.Width
                    Dim imageRect As New Rectangle(CInt(SourceRectF.X * maskScale), CInt(SourceRectF.Y * maskScale), CInt(SourceRectF.Width * maskScale), CInt(SourceRectF.Height * maskScale))
                    ' Drawn through a 32-bit ARGB view of the mask, since libgdiplus ignores the
                    ' palette's alpha when it draws an indexed bitmap.
                    Dim argbData As Imaging.BitmapData = currentMask.Bitmap.LockBits(New Rectangle(0, 0, currentMask.Bitmap.Width, currentMask.Bitmap.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
                    ' This Bitmap wraps the locked buffer through its Scan0 pointer and copies
                    ' nothing. It is therefore disposed before UnlockBits releases that memory.
                    Dim argbMask As New Bitmap(argbData.Width, argbData.Height, argbData.Stride, Imaging.PixelFormat.Format32bppArgb, argbData.Scan0)
                    g.DrawImage(argbMask, clipRect, imageRect, GraphicsUnit.Pixel)
                    argbMask.Dispose()
                    currentMask.Bitmap.UnlockBits(argbData)
                End While
            End If

        End If

        'Draw Annotations
        If _annotationsVisible Then
            ' The graphics transform mirrors GetDisplayTransformMatrix, so containers draw in
            ' image coordinates. The zoom is passed along as well. Annotations are drawn even when
            ' no bitmap is set.
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.TranslateTransform(-sZoom * ptOffset.X, -sZoom * ptOffset.Y)
            g.ScaleTransform(sZoom, sZoom)
            Dim displayMatrix As System.Drawing.Drawing2D.Matrix = GetDisplayTransformMatrix(sZoom, ptOffset)
            Dim enu As AnnotationContainerCollection.AnnotationContainerCollectionEnumerator = Me._annotationContainers.GetEnumerator
            Dim objAnnContainer As AnnotationContainer
            While enu.MoveNext
                objAnnContainer = CType(enu.Current, AnnotationContainer)
                objAnnContainer.Draw(g, sZoom)
            End While
        End If

        ' A repaint covers the XOR preview, so it is drawn again after each paint while the
        ' pointer is inside the control.
        If _creatingAnnotation Then
            Dim pt As Point = Me.PointToClient(System.Windows.Forms.Control.MousePosition)
            'Draw new annotation if mouse is in client rectangle
            If Me.ClientRectangle.Contains(pt) Then
                Me.DrawInteractiveCreationErasableLines(pt)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Screen rectangle of the last reversible frame, kept so the next call can XOR it away. Width
    ''' 0 means no frame has been drawn yet.
    ''' </summary>
    Dim _OldErasableRectangle As Rectangle

    Public Sub DrawErasableRectangle(ByVal objRect As Rectangle)
        Dim objColor As New Color
        objColor = Color.Gray

        ' Reversible frames are XOR-drawn on the screen, so drawing the same frame twice removes
        ' it. The old frame is erased only while Dirty is set. The new frame is clipped to the
        ' control's bounds and converted to screen coordinates before it is drawn.
        If Me.Dirty And _OldErasableRectangle.Width > 0 Then
            ControlPaint.DrawReversibleFrame(_OldErasableRectangle, objColor, FrameStyle.Dashed)
        End If

        Dim objBorder As New Rectangle(0, 0, Me.Width, Me.Height)
        objRect.Intersect(objBorder)

        _OldErasableRectangle = Me.RectangleToScreen(objRect)
        ControlPaint.DrawReversibleFrame(_OldErasableRectangle, objColor, FrameStyle.Dashed)

        Me.Dirty = True
    End Sub

    Dim lineStart, lineEnd As Point

    Public Sub DrawErasableLine(ByVal objPt1 As Point, ByVal objPt2 As Point)
        Dim objColor As New Color
        objColor = Color.Gray

        ' Same XOR scheme as the rectangle: the stored screen endpoints are drawn once more to
        ' erase the old line, and then they are replaced.
        If Me.Dirty Then
            ControlPaint.DrawReversibleLine(lineStart, lineEnd, objColor)
        End If

        lineStart = Me.PointToScreen(objPt1)
        lineEnd = Me.PointToScreen(objPt2)

        ControlPaint.DrawReversibleLine(lineStart, lineEnd, objColor)

        Me.Dirty = True
    End Sub

    ' Draw erasable lines as many as you want to
    Dim oldPts(), oldPtsF() As Point

    Public Sub DrawErasableLines(ByVal oPts() As Point)

        Dim objColor As New Color
        objColor = Color.Gray

        ' erase old lines
        Dim i As Integer
        ' Erases the previous polyline by redrawing its segments, then draws the new one. oldPts
        ' is resized to the new point count and holds screen coordinates, so the next call erases
        ' exactly these segments. A single point draws nothing but still replaces the stored list.
        If Me.Dirty And oldPts IsNot Nothing Then
            For i = 0 To oldPts.Length - 2
                ControlPaint.DrawReversibleLine(oldPts(i), oldPts(i + 1), objColor)
            Next
        End If

        ' draw new lines
        ReDim oldPts(oPts.Length - 1)
        For i = 0 To oPts.Length - 2
            oldPts(i) = Me.PointToScreen(oPts(i))
            oldPts(i + 1) = Me.PointToScreen(oPts(i + 1))
            ControlPaint.DrawReversibleLine(oldPts(i), oldPts(i + 1), objColor)
        Next

        Me.Dirty = True
    End Sub

    Public Sub DrawErasableLines(ByVal oPts() As PointF)
        Dim objColor As New Color
        objColor = Color.Gray

        ' erase old lines
        Dim i As Integer
        ' PointF variant of the same scheme. Points are rounded to whole pixels before conversion,
        ' and they are kept in oldPtsF, apart from the integer version's list.
        If Me.Dirty And Not oldPtsF Is Nothing Then
            For i = 0 To oldPtsF.Length - 2
                ControlPaint.DrawReversibleLine(oldPtsF(i), oldPtsF(i + 1), objColor)
            Next
        End If

        ' draw new lines
        ReDim oldPtsF(oPts.Length - 1)
        For i = 0 To oPts.Length - 2
            oldPtsF(i) = Me.PointToScreen(Point.Round(oPts(i)))
            oldPtsF(i + 1) = Me.PointToScreen(Point.Round(oPts(i + 1)))
            ControlPaint.DrawReversibleLine(oldPtsF(i), oldPtsF(i + 1), objColor)
        Next

        Me.Dirty = True
    End Sub

    '------------------------------------------------------------------------

    Private Sub DrawInteractiveCreationErasableLines(ByVal clientPt As Point)
        ' Previews the segment from the last placed point to the pointer. Closing annotations with
        ' two or more points also get the segment back to the first point. Thin strokes (line
        ' width 1, or a pen under 2 pixels at this zoom) are drawn as plain XOR lines. Thicker
        ' ones are widened with the pen and their outline is drawn, so the preview shows the
        ' stroke's real width.
        Me.Cursor = cursorDraw

        If _annotationBeingCreated.Visible And _annotationBeingCreated.LineWidth > 0 And _annotationBeingCreated.Points.Count > 0 Then
            ' The pen is sized in screen pixels: the draw unit returned for this zoom is
            ' multiplied by the zoom.
            Dim vPen As Pen = _annotationBeingCreated.GetBasicLinePen(_annotationBeingCreated.GetDrawUnit(_displayZoom) * _displayZoom, Me.DisplayZoom)

            If _annotationBeingCreated.LineWidth = 1 Or vPen.Width < 2 Then
                If _annotationBeingCreated.CloseOnCreation And _annotationBeingCreated.Points.Count > 1 Then
                    Dim line(2) As Point
                    line(0) = ImageToClientCoordinates(_annotationBeingCreated.Points(_annotationBeingCreated.Points.Count - 1), _displayZoom, _displayOffset)
                    line(1) = clientPt
                    line(2) = ImageToClientCoordinates(_annotationBeingCreated.Points(0), _displayZoom, _displayOffset)
                    Me.DrawErasableLines(line)
                Else
                    Me.DrawErasableLine(ImageToClientCoordinates(_annotationBeingCreated.Points(_annotationBeingCreated.Points.Count - 1), _displayZoom, _displayOffset), clientPt)
                End If

            Else
                Dim line(1) As Point
                line(0) = ImageToClientCoordinates(_annotationBeingCreated.Points(_annotationBeingCreated.Points.Count - 1), _displayZoom, _displayOffset)
                line(1) = clientPt

                If _annotationBeingCreated.CloseOnCreation And _annotationBeingCreated.Points.Count > 1 Then
                    ReDim Preserve line(2)
                    line(2) = ImageToClientCoordinates(_annotationBeingCreated.Points(0), _displayZoom, _displayOffset)
                End If

                ' VB's And binds tighter than Or: the path is drawn with two or more points, or
                ' with one point when the pointer is not on it. A zero-length segment has nothing
                ' to outline.
                If _annotationBeingCreated.Points.Count > 1 Or _annotationBeingCreated.Points.Count = 1 And Not line(0).Equals(line(1)) Then
                    Dim widenedPath As New Drawing2D.GraphicsPath
                    widenedPath.AddLines(line)
                    widenedPath.Widen(vPen)
                    Me.DrawErasableLines(widenedPath.PathPoints)
                    widenedPath.Dispose()
                End If
            End If

            vPen.Dispose()
        End If
    End Sub

#End Region

#Region "Drawing stuff"

    Private Sub CreateOptimizedBitmap()
        ' Redrawing into Format32bppPArgb gives GDI+ a premultiplied copy, which it draws faster
        ' than most formats. The old copy is disposed before it is replaced. Turning the option
        ' off or having no bitmap only drops the reference.
        If _optimizeBitmapDisplay Then
            If _bitmap IsNot Nothing Then
                If _optimizedBitmap IsNot Nothing Then _optimizedBitmap.Dispose()
                _optimizedBitmap = New Bitmap(_bitmap.Width, _bitmap.Height, Drawing.Imaging.PixelFormat.Format32bppPArgb)
                Dim g As Graphics = Graphics.FromImage(_optimizedBitmap)
                g.DrawImage(_bitmap, 0, 0, _bitmap.Width, _bitmap.Height)
                g.Dispose()
            Else
                _optimizedBitmap = Nothing
            End If
        Else
            _optimizedBitmap = Nothing
        End If
    End Sub

#End Region

#Region "I/O"

    Public Sub Load(ByVal filename As String)
        ' New Uri needs an absolute path here. Annotations are read from the same name with the
        ' extension changed to .svg, so scan.tif pairs with scan.svg. LoadBitmap has already
        ' emptied the collections.
        Me.LoadBitmap(New Uri(filename))
        Dim svgFile As String = IO.Path.ChangeExtension(filename, ".svg")
        Me.LoadAnnotations(New Uri(svgFile))
    End Sub

    Public Sub Save()
        ' Writes only what the flags mark as unsaved, to the current URIs. SaveAnnotations skips
        ' the write when no annotations URI is set.
        If Not _bitmapSaved Then SaveBitmap()
        If Not _annotationsSaved Then SaveAnnotations()
    End Sub

    Public Sub Save(ByVal imageUri As Uri, ByVal annotationsUri As Uri)
        ' Writes both, whatever the saved flags say. Only the annotations flag is set here; the
        ' bitmap flag is set only by the parameterless SaveBitmap.
        Me.SaveBitmap(imageUri)
        Me.SaveAnnotations(annotationsUri)
    End Sub

    Private Sub SaveBitmap(ByVal _bitmap As Bitmap, ByVal oUri As Uri)
        ' The parameter shadows the _bitmap field, so the bitmap saved is whatever the caller
        ' passed. A file URI is written in the format SystemUtil returns for the path. Any other
        ' URI is uploaded over HTTP with the session ID, encoded in the RawFormat of Me.Bitmap
        ' even when a mask or rendered image is saved. The response is fetched and closed to
        ' finish the request.
        If oUri.IsFile Then
            Dim strPath As String = oUri.LocalPath
            Dim extension As String = IO.Path.GetExtension(strPath)

            _bitmap.Save(strPath, SystemUtil.GetImageFileType(strPath))
        Else
            Dim uploadRequest As HttpWebRequest = SystemUtil.GetHTTPUploadRequest(oUri, Me.URISessionID)
            Dim writer As IO.Stream = uploadRequest.GetRequestStream()
            Try
                Dim mstream As New MemoryStream
                _bitmap.Save(mstream, Me.Bitmap.RawFormat)
                writer.Write(mstream.ToArray, 0, CInt(mstream.Length))
            Finally
                writer.Close()
            End Try
            uploadRequest.GetResponse().Close()
        End If
    End Sub

    Public Sub SaveBitmap(ByVal oUri As Uri)
        'Save
        SaveBitmap(_bitmap, oUri)

        'Update bitmapurl; a bitmap that was set directly has none
        If _bitmapURI IsNot Nothing AndAlso _bitmapURI.IsFile Then
            ' After a save, a file-based bitmap URI follows the new location, like a save-as. A
            ' remote URI, or none for a bitmap set directly, stays as it is.
            _bitmapURI = oUri
        End If
    End Sub

    Public Sub SaveBitmap()
        Me.SaveBitmap(_bitmapURI)
        ' Marked saved only after SaveBitmap returns, so an exception during the write leaves the
        ' flag false.
        Me._bitmapSaved = True
    End Sub

    Public Sub SaveRenderedBitmap(ByVal oUri As Uri)
        'Save
        Me.SaveBitmap(GetRenderedImage(), oUri)
    End Sub

    Private Function CreateBitmapFromUri(ByVal oURI As Uri) As Bitmap
        Try
            Dim loadedBitmap As Bitmap
            If oURI.IsFile Then
                ' Image.FromFile keeps the file locked until the image is disposed. The bitmap is
                ' therefore copied and the temporary disposed after its resolution is taken over.
                ' Remote images are decoded from the download stream, which gets the session ID.
                ' Any exception yields Nothing, and the callers then skip the assignment.
                Dim temp As System.Drawing.Bitmap = CType(System.Drawing.Image.FromFile(oURI.LocalPath), System.Drawing.Bitmap)
                loadedBitmap = Brirero.ImageProcessing.Image.Copy(temp)
                ' A BMP, or a JPEG without a resolution, has 0 dpi here, which SetResolution refuses.
                If temp.HorizontalResolution > 0 And temp.VerticalResolution > 0 Then loadedBitmap.SetResolution(temp.HorizontalResolution, temp.VerticalResolution)
                temp.Dispose()
            Else
                Dim downloadStream As Stream = SystemUtil.GetHTTPDownloadStream(oURI, URISessionID)
                loadedBitmap = New Bitmap(downloadStream)
            End If
            Return loadedBitmap
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub LoadBitmap(ByVal oURI As Uri)
        ' Masks and containers are cleared before reading, so they stay empty even when the load
        ' fails and the old bitmap remains. On success the Bitmap setter runs first and clears
        ' _bitmapSaved, and then the URI and the saved flag are set.
        Me.Masks.Clear()
        Me.AnnotationContainers.Clear()
        Dim loadedBitmap As Bitmap = Me.CreateBitmapFromUri(oURI)
        If Not loadedBitmap Is Nothing Then
            Me.Bitmap = loadedBitmap
            Me._bitmapURI = oURI
            Me._bitmapSaved = True
        End If
    End Sub


    Public Sub LoadMask(ByVal oURI As Uri, ByVal key As String)
        Dim loadedBitmap As Bitmap = Me.CreateBitmapFromUri(oURI)
        ' As in LoadBitmap, a URI that cannot be read adds nothing.
        If Not loadedBitmap Is Nothing Then Me._masks.Add(New Mask(loadedBitmap), key)
    End Sub

    Public Sub SaveMask(ByVal oURI As Uri, ByVal key As String)
        ' The mask is looked up by key and written with the same file-or-upload logic as the
        ' image. No saved flag changes.
        Me.SaveBitmap(Me._masks(key).Bitmap, oURI)
    End Sub

    Public Sub LoadAnnotations(ByVal oUri As Uri)
        ' Updating wraps the load, so containers arriving one by one are neither passed on nor
        ' painted; the final False repaints once. The change handlers clear _annotationsSaved even
        ' during the batch, which is why the flag is set only after the load.
        Me.Updating = True
        Me.AnnotationContainers.Load(oUri, Me.URISessionID)
        Me._annotationsURI = oUri
        Me._annotationsSaved = True
        Me.Updating = False
    End Sub

    Public Sub SaveAnnotations()
        ' Without an annotations URI nothing is written and the saved flag stays as it was.
        If Me.AnnotationsURI Is Nothing Then Exit Sub
        Me.AnnotationContainers.Save(Me.AnnotationsURI, Me.URISessionID)
        Me._annotationsSaved = True
    End Sub

    Public Sub SaveAnnotations(ByVal oUri As Uri)
        If oUri Is Nothing Then Exit Sub
        Me.AnnotationContainers.Save(oUri, Me.URISessionID)
        Me._annotationsSaved = True
    End Sub

#End Region

#Region "Interactive annotation editing"

    Public Sub StartInteractiveAnnotationCreation(ByVal ann As Annotation)
        ' Refuses a second creation at the same time and an annotation that is not yet in a
        ' container, with an error box in both cases. This only arms creation mode; points arrive
        ' through MouseDown and MouseMove.
        If _creatingAnnotation Then
            MessageBox.Show("You cannot create 2 annotations at the same time!", "Create Annotation", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Dim annCont As AnnotationContainer = ann._annotationContainer
            If annCont Is Nothing Then
                MessageBox.Show("Interactive annotation must be added to AnnotationContainer before calling StartInteractiveAnnotationCreation", "Create Annotation", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                _creatingAnnotation = True
                _annotationBeingCreated = ann
                RaiseEvent AnnotationCreationStarted(ann)
            End If
        End If

    End Sub

    Private Function CanOrMustEndInteractiveAnnotationCreation(ByVal bRequestEnd As Boolean) As Boolean

        ' Decides whether creation ends. With a point limit (MaximumNumberOfPointsOnCreation above
        ' -1), ending needs exactly that many points, and a request that comes up short says how
        ' many remain. Without a limit, only an explicit request ends it. Example with limit 2:
        ' after the first click it returns False, and after the second it returns True, so
        ' creation ends by itself.
        Dim bCanEndRequest As Boolean = False
        If _annotationBeingCreated.MaximumNumberOfPointsOnCreation > -1 Then
            If bRequestEnd = True Then
                If _annotationBeingCreated.MaximumNumberOfPointsOnCreation <> _annotationBeingCreated.Points.Count Then
                    MessageBox.Show("You still have to create " & CStr(_annotationBeingCreated.MaximumNumberOfPointsOnCreation - _annotationBeingCreated.Points.Count) & " point before exitting annotation creation!", "Annotation creation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    bCanEndRequest = True
                End If
            ElseIf _annotationBeingCreated.MaximumNumberOfPointsOnCreation = _annotationBeingCreated.Points.Count Then
                bCanEndRequest = True
            End If
        ElseIf bRequestEnd = True Then
            bCanEndRequest = True
        End If

        Return bCanEndRequest
    End Function

    Public Overloads Sub EndInteractiveAnnotationCreation()
        Me.EndInteractiveAnnotationCreation(False)
    End Sub

    ''' <summary>
    ''' Points are quantized (2 and -1 passed to the point collection) before a closing annotation
    ''' gets a copy of its first point appended. The appended point therefore does not go through
    ''' quantizing.
    ''' </summary>
    Private Overloads Sub EndInteractiveAnnotationCreation(ByVal redo As Boolean)

        'Quantize
        _annotationBeingCreated.Points.Quantize(2, -1)

        'Close if required
        If _annotationBeingCreated.CloseOnCreation And _annotationBeingCreated.Points.Count > 0 Then
            _annotationBeingCreated.Points.Add(_annotationBeingCreated.Points(0))
        End If

        ' Creation state is cleared before AnnotationCreationEnded is raised, so handlers see
        ' CreatingAnnotation as False. _annotationBeingCreated still refers to the finished
        ' annotation, which redo reads.
        _creatingAnnotation = False
        RaiseEvent AnnotationCreationEnded(Me, False)
        Draw()

        ' Redo builds a new annotation from the finished one and adds it to the same container
        ' under a key whose trailing number goes up by one. Then it starts creating that
        ' annotation. "Cell 3" becomes "Cell 4", while "Cell" and "Cell A" become "Cell 1" and
        ' "Cell A 1".
        If redo Then
            Dim newAnn As New Annotation(_annotationBeingCreated)
            Dim base As String = _annotationBeingCreated.Key
            Dim i As Integer = base.LastIndexOf(" ")
            If i > -1 Then
                If IsNumeric(base.Substring(i + 1)) Then
                    base = base.Substring(0, i) & " " & CStr(Integer.Parse(base.Substring(i + 1)) + 1)
                Else
                    base += " 1"
                End If
            Else
                base += " 1"
            End If
            _annotationBeingCreated.AnnotationContainer.Annotations.Add(newAnn, base)
            Me.StartInteractiveAnnotationCreation(newAnn)
        End If
    End Sub

    Public Sub CancelInteractiveAnnotationCreation()
        ' Does nothing outside creation mode. Clearing the points and removing the annotation
        ' happen inside one update batch, and AnnotationCreationEnded then reports canceled as
        ' True.
        If Me._creatingAnnotation Then
            Me.Updating = True
            _annotationBeingCreated.Points.Clear()
            _annotationBeingCreated.AnnotationContainer.Annotations.Remove(_annotationBeingCreated)
            _creatingAnnotation = False
            _annotationBeingCreated = Nothing
            Me.Updating = False
            RaiseEvent AnnotationCreationEnded(Me, True)
        End If
    End Sub

    Private Sub RemoveLastAnnotationCreationPoint()
        ' Undo step. With no points left it does nothing, and creation stays active.
        If _annotationBeingCreated.Points.Count > 0 Then
            _annotationBeingCreated.Points.RemoveAt(_annotationBeingCreated.Points.Count - 1)
        End If
    End Sub

    Private Sub AddAnnotationCreationPoint(ByVal objClientPt As Point, ByVal bRequestEnd As Boolean)
        ' The click is converted to image coordinates at the current zoom and offset. A point
        ' equal to the previous one is dropped, such as a repeated press at the same spot or a
        ' drag event without movement. The callers here pass bRequestEnd as False, so only a
        ' reached point limit ends creation from this method.
        Dim imagePt As PointF = ClientToImageCoordinates(objClientPt, _displayZoom, _displayOffset)

        If _annotationBeingCreated.Points.Count > 0 Then
            'Temporary solution : when the last point is equal to this one, do not add it
            If imagePt.Equals(_annotationBeingCreated.Points(_annotationBeingCreated.Points.Count - 1)) Then
                Exit Sub
            End If
        End If

        _annotationBeingCreated.Points.Add(imagePt)

        If Me.CanOrMustEndInteractiveAnnotationCreation(bRequestEnd) Then
            Me.EndInteractiveAnnotationCreation()
        End If

    End Sub

#End Region

#Region "Magnifier"

    Private Sub DisplayMagnifier(ByVal oPt As Point)
        ' Haal de relevante informatie van de current bitmap, zet rechthoek in, en tevens een lijn
        ' Bovenop de magnifier worden de coordinaten van de image als tooltip neergezet
        Dim g As Graphics
        Dim iLeft, iTop As Integer

        ' Copies a 300×300 region of image pixels around the pointer, at 1:1 scale, into a new
        ' view. Left and top are clamped to the bitmap: pointer x 100 gives max(0, -50) = 0.
        ' Pointer x 950 on a 1000-wide image gives min(700, 800) = 700.
        Dim objImagePt As PointF = ClientToImageCoordinates(oPt, _displayZoom, _displayOffset)

        iLeft = CType(Math.Max(0, objImagePt.X - 150), Integer)
        iLeft = Math.Min(_bitmap.Width - 300, iLeft)
        iTop = CType(Math.Max(0, objImagePt.Y - 150), Integer)
        iTop = Math.Min(iTop, _bitmap.Height - 300)

        ' The view is the panel's background image, so that the panel shows it whenever it
        ' paints, from the magnifier's first showing on.
        Dim view As New Bitmap(300, 300)
        g = Graphics.FromImage(view)
        g.DrawImage(_bitmap, New Rectangle(0, 0, 300, 300), iLeft, iTop, 300, 300, GraphicsUnit.Pixel)
        g.Dispose()
        ' The previous view is disposed before it is replaced, so repeated moves keep one view
        ' bitmap alive.
        If Not Me.ctrlMagnifier.pnlImage.BackgroundImage Is Nothing Then Me.ctrlMagnifier.pnlImage.BackgroundImage.Dispose()
        Me.ctrlMagnifier.pnlImage.BackgroundImage = view

        Cursor = cursorMove
        With Control.MousePosition

            ' Placed 5 pixels right of and below the pointer. When the 300-pixel view would pass
            ' this control's Width or Height, it moves 310 pixels to the other side, provided that
            ' position stays above zero.
            Dim ptLoc As New Point(.X + 5, Control.MousePosition.Y + 5)
            ' De magnifier niet uit beeld laten lopen

            If ptLoc.X + 300 > Width And ptLoc.X - 310 > 0 Then ptLoc.X = ptLoc.X - 310
            If ptLoc.Y + 300 > Height And ptLoc.Y - 310 > 0 Then ptLoc.Y = ptLoc.Y - 310

            If Me.ctrlMagnifier.Visible = False Then
                Me.ctrlMagnifier.Location = ptLoc
                Me.ctrlMagnifier.Show()
            Else
                ' When the magnifier is already visible, this control repaints at once before the
                ' magnifier moves.
                Me.Refresh()
                Me.ctrlMagnifier.Location = ptLoc
            End If
        End With
    End Sub

#End Region

#Region "Dialogs"

    Public Sub SetAnnotationProperties(ByVal oAnn As Annotation)
        ' The dialog is filled from the annotation and writes back only on OK; cancel leaves the
        ' annotation unchanged.
        Dim frm As New AnnotationProperties
        frm.SetDialogProperties(oAnn)
        If frm.ShowDialog() = DialogResult.OK Then
            frm.SetAnnotationProperties(oAnn)
            Me.Draw()
        End If
    End Sub

    Public Sub SetAnnotationContainerProperties(ByVal oAnn As AnnotationContainer)
        Dim frm As New AnnotationContainerProperties
        frm.SetDialogProperties(oAnn)
        If (frm.ShowDialog() = DialogResult.OK) Then
            frm.SetAnnotationProperties(oAnn)
            Me.Draw()
        End If
    End Sub

    Public Sub CreateNewAnnotationContainer()

        ' On OK the dialog's settings are applied with the whole container collection as the
        ' target, and the control repaints.
        Dim frm As New AnnotationContainerProperties
        frm.SetDialogNewProperties()
        If frm.ShowDialog() = DialogResult.OK Then
            frm.SetAnnotationProperties(_annotationContainers)
            Me.Draw()
        End If

    End Sub

    Public Sub CreateNewAnnotation(ByVal oAnnContainer As AnnotationContainer)
        Dim frm As New AnnotationProperties
        ' On OK, SetAnnotationProperties returns the annotation it made for the container, and
        ' that annotation enters interactive creation.
        frm.SetDialogNewProperties(oAnnContainer)
        If frm.ShowDialog() = DialogResult.OK Then
            Me.StartInteractiveAnnotationCreation(frm.SetAnnotationProperties(oAnnContainer))
            Me.Draw()
        End If
    End Sub

    ' Creates a new annotation in default container.
    Friend Sub CreateNewAnnotationInDefaultContainer()
        ' Reuses the container keyed "Default", or creates it in translucent red (alpha 64 of
        ' 255). Either way the new-annotation dialog opens next. A newly created container stays
        ' even if that dialog is cancelled.
        Dim ann As AnnotationContainer
        If Me._annotationContainers.KeyExists("Default") Then
            ann = Me._annotationContainers.Item("Default")
        Else
            ann = New AnnotationContainer
            ann.Color = Color.FromArgb(64, Color.Red)
            _annotationContainers.Add(ann, "Default")
        End If
        Me.CreateNewAnnotation(ann)
    End Sub

    Public Sub ConfirmDeleteAnnotationObject(ByVal oForm As System.Windows.Forms.Form, ByVal oAnnObj As Object)
        ' Objects of other types, masks and Nothing included, are ignored.
        If TypeOf (oAnnObj) Is Annotation Then
            ConfirmDeleteAnnotation(oForm, DirectCast(oAnnObj, Annotation))
        ElseIf TypeOf (oAnnObj) Is AnnotationContainer Then
            ConfirmDeleteAnnotationContainer(oForm, DirectCast(oAnnObj, AnnotationContainer))
        End If
    End Sub

    Public Sub ConfirmDeleteAnnotation(ByVal oForm As Form, ByVal oAnn As Annotation)
        Dim strMessage As String
        strMessage = "Are you sure you want to delete the selected annotation?"
        ' Each confirmation passes its own key string to SkippableMessage, and only
        ' DialogResult.OK deletes. The removal reaches the collection's change event, which
        ' rechecks the selection and repaints.
        If SkippableMessage.Show(oForm, "ConfirmDeleteAnnotation", "Deleting annotation", strMessage, True, True) = DialogResult.OK Then
            oAnn.AnnotationContainer.Annotations.Remove(oAnn)
        End If
    End Sub

    Public Sub ConfirmDeleteAnnotationPoint(ByVal oForm As Form, ByVal oAnn As Annotation, ByVal index As Integer)
        Dim strMessage As String
        strMessage = "Are you sure you want to delete the selected annotation point?"
        ' The point is removed by index through the point collection. Its change event marks
        ' annotations unsaved.
        If SkippableMessage.Show(oForm, "ConfirmDeleteAnnotationPoint", "Deleting annotation point", strMessage, True, True) = DialogResult.OK Then
            oAnn.Points.RemoveAt(index)
        End If
    End Sub

    Public Sub ConfirmDeleteAnnotationContainer(ByVal oForm As Form, ByVal oAnnContainer As AnnotationContainer)
        Dim strMessage As String
        strMessage = "Are you sure you want to delete the annotation container " & oAnnContainer.Key & "?"
        If SkippableMessage.Show(oForm, "ConfirmDeleteAnnotationContainer", "Deleting annotation container", strMessage, True, True) = DialogResult.OK Then
            ' Removal is by key, so the container's Key must match the key it was added under.
            _annotationContainers.Remove(oAnnContainer.Key)
        End If
    End Sub

    Friend Sub ConfirmDeleteAllAnnotationContainers(ByVal oForm As Form)
        ' Uses the same confirmation key, "ConfirmDeleteAnnotationContainer", as deleting a single
        ' container.
        If SkippableMessage.Show(oForm, "ConfirmDeleteAnnotationContainer", "Deleting annotation containers", "Are you sure you want to delete all the annotation containers?", True, True) = DialogResult.OK Then
            _annotationContainers.Clear()
        End If
    End Sub

    Public Sub ConfirmDeleteMask(ByVal oForm As Form, ByVal mask As Mask)
        Dim strMessage As String
        strMessage = "Are you sure you want to delete the selected mask?"
        If SkippableMessage.Show(oForm, "ConfirmDeleteMask", "Deleting mask", strMessage, True, True) = DialogResult.OK Then
            Masks.Remove(mask)
        End If
    End Sub

#End Region

#Region "Private Methods"

    Private Function DisplayImageBiggerThanCanvas() As Boolean
        ' True when the zoomed image is larger than MaximimumSize on either axis, so part of it is
        ' clipped and panning applies. Example: a 1000×500 display in an 800×600 maximum gives
        ' True.
        If Me.MaximimumSize.Width < Me.DisplaySize.Width Or Me.MaximimumSize.Height < Me.DisplaySize.Height Then Return True
        Return False
    End Function

    Private Function ComputeInitialDisplayZoom() As Single
        ' Largest zoom at which the whole bitmap fits MaximimumSize, but never above 1, so small
        ' images show at actual size. A 4000×3000 image in 800×600 gives min(0.2, 0.2) = 0.2, and
        ' a 400×300 image gives 1.
        If Not Me._bitmap Is Nothing Then
            Dim zoomVertical As Single = CSng(Me.MaximimumSize.Height) / CSng(Me._bitmap.Height)
            Dim zoomHorizontal As Single = CSng(Me.MaximimumSize.Width) / CSng(Me._bitmap.Width)
            Return Math.Min(1, Math.Min(zoomVertical, zoomHorizontal))
        Else
            Return 1
        End If
    End Function

    Private Sub SizeControl()
        Dim newSize As Size
        ' Sizes the control to the zoomed image, capped at MaximimumSize on each axis. Without a
        ' bitmap it falls back to 799×599. Example: a 2000×1000 image at zoom 0.5 in an 800×600
        ' maximum gives 800×500.
        newSize.Width = 799
        newSize.Height = 599

        If Not Me._bitmap Is Nothing Then
            Me.SuspendLayout()

            Dim iWidth As Integer = CType(Math.Round(Me._bitmap.Width * Me.DisplayZoom), Integer)
            Dim iHeight As Integer = CType(Math.Round(Me._bitmap.Height * Me.DisplayZoom), Integer)
            If iWidth > Me.MaximimumSize.Width Then
                newSize.Width = Me.MaximimumSize.Width
            Else
                newSize.Width = iWidth
            End If
            If iHeight > Me.MaximimumSize.Height Then
                newSize.Height = Me.MaximimumSize.Height
            Else
                newSize.Height = iHeight
            End If
        End If

        Me.Size = newSize
        Me.ResumeLayout()
        Me.Dirty = True
        ' The top-level ancestor is refreshed so the surrounding layout repaints around the new
        ' size.
        Me.RefreshTopForm()
    End Sub

    Private Sub RefreshTopForm()
        ' Walks up Parent to the outermost control. Exceptions from its Refresh are swallowed.
        Dim c As System.Windows.Forms.Control = Me
        While c.Parent IsNot Nothing
            c = c.Parent
        End While
        Try
            c.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CheckAndAdjustBitmapRectangle(ByRef objRect As Rectangle)
        ' Clips a client-space rectangle to the displayed image. A negative X or Y is cut from the
        ' width or height, so X -10 with width 50 becomes X 0 with width 40. An edge at or past
        ' the zoomed image border is pulled back inside it.
        If objRect.X < 0 Then
            objRect.Width += objRect.X
            objRect.X = 0
        End If
        If objRect.Y < 0 Then
            objRect.Height += objRect.Y
            objRect.Y = 0
        End If
        Dim sZoom As Single = Me.DisplayZoom
        With Me.Bitmap()
            If objRect.Bottom >= .Height * sZoom Then objRect.Height = CType(Math.Round((.Height - objRect.Y - 1) * sZoom), Integer)
            If objRect.Right >= .Width * sZoom Then objRect.Width = CType(Math.Round((.Width - objRect.X - 1) * sZoom), Integer)
        End With
    End Sub

    Friend Function GetAnnotation(ByVal pt As PointF) As Annotation
        ' The one-argument form ignores visibility. Right-click and double-click use it, so hidden
        ' annotations stay reachable there.
        Return GetAnnotation(pt, False)
    End Function

    Friend Function GetAnnotation(ByVal pt As PointF, ByVal mustBeVisible As Boolean) As Annotation
        Dim objAnnContainer As AnnotationContainer
        Dim objAnn As Annotation

        Dim enu1 As AnnotationContainerCollection.AnnotationContainerCollectionEnumerator = _annotationContainers.GetEnumerator
        While enu1.MoveNext
            objAnnContainer = CType(enu1.Current, AnnotationContainer)
            Dim enu2 As AnnotationCollection.AnnotationCollectionEnumerator = objAnnContainer.Annotations.GetEnumerator
            While enu2.MoveNext
                objAnn = CType(enu2.Current, Annotation)

                ' Returns the first enabled annotation, in container order and then annotation
                ' order, for which IsOutlineVisible is true at the image point. VB's And binds
                ' tighter than Or, so the middle test reads (mustBeVisible And Visible And
                ' AnnotationsVisible) Or Not mustBeVisible. Visibility therefore matters only when
                ' it is asked for.
                If objAnn.Enabled AndAlso (mustBeVisible And objAnn.Visible And AnnotationsVisible Or Not mustBeVisible) AndAlso objAnn.IsOutlineVisible(pt) Then
                    Return objAnn
                End If

            End While
        End While
        Return Nothing
    End Function

    Public Function GetArea(ByVal rgn As Drawing.Region) As Single
        ' Area of the region measured on the bitmap through Regions.GetArea; 0 when the bitmap or
        ' the region is Nothing.
        If Not Me._bitmap Is Nothing And Not rgn Is Nothing Then
            Return Brirero.ImageProcessing.Regions.GetArea(Bitmap, rgn)
        Else
            Return 0
        End If
    End Function

    ' Check if selected item is not deleted
    Private Sub CheckSelectedItem()

        ' Zoekopdracht starten
        If Me.SelectedItem Is Nothing Then Exit Sub
        ' Looks for the selected object in the live collections by Equals and clears the selection
        ' when it is gone, which resets a point index or mask transparency through the
        ' SelectedItem setter. A selection of any other type is never found and is also cleared.
        ' In the nested loop, Exit While leaves the inner loop and bFound then leaves the outer
        ' one.
        Dim bFound As Boolean = False
        If TypeOf (_selectedItem) Is Annotation Then
            Dim cont As AnnotationContainer
            Dim ann As Annotation
            Dim enu As AnnotationContainerCollection.AnnotationContainerCollectionEnumerator = _annotationContainers.GetEnumerator
            While enu.MoveNext
                cont = CType(enu.Current, AnnotationContainer)
                Dim enu2 As AnnotationCollection.AnnotationCollectionEnumerator = cont.Annotations.GetEnumerator
                While enu2.MoveNext
                    ann = CType(enu2.Current, Annotation)
                    If ann.Equals(Me.SelectedItem) Then
                        bFound = True
                        Exit While
                    End If
                End While
                If bFound Then Exit While
            End While
        ElseIf TypeOf (_selectedItem) Is AnnotationContainer Then
            Dim cont As AnnotationContainer
            Dim enu As AnnotationContainerCollection.AnnotationContainerCollectionEnumerator = _annotationContainers.GetEnumerator
            While enu.MoveNext
                cont = CType(enu.Current, AnnotationContainer)
                If cont.Equals(Me.SelectedItem) Then
                    bFound = True
                    Exit While
                End If
            End While
        ElseIf TypeOf (_selectedItem) Is Mask Then
            Dim m As Mask
            Dim enu As MaskCollection.MaskCollectionEnumerator = Me.Masks.GetEnumerator
            While enu.MoveNext
                m = CType(enu.Current, Mask)
                If m.Equals(Me.SelectedItem) Then
                    bFound = True
                    Exit While
                End If
            End While
        End If

        ' Zoekopdracht afgesloten
        If Not bFound Then Me.SelectedItem = Nothing
    End Sub


#End Region

End Class
