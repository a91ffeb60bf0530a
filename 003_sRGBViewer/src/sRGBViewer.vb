''' <summary>
''' Main window: an AnnotatedImage under a toolbar for zooming, drawing, styling, deleting and
''' saving annotations.
''' </summary>
Public Class sRGBViewer

    ''' <summary>
    ''' The kinds of annotation the draw buttons create, with the presets of AnnotationProperties.
    ''' </summary>
    Private Enum AnnotationKind
        ''' <summary>
        ''' DrawAnnotation_Click casts each draw button's Tag to one of these values, and
        ''' DrawAnnotation turns it into presets: Closed closes on creation, Line stops at two
        ''' points, and Text stops at one point and has no line.
        ''' </summary>
        Closed
        Open
        Line
        Text
    End Enum

    ''' <summary>
    ''' New annotations go into the container with this key. DrawAnnotation creates the container on
    ''' the first draw if the loaded annotations have none.
    ''' </summary>
    Private Const DEFAULT_CONTAINER As String = "Default"

    ' Style for new annotations, also applied to the selected one when changed.
    Private drawColor As Color = Color.Red
    ''' <summary>
    ''' Each starting value is one of the sizes offered by its drop-down in the constructor, so new
    ''' annotations match a listed item until the user picks another.
    ''' </summary>
    Private lineWidth As Integer = 1
    Private pointSize As Integer = 3
    Private fontSize As Integer = 8

    ''' <summary>
    ''' The order of steps matters here. The size menus are filled first, the maximum size is set
    ''' before the bitmap, and annotations load after the bitmap. SizeToImage runs last, once the
    ''' control has taken its zoomed size. sessionId may be Nothing, as it is for local files.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal imageUri As Uri, ByVal annotationsUri As Uri, ByVal sessionId As String)
        InitializeComponent()
        Me.Text = caption
        AddSizeItems(ddLineSize, New Integer() {1, 2, 3, 5, 8}, AddressOf LineSize_Click)
        AddSizeItems(ddPointSize, New Integer() {0, 3, 5, 7, 9}, AddressOf PointSize_Click)
        AddSizeItems(ddFontSize, New Integer() {8, 10, 12, 16, 24}, AddressOf FontSize_Click)

        With AnnotatedImage1
            ' The maximum size must be known before the bitmap, since the initial zoom fits the
            ' image into it.
            Dim border As Size = Me.Size - Me.ClientSize
            ' For example, the window's border is subtracted from the working area, and the
            ' toolbar height is subtracted from the height too, so a fitted image plus the toolbar
            ' stays on screen.
            .MaximimumSize = New Size(Screen.PrimaryScreen.WorkingArea.Width - border.Width, _
                Screen.PrimaryScreen.WorkingArea.Height - border.Height - ToolStrip1.Height)
            .URISessionID = sessionId
            .AnnotationsVisible = True
            .MasksVisible = True
            .EnableContextMenus = True
            .EnablePropertyDialogs = True
            .EnableTooltips = True
            .TooltipText = "Zoom in with Shift-Z, zoom out with Z, or zoom with the mouse wheel"
            .LoadBitmap(imageUri)
            ' If this URI holds no annotations, as with a lone BMP, the image ends up with zero
            ' containers.
            .LoadAnnotations(annotationsUri)
        End With
        SizeToImage()
    End Sub

    Private Sub AddSizeItems(ByVal button As ToolStripDropDownButton, ByVal sizes As Integer(), ByVal handler As EventHandler)
        For Each size As Integer In sizes
            ' Add returns the new item, and its Tag keeps the integer size. The shared handler
            ' reads the Tag back with CInt, so one handler serves every item of the menu.
            button.DropDownItems.Add(size.ToString(), Nothing, handler).Tag = size
        Next
    End Sub

    ''' <summary>
    ''' The control sizes itself to the zoomed image, and the window follows it.
    ''' </summary>
    Private Sub SizeToImage()
        ' The control sits just under the toolbar. The client width is the larger of the image and
        ' the toolbar, so a narrow image never clips the buttons. For example, a 200-pixel image
        ' at zoom 1.25 is 250 wide, and the window takes 250 or the toolbar's preferred width.
        AnnotatedImage1.Top = ToolStrip1.Height
        Me.ClientSize = New Size(Math.Max(AnnotatedImage1.Width, ToolStrip1.PreferredSize.Width), _
            ToolStrip1.Height + AnnotatedImage1.Height)
    End Sub

    ''' <summary>
    ''' A zoom change resizes the control, and this handler keeps the window in step with it.
    ''' </summary>
    Private Sub AnnotatedImage1_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles AnnotatedImage1.Resize
        SizeToImage()
    End Sub

#Region "Zoom"

    Private Sub btnZoomPlus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomPlus.Click
        ' Zooming in and then out returns to the same zoom: 1.25 times 1.25 divided by 1.25 gives
        ' 1.25 again.
        AnnotatedImage1.DisplayZoom *= 1.25!
    End Sub

    Private Sub btnZoomMin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomMin.Click
        AnnotatedImage1.DisplayZoom /= 1.25!
    End Sub

    Private Sub btnZoom1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoom1.Click
        AnnotatedImage1.DisplayZoom = 1
    End Sub

#End Region

#Region "Drawing annotations"

    Private Sub DrawAnnotation_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDrawClosedAnnotation.Click, btnDrawOpenAnnotation.Click, btnDrawLineAnnotation.Click, btnDrawTextAnnotation.Click
        DrawAnnotation(CType(CType(sender, ToolStripItem).Tag, AnnotationKind))
    End Sub

    ''' <summary>
    ''' Adds a new annotation of the given kind to the "Default" container and lets the user
    ''' place its points.
    ''' </summary>
    Private Sub DrawAnnotation(ByVal kind As AnnotationKind)
        ' A second click while an annotation is being placed is ignored, so the annotation under
        ' construction is not replaced.
        If AnnotatedImage1.CreatingAnnotation Then Exit Sub
        Dim text As String = Nothing
        If kind = AnnotationKind.Text Then
            text = InputBox("Text", "Text annotation")
            ' Cancel in InputBox yields an empty string. The method then returns before any
            ' container or annotation is created.
            If text.Length = 0 Then Exit Sub
        End If

        Dim container As AnnotationContainer
        If AnnotatedImage1.AnnotationContainers.KeyExists(DEFAULT_CONTAINER) Then
            container = AnnotatedImage1.AnnotationContainers.Item(DEFAULT_CONTAINER)
        Else
            ' As the image's own menu creates it: red at alpha 64.
            container = New AnnotationContainer(Color.FromArgb(64, Color.Red))
            AnnotatedImage1.AnnotationContainers.Add(container, DEFAULT_CONTAINER)
        End If
        ' The search takes the lowest free "Annotation n". If "Annotation 1" exists, the new one
        ' is "Annotation 2". If only "Annotation 2" exists, the gap at 1 is reused.
        Dim suffix As Integer = 1
        Do While container.Annotations.KeyExists("Annotation " & suffix)
            suffix += 1
        Loop

        Dim ann As New Annotation
        container.Annotations.Add(ann, "Annotation " & suffix)
        ' The presets of AnnotationProperties; a text has no line.
        ann.CloseOnCreation = (kind = AnnotationKind.Closed)
        If kind = AnnotationKind.Line Then
            ann.MaximumNumberOfPointsOnCreation = 2
        ElseIf kind = AnnotationKind.Text Then
            ann.MaximumNumberOfPointsOnCreation = 1
        Else
            ann.MaximumNumberOfPointsOnCreation = -1
        End If
        If kind = AnnotationKind.Text Then
            ann.LineWidth = 0
        Else
            ann.LineWidth = lineWidth
        End If
        ann.PointSize = pointSize
        ann.FontSize = fontSize
        ann.Color = drawColor
        ' The text stays Nothing for every kind except Text.
        ann.Text = text
        AnnotatedImage1.StartInteractiveAnnotationCreation(ann)
    End Sub

#End Region

#Region "Style"

    ''' <summary>
    ''' This returns Nothing when nothing is selected or when the selection is not an Annotation,
    ''' such as a container. The style handlers then only change the defaults.
    ''' </summary>
    Private Function SelectedAnnotation() As Annotation
        If TypeOf AnnotatedImage1.SelectedItem Is Annotation Then
            Return CType(AnnotatedImage1.SelectedItem, Annotation)
        End If
        Return Nothing
    End Function

    Private Sub DrawColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDrawColorBlack.Click, btnDrawColorBlue.Click, btnDrawColorCyan.Click, btnDrawColorGreen.Click, btnDrawColorMagenta.Click, btnDrawColorRed.Click, btnDrawColorWhite.Click, btnDrawColorYellow.Click
        ' The colour buttons carry their Color in Tag. The new colour becomes the default and is
        ' also applied to the current selection.
        drawColor = CType(CType(sender, ToolStripItem).Tag, Color)
        If SelectedAnnotation() IsNot Nothing Then SelectedAnnotation().Color = drawColor
    End Sub

    Private Sub LineSize_Click(ByVal sender As Object, ByVal e As EventArgs)
        lineWidth = CInt(CType(sender, ToolStripItem).Tag)
        If SelectedAnnotation() IsNot Nothing Then SelectedAnnotation().LineWidth = lineWidth
    End Sub

    Private Sub PointSize_Click(ByVal sender As Object, ByVal e As EventArgs)
        pointSize = CInt(CType(sender, ToolStripItem).Tag)
        If SelectedAnnotation() IsNot Nothing Then SelectedAnnotation().PointSize = pointSize
    End Sub

    Private Sub FontSize_Click(ByVal sender As Object, ByVal e As EventArgs)
        fontSize = CInt(CType(sender, ToolStripItem).Tag)
        If SelectedAnnotation() IsNot Nothing Then SelectedAnnotation().FontSize = fontSize
    End Sub

    ''' <summary>
    ''' Sets the alpha of every container's colour: 0 % transparency is opaque.
    ''' </summary>
    Private Sub RegionTransparency_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRegionTransparency0.Click, btnRegionTransparency25.Click, btnRegionTransparency50.Click, btnRegionTransparency75.Click, btnRegionTransparency100.Click
        ' VB's / divides in floating point, and CInt rounds half to even. A Tag of 75 gives 63.75,
        ' which becomes 64. A Tag of 50 gives 127.5, which becomes 128. A Tag of 0 gives 255, and
        ' 100 gives 0.
        Dim alpha As Integer = CInt(255 * (100 - CInt(CType(sender, ToolStripItem).Tag)) / 100)
        For Each key As String In AnnotatedImage1.AnnotationContainers.Keys
            Dim container As AnnotationContainer = AnnotatedImage1.AnnotationContainers.Item(key)
            ' FromArgb with a base colour replaces only the alpha, so each container keeps its own
            ' red, green and blue.
            container.Color = Color.FromArgb(alpha, container.Color)
        Next
    End Sub

#End Region

#Region "Delete and save"

    Private Sub btnTrash_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTrash.Click
        ' The viewer is passed as the owner of the confirmation. The selected item is deleted only
        ' after the user confirms.
        AnnotatedImage1.ConfirmDeleteAnnotationObject(Me, AnnotatedImage1.SelectedItem)
    End Sub

    Private Sub btnSaveToWebserver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveToWebserver.Click
        ' Save writes the annotations back to their source. The tests show a local file written
        ' beside the image, and a PUT over http that carries the session id.
        AnnotatedImage1.Save()
    End Sub

#End Region

End Class
