Imports System.IO
Imports System.Drawing.Imaging

Public Class LoadAndSaveTests

    ''' <summary>
    ''' One container, Roads, with a blue half-transparent fill, holds a group titled Main. That
    ''' group's Marker height and red polyline of width 3 make annotation R1, and the polyline's
    ''' four points return to the first, closing a triangle.
    ''' </summary>
    Private Const Svg As String = "<?xml version=""1.0"" encoding=""utf-8""?><svg><g id=""Roads"" fill=""#0000FF"" fill-opacity=""0.5""><title>Roads</title>" &
        "<g><title>Main</title><defs><Marker marker-height=""5""/></defs><polyline id=""R1"" stroke=""#FF0000"" stroke-width=""3"" points=""10,10,90,10,90,50,10,10""/></g></g></svg>"

    <Fact> ' the image, its sibling .svg, and saving back to files
    Public Sub LoadsAnImageWithItsSiblingSvgAndSavesToFiles()
        Dim folder As String = NewFolder()
        Dim imagePath As String = WriteImage(Path.Combine(folder, "photo.png"), 120, 80)
        File.WriteAllText(Path.Combine(folder, "photo.svg"), Svg)
        Dim image As New AnnotatedImage
        image.MaximimumSize = New Size(800, 600)
        image.AnnotationsVisible = True
        ' Load finds photo.svg beside photo.png by its name, so the annotations arrive together
        ' with the image.
        image.Load(imagePath)
        Assert.Equal(New Size(120, 80), image.ImageSize)
        ' R1 takes its point size from the marker height 5 and its text from the enclosing group's
        ' title, Main.
        Dim road As Annotation = image.AnnotationContainers.Item("Roads").Annotations.Item("R1")
        Assert.Equal(4, road.Points.Count)
        Assert.Equal(3, road.LineWidth)
        Assert.Equal(5, road.PointSize)
        Assert.Equal("Main", road.Text)
        ' Freshly loaded annotations count as saved. Adding one clears the flag, and Save sets it
        ' again.
        Assert.True(image.AnnotationsSaved)

        AddAnnotation(image, "Roads", "R2", Square(20, 20, 10))
        Assert.False(image.AnnotationsSaved)
        ' Save without arguments writes back to where the image and its annotations were loaded
        ' from, which the reload finding two Roads annotations confirms.
        image.Save()
        Assert.True(image.AnnotationsSaved)
        Dim reloaded As New AnnotatedImage
        reloaded.MaximimumSize = New Size(800, 600)
        reloaded.Load(imagePath)
        Assert.Equal(2, reloaded.AnnotationContainers.Item("Roads").Annotations.Count)

        Dim copyPath As String = Path.Combine(folder, "copy.bmp")
        ' The .bmp target yields a BMP file although a PNG was loaded.
        image.SaveBitmap(New Uri(copyPath))
        Using saved As New Bitmap(copyPath)
            Assert.Equal(ImageFormat.Bmp.Guid, saved.RawFormat.Guid)
        End Using
        Dim rendered As String = Path.Combine(folder, "rendered.png")
        image.SaveRenderedBitmap(New Uri(rendered))
        ' (50,9) lies on the width-3 red stroke along y = 10. (80,15) lies inside the triangle R1
        ' closes, where the container's blue shows. (60,70) lies below every annotation, where the
        ' image's grey is expected.
        Using b As New Bitmap(rendered)
            Assert.Equal(Color.Red.ToArgb(), b.GetPixel(50, 9).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), b.GetPixel(80, 15).ToArgb())
            Assert.Equal(Color.Gray.ToArgb(), b.GetPixel(60, 70).ToArgb())
        End Using

        ' The mask is made at the image size, 120 by 80, then saved and loaded back under a second
        ' key.
        image.Masks.Add(road, 120, 80, "m")
        Dim maskPath As String = Path.Combine(folder, "mask.png")
        image.SaveMask(New Uri(maskPath), "m")
        image.LoadMask(New Uri(maskPath), "loaded")
        Assert.Equal(120, image.Masks.Item("loaded").Bitmap.Width)
        ' A missing file adds no mask, so only m and loaded remain.
        image.LoadMask(New Uri(Path.Combine(folder, "missing.png")), "missing")
        Assert.Equal(2, image.Masks.Count)

        ' A bitmap set directly has no URI of its own to follow the save.
        Dim direct As New AnnotatedImage
        direct.MaximimumSize = New Size(800, 600)
        direct.Bitmap = New Bitmap(10, 10)
        direct.Save(New Uri(Path.Combine(folder, "direct.png")), New Uri(Path.Combine(folder, "direct.svg")))
        Assert.True(File.Exists(Path.Combine(folder, "direct.png")))
    End Sub

    <Fact> ' http loads and saves carry the session id
    Public Sub LoadsAndSavesOverHttpWithTheSessionId()
        ' A fresh folder name under the web root keeps each run's files and log lines apart.
        Dim folder As String = Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(Path.Combine(WebRoot, folder))
        WriteImage(Path.Combine(WebRoot, folder, "photo.png"), 60, 40)
        File.WriteAllText(Path.Combine(WebRoot, folder, "photo.svg"), Svg)
        Dim baseUrl As String = WebUrl & folder & "/"

        Dim image As New AnnotatedImage
        image.MaximimumSize = New Size(800, 600)
        ' URISessionID is set before any load so that every request carries it, as the log checks
        ' below expect.
        image.URISessionID = "session-" & folder
        image.LoadBitmap(New Uri(baseUrl & "photo.png"))
        image.LoadAnnotations(New Uri(baseUrl & "photo.svg"))
        Assert.Equal(New Size(60, 40), image.ImageSize)
        Assert.Equal(4, image.AnnotationContainers.Item("Roads").Annotations.Item("R1").Points.Count)

        AddAnnotation(image, "Walls", "W1", Square(5, 5, 10))
        ' Save goes back over HTTP to photo.svg, so the file under the web root now holds the new
        ' Walls container.
        image.Save()
        Assert.Contains("id=""Walls""", File.ReadAllText(Path.Combine(WebRoot, folder, "photo.svg")))
        image.SaveBitmap(New Uri(baseUrl & "upload.png"))
        Using uploaded As New Bitmap(Path.Combine(WebRoot, folder, "upload.png"))
            Assert.Equal(60, uploaded.Width)
        End Using
        ' Past the two connections per host: every answer is closed.
        image.SaveRenderedBitmap(New Uri(baseUrl & "rendered.png"))
        image.Masks.Add(image.AnnotationContainers.Item("Walls").Annotations.Item("W1"), 60, 40, "m")
        image.SaveMask(New Uri(baseUrl & "mask.png"), "m")
        image.LoadMask(New Uri(baseUrl & "mask.png"), "loaded")
        Assert.Equal(60, image.Masks.Item("loaded").Bitmap.Width)
        ' A 404 makes Load return False rather than throw.
        Assert.False(image.AnnotationContainers.Load(New Uri(baseUrl & "missing.svg"), image.URISessionID))
        image.AnnotationContainers.Clear()
        ' Even with no containers left, an SVG is still sent, and the server answers 201.
        image.SaveAnnotations(New Uri(baseUrl & "empty.svg"))
        ' Each access log line holds method, path, status and session, so each call above is
        ' matched with its session id.
        Dim log As String() = File.ReadAllLines("/tmp/brirero-webserver/access.log")
        Assert.Contains("GET /" & folder & "/photo.png 200 session=session-" & folder, log)
        Assert.Contains("PUT /" & folder & "/upload.png 201 session=session-" & folder, log)
        Assert.Contains("GET /" & folder & "/mask.png 200 session=session-" & folder, log)
        Assert.Contains("GET /" & folder & "/missing.svg 404 session=session-" & folder, log)
        Assert.Contains("PUT /" & folder & "/empty.svg 201 session=session-" & folder, log)
    End Sub

    <Fact> ' the rendered image draws lines at the image's own zoom, not the display zoom
    Public Sub RenderedLinesKeepTheirWidthAtAnyDisplayZoom()
        ' A 400 by 200 image with one horizontal line of width 1 and no point markers, viewed at a
        ' quarter of its size.
        Dim image As TestImage = NewImage(400, 200)
        Dim ann As Annotation = AddAnnotation(image, "C", "A", New PointF(50, 100), New PointF(350, 100))
        ann.LineWidth = 1
        ann.PointSize = 0
        image.DisplayZoom = 0.25
        Using b As Bitmap = image.GetRenderedImage()
            ' If the width were scaled by the inverse display zoom of 4, the line would cover
            ' about y = 98 to 102. That pixel stays grey, so the rendered line keeps its own
            ' width.
            Assert.NotEqual(Color.Gray.ToArgb(), b.GetPixel(200, 100).ToArgb())
            Assert.Equal(Color.Gray.ToArgb(), b.GetPixel(200, 102).ToArgb())
        End Using
    End Sub

End Class

Public Class ViewTests

    <Fact>
    Public Sub ZoomByKeysAndWheelAndPanWithTheMiddleButton()
        ' For this 1000 by 500 image the starting zoom is 0.8. Shift+Z and a wheel delta of -120
        ' zoom in to 1.0, and Z and +120 zoom back out.
        Dim image As TestImage = NewImage(1000, 500)
        Assert.Equal(0.8F, image.DisplayZoom, 4)
        image.Key(Keys.Z Or Keys.Shift)
        Assert.Equal(1.0F, image.DisplayZoom, 4)
        image.Key(Keys.Z)
        Assert.Equal(0.8F, image.DisplayZoom, 4)
        image.Wheel(-120)
        Assert.Equal(1.0F, image.DisplayZoom, 4)
        image.Wheel(120)
        Assert.Equal(0.8F, image.DisplayZoom, 4)

        image.DisplayZoom = 2
        ' The middle button at zoom 2 starts panning and hides the annotations until it is
        ' released.
        image.Press(MouseButtons.Middle, 400, 300)
        Assert.False(image.AnnotationsVisible)
        ' Dragging 100 left and 50 up on screen moves the offset by that distance divided by the
        ' zoom of 2, giving (50,25).
        image.Drag(MouseButtons.Middle, 300, 250)
        Assert.Equal(New Point(50, 25), image.DisplayOffset)
        image.Release(MouseButtons.Middle, 300, 250)
        Assert.True(image.AnnotationsVisible)
    End Sub

    <Fact> ' the magnifier, from its first showing on, beside the pointer with the image in it
    Public Sub MiddleButtonShowsTheMagnifierWhenTheImageFits()
        Dim image As TestImage = NewImage(1000, 500)
        ' The cursor is placed first because the magnifier is placed from it, not from the event's
        ' coordinates (100,100).
        Cursor.Position = New Point(400, 300)
        image.Press(MouseButtons.Middle, 100, 100)
        Assert.True(image.MagnifierVisible)
        Dim magnifier As Magnifier = Nothing
        For Each f As Form In Application.OpenForms
            If TypeOf f Is Magnifier AndAlso f.Visible Then magnifier = DirectCast(f, Magnifier)
        Next
        ' The magnifier sits 5 pixels right of and below the pointer.
        Assert.Equal(New Point(405, 305), magnifier.Location)
        Dim view As Bitmap = CType(magnifier.pnlImage.BackgroundImage, Bitmap)
        ' Its view already holds the image's grey, so the image is drawn into it on the very first
        ' showing.
        Assert.Equal(Color.Gray.ToArgb(), view.GetPixel(150, 150).ToArgb())
        image.Release(MouseButtons.Middle, 100, 100)
        Assert.False(image.MagnifierVisible)

        ' At 1:1 the magnifier is refused with a message, and the annotations stay visible.
        Dim small As TestImage = NewImage()
        ' The refusal comes as a SkippableMessage answered with OK, and the release afterwards
        ' must not leave the annotations hidden.
        Answer(Of SkippableMessage)(Sub(f) Click(f, "OK"), Sub() small.Press(MouseButtons.Middle, 50, 50))
        small.Release(MouseButtons.Middle, 50, 50)
        Assert.True(small.AnnotationsVisible)
    End Sub

End Class

Public Class CreationTests

    ''' <summary>
    ''' A negative limit means any number of points and closing at the end; a limit of 0 or more
    ''' leaves the annotation open.
    ''' </summary>
    Private Function StartCreation(ByVal image As TestImage, ByVal maximumPoints As Integer) As Annotation
        Dim ann As Annotation = AddAnnotation(image, "Default", "Line 1")
        ann.MaximumNumberOfPointsOnCreation = maximumPoints
        ann.CloseOnCreation = maximumPoints < 0
        image.StartInteractiveAnnotationCreation(ann)
        Return ann
    End Function

    <Fact> ' clicks, a freehand drag, undo and Enter
    Public Sub PointsByClickAndDragThenEnterClosesTheAnnotation()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = StartCreation(image, -1)
        ' The press adds (10,10) and the drag adds (60,10); the next two presses add (60,60) and
        ' (90,90).
        image.Press(MouseButtons.Left, 10, 10)
        image.Drag(MouseButtons.Left, 60, 10)
        image.Press(MouseButtons.Left, 60, 60)
        image.Press(MouseButtons.Left, 90, 90)
        ' Backspace takes back (90,90), and Ctrl+Z later takes back (80,90), leaving three points.
        image.Key(Keys.Back)
        image.Press(MouseButtons.Left, 80, 90)
        image.Key(Keys.Z Or Keys.Control)
        Assert.Equal(3, ann.Points.Count)
        ' Return ends creation and, because CloseOnCreation is set, repeats the first point at the
        ' end.
        image.Key(Keys.Return)
        Assert.False(image.CreatingAnnotation)
        Assert.Equal(New PointF() {New PointF(10, 10), New PointF(60, 10), New PointF(60, 60), New PointF(10, 10)}, DirectCast(ann.Points.ToArray(GetType(PointF)), PointF()))
    End Sub

    <Fact>
    Public Sub EscapeCancelsAndRemovesTheAnnotation()
        Dim image As TestImage = NewImage()
        StartCreation(image, -1)
        image.Press(MouseButtons.Left, 10, 10)
        ' Escape cancels creation and removes the annotation from its container, even with a point
        ' already placed.
        image.Key(Keys.Escape)
        Assert.False(image.CreatingAnnotation)
        Assert.Equal(0, image.AnnotationContainers.Item("Default").Annotations.Count)
    End Sub

    <Fact> ' a point limit ends creation, and an early end is refused
    Public Sub PointLimitsEndCreationAndShiftEnterStartsTheNext()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = StartCreation(image, 2)
        image.Press(MouseButtons.Left, 10, 10)
        ' With a limit of 2 and only one point, Return brings up a warning form, which is closed,
        ' and creation goes on.
        Dim warnings As Integer = Answer(Of Form)(Sub(f) f.Close(), Sub() image.Key(Keys.Return))
        Assert.Equal(1, warnings)
        Assert.True(image.CreatingAnnotation)
        ' The second point reaches the limit and ends creation without any key.
        image.Press(MouseButtons.Left, 50, 10)
        Assert.False(image.CreatingAnnotation)
        Assert.Equal(2, ann.Points.Count)

        ann.MaximumNumberOfPointsOnCreation = -1
        image.StartInteractiveAnnotationCreation(ann)
        image.Press(MouseButtons.Left, 50, 50)
        image.Key(Keys.Return Or Keys.Shift)
        Assert.True(image.CreatingAnnotation)
        Assert.Equal("Line 2", image.AnnotationBeingCreated.Key)
        Assert.Equal(ann.Color, image.AnnotationBeingCreated.Color)
    End Sub

End Class

Public Class SelectionTests

    <Fact> ' a purely horizontal or vertical drag moves
    Public Sub ClickSelectsAndDraggingMovesTheAnnotationAPointOrTheContainer()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        ' A press on the top edge at (40,20) selects the annotation. A second press there followed
        ' by a drag moves it by the drag, 10 to the right.
        image.Press(MouseButtons.Left, 40, 20)
        Assert.Same(ann, image.SelectedItem)
        image.Press(MouseButtons.Left, 40, 20)
        image.Drag(MouseButtons.Left, 50, 20)
        image.Release(MouseButtons.Left, 50, 20)
        Assert.Equal(New PointF(30, 20), ann.Points(0))

        ' Point 1 is now at (70,20). Dragging it down by 10 moves only that point, while point 2
        ' stays at (70,60).
        ann.SelectedPointIndex = 1
        image.Press(MouseButtons.Left, 70, 20)
        image.Drag(MouseButtons.Left, 70, 30)
        Assert.Equal(New PointF(70, 30), ann.Points(1))
        Assert.Equal(New PointF(70, 60), ann.Points(2))

        ' With the container selected, a drag moves its annotations: point 0 goes down by 5 from
        ' (30,20).
        image.SelectedItem = ann.AnnotationContainer
        image.Press(MouseButtons.Left, 30, 40)
        image.Drag(MouseButtons.Left, 30, 45)
        Assert.Equal(New PointF(30, 25), ann.Points(0))

        ' A press where nothing lies clears the selection.
        image.Press(MouseButtons.Left, 150, 90)
        Assert.Null(image.SelectedItem)
    End Sub

    <Fact> ' Delete asks first; removing the selection clears it
    Public Sub DeleteKeyRemovesTheSelectionAfterConfirmation()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        image.SelectedItem = ann
        ' Cancel in the confirmation leaves the annotation in place; OK removes it and the
        ' selection with it.
        Answer(Of SkippableMessage)(Sub(f) Click(f, "Cancel"), Sub() image.Key(Keys.Delete))
        Assert.Equal(1, image.AnnotationContainers.Item("C").Annotations.Count)
        Answer(Of SkippableMessage)(Sub(f) Click(f, "OK"), Sub() image.Key(Keys.Delete))
        Assert.Equal(0, image.AnnotationContainers.Item("C").Annotations.Count)
        Assert.Null(image.SelectedItem)
    End Sub

    <Fact> ' selection after removal: the selected last point
    Public Sub DeletingTheSelectedLastPointKeepsTheIndexInRange()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = AddAnnotation(image, "C", "A", New PointF(10, 10), New PointF(50, 10), New PointF(50, 50))
        image.SelectedItem = ann
        ' Deleting point 2 of three leaves indexes 0 and 1, so the selected index comes down to 1.
        ann.SelectedPointIndex = 2
        Answer(Of SkippableMessage)(Sub(f) Click(f, "OK"), Sub() image.Key(Keys.Delete))
        Assert.Equal(2, ann.Points.Count)
        Assert.Equal(1, ann.SelectedPointIndex)
    End Sub

    <Fact> ' Delete with a mask selected
    Public Sub DeleteKeyRemovesASelectedMask()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        image.Masks.Add(ann, 200, 100, "m")
        image.SelectedItem = image.Masks.Item("m")
        ' A selected mask is removed the same way after OK.
        Answer(Of SkippableMessage)(Sub(f) Click(f, "OK"), Sub() image.Key(Keys.Delete))
        Assert.Equal(0, image.Masks.Count)
    End Sub

End Class

Public Class MenuTests

    <Fact>
    Public Sub MenusConvertDeleteAndTakeHostItems()
        Dim image As TestImage = NewImage()
        Dim a As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        Dim b As Annotation = AddAnnotation(image, "C", "B", Square(100, 20, 20))
        image.SelectedItem = a
        ' Item 5 of the annotation menu turns A into a mask and removes it from C.
        image.annotationMenu.MenuItems(5).PerformClick()
        Assert.Equal(1, image.Masks.Count)
        Assert.False(image.AnnotationContainers.Item("C").Annotations.KeyExists("A"))

        image.SelectedItem = image.AnnotationContainers.Item("C")
        ' Item 4 of the container menu turns the whole container, with B still in it, into a
        ' second mask and removes the container.
        image.annotationContainerMenu.MenuItems(4).PerformClick()
        Assert.Equal(2, image.Masks.Count)
        Assert.Equal(0, image.AnnotationContainers.Count)

        ' The mask made from A carries A's key, and item 2 of the mask menu turns it back into a
        ' container keyed A.
        image.SelectedItem = image.Masks.Item("A")
        image.MaskMenu.MenuItems(2).PerformClick()
        Assert.Equal(1, image.Masks.Count)
        Assert.True(image.AnnotationContainers.KeyExists("A"))

        Dim clicked As Boolean = False
        ' The custom item is appended after the six built-in ones, at index 6, and its handler
        ' runs on click. ResetContextMenuItems then removes it again.
        image.AddContextMenuItem("Measure", AnnotatedImage.ContextMenus.Annotation, Sub(s, e) clicked = True)
        image.annotationMenu.MenuItems(6).PerformClick()
        Assert.True(clicked)
        image.ResetContextMenuItems()
        Assert.Equal(6, image.annotationMenu.MenuItems.Count)

        ' Item 2 of the image menu, after OK, removes every container, here only the one keyed A.
        Answer(Of SkippableMessage)(Sub(f) Click(f, "OK"), Sub() image.imageMenu.MenuItems(2).PerformClick())
        Assert.Equal(0, image.AnnotationContainers.Count)
    End Sub

    <Fact> ' "Delete all masks" deletes the masks
    Public Sub MasksMenuDeletesAllMasks()
        Dim image As TestImage = NewImage()
        Dim a As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        image.Masks.Add(a, 200, 100, "m1")
        image.Masks.Add(a, 200, 100, "m2")
        ' With the masks collection itself selected, item 0 of MasksMenu deletes both masks.
        image.SelectedItem = image.Masks
        image.MasksMenu.MenuItems(0).PerformClick()
        Assert.Equal(0, image.Masks.Count)
    End Sub

End Class

Public Class DialogTests

    <Fact>
    Public Sub PropertyDialogsEditAndCreate()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        ' The dialog's controls are found by name and set before Ok, and their values land on the
        ' annotation.
        Answer(Of AnnotationProperties)(Sub(f)
                                            Find(Of NumericUpDown)(f, "nudLineWidth").Value = 4
                                            Find(Of TextBox)(f, "txtText").Text = "Edited"
                                            Click(f, "Ok")
                                        End Sub, Sub() image.SetAnnotationProperties(ann))
        Assert.Equal(4, ann.LineWidth)
        Assert.Equal("Edited", ann.Text)

        Answer(Of AnnotationProperties)(Sub(f)
                                            ' Choosing a line starts creation with a two-point
                                            ' limit and no closing, under the default key
                                            ' Annotation 1. Escape then cancels it.
                                            Find(Of RadioButton)(f, "rdLine").Checked = True
                                            Click(f, "Ok")
                                        End Sub, Sub() image.CreateNewAnnotation(image.AnnotationContainers.Item("C")))
        Assert.True(image.CreatingAnnotation)
        Assert.Equal(2, image.AnnotationBeingCreated.MaximumNumberOfPointsOnCreation)
        Assert.False(image.AnnotationBeingCreated.CloseOnCreation)
        Assert.Equal("Annotation 1", image.AnnotationBeingCreated.Key)
        image.Key(Keys.Escape)

        ' The key typed in the container dialog becomes the new container's key.
        Answer(Of AnnotationContainerProperties)(Sub(f)
                                                     Find(Of TextBox)(f, "txtKey").Text = "Roads"
                                                     Click(f, "Ok")
                                                 End Sub, Sub() image.CreateNewAnnotationContainer())
        Assert.True(image.AnnotationContainers.KeyExists("Roads"))
    End Sub

End Class

Public Class ManagerTests

    ''' <summary>
    ''' The tree comes from whichever visible AnnotationsManager form is open, or Nothing if there
    ''' is none.
    ''' </summary>
    Private Function TreeOf(ByVal image As AnnotatedImage) As TreeView
        For Each f As Form In Application.OpenForms
            If TypeOf f Is AnnotationsManager AndAlso f.Visible Then Return DirectCast(f, AnnotationsManager).AnnotationsTree
        Next
        Return Nothing
    End Function

    <Fact> ' the tree keeps in step with removals
    Public Sub TreeFollowsTheImageAndItsSelection()
        Dim image As TestImage = NewImage()
        Dim a As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 10))
        Dim b As Annotation = AddAnnotation(image, "C", "B", Square(40, 20, 10))
        Dim c As Annotation = AddAnnotation(image, "C", "D", Square(60, 20, 10))
        image.ShowAnnotationsManager(True)
        Try
            Dim tree As TreeView = TreeOf(image)
            ' Node 0 holds the containers and node 1 the masks. Container C shows one node per
            ' annotation, three here.
            Assert.Equal(3, tree.Nodes(0).Nodes(0).Nodes.Count)
            ' Removing two annotations from the collection updates the tree with no refresh call.
            image.AnnotationContainers.Item("C").Annotations.Remove(a)
            image.AnnotationContainers.Item("C").Annotations.Remove(b)
            Assert.Single(tree.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode))
            ' Selecting in the image selects the node whose Tag is that annotation.
            image.SelectedItem = c
            Assert.Same(c, tree.SelectedNode.Tag)
            image.Masks.Add(c, 200, 100, "m")
            Assert.Single(tree.Nodes(1).Nodes.Cast(Of TreeNode))
        Finally
            ' The manager is hidden in Finally so that a failed assertion does not leave it open
            ' for later tests.
            image.ShowAnnotationsManager(False)
        End Try
    End Sub

    <Fact> ' a node menu's action, then the mouse moves over the tree
    Public Sub NodeMenuActionLeavesTheTreeWorking()
        Dim image As TestImage = NewImage()
        image.Masks.Add(AddAnnotation(image, "C", "A", Square(20, 20, 10)), 200, 100, "m")
        image.ShowAnnotationsManager(True)
        Try
            Dim tree As TreeView = TreeOf(image)
            tree.ExpandAll()
            ' UserDoes returns Nothing when its input commands ran. The pause lets the expanded
            ' tree draw before node bounds are read.
            Assert.Null(UserDoes("sleep 0.3"))
            ' The mask node is the first child of node 1, and 5 pixels inside its corner is a
            ' point on it, in screen coordinates.
            Dim mask As Point = tree.PointToScreen(tree.Nodes(1).Nodes(0).Bounds.Location + New Size(5, 5))
            ' A right click that is held a moment, as a hand does, then "Convert to annotation",
            ' the menu's third line.
            Dim moves As String = ""
            ' Eleven moves in steps of 10 sweep from 50 above the node to 50 below it, so the tree
            ' must still answer the mouse after the menu action.
            For y As Integer = 0 To 100 Step 10
                moves &= " mousemove " & mask.X & " " & (mask.Y - 50 + y) & " sleep 0.05"
            Next
            ' The right button is held 0.3 seconds before release, then the pointer moves 40 by 38
            ' onto the menu line and clicks.
            Assert.Null(UserDoes("mousemove " & mask.X & " " & mask.Y & " mousedown 3 sleep 0.3 mouseup 3 sleep 0.5 " &
                                 "mousemove_relative 40 38 sleep 0.2 click 1 sleep 0.5" & moves))
            ' The mask m became a container with the same key and left the masks.
            Assert.True(image.AnnotationContainers.KeyExists("m"))
            Assert.Equal(0, image.Masks.Count)
        Finally
            image.ShowAnnotationsManager(False)
        End Try
    End Sub

End Class

Public Class MaskTests

    <Fact>
    Public Sub AnnotationToMaskAndMaskToContainerKeepTheArea()
        Dim image As TestImage = NewImage()
        Dim ann As Annotation = AddAnnotation(image, "C", "A", Square(20, 20, 40))
        ' A 40 by 40 square gives 1600, and the range allows for edge pixels.
        Assert.InRange(image.AnnotationContainers.Item("C").GetArea(), 1600, 1700)
        image.Masks.Add(ann, 200, 100, "m")
        Dim mask As Bitmap = image.Masks.Item("m").Bitmap
        ' The mask drawn at 200 by 100 holds about the same number of set pixels.
        Assert.InRange(Brirero.ImageProcessing.Image1.CountPixels(mask), 1600, 1700)
        image.AnnotationContainers.Add(mask, 1, "fromMask")
        Dim container As AnnotationContainer = image.AnnotationContainers.Item("fromMask")
        Assert.Equal(1, container.Annotations.Count)
        ' Tracing the mask back goes through border pixel centres, so a 40-pixel side can shrink
        ' to 39, that is 1521, hence the lower bound of 1500.
        Assert.InRange(container.GetArea(), 1500, 1700)
    End Sub

    <Fact> ' a mask is drawn at its palette's alpha and leaves the rest of the image alone
    Public Sub MaskBlendsOverTheImage()
        Dim image As TestImage = NewImage()
        image.Masks.Add(AddAnnotation(image, "C", "A", Square(20, 20, 40)), 200, 100, "m")
        ' Annotations are hidden so that only the mask colours the image.
        image.AnnotationsVisible = False
        Using b As Bitmap = image.GetRenderedImage()
            Assert.Equal(Color.Gray.ToArgb(), b.GetPixel(100, 50).ToArgb())
            ' Red at the default alpha of 64 over grey 128: 128 + (255 - 128) * 64 / 255, and 128 * 191 / 255.
            Dim blended As Color = b.GetPixel(40, 40)
            Assert.InRange(blended.R, 158, 162)
            Assert.InRange(blended.G, 94, 98)
        End Using
    End Sub

End Class

Public Class SkippableMessageTests

    <Fact>
    Public Sub ASkippedMessageAnswersOkWithoutShowing()
        Dim result As DialogResult
        ' Answer's result is taken as the count of SkippableMessage dialogs that appeared. The
        ' first one, answered with Cancel, returns Cancel.
        Dim shown As Integer = Answer(Of SkippableMessage)(Sub(f) Click(f, "Cancel"), Sub() result = SkippableMessage.Show(Nothing, "TestKey", "Caption", "Text", True, True))
        Assert.Equal(1, shown)
        Assert.Equal(DialogResult.Cancel, result)
        ' Ticking the check box and pressing OK puts TestKey into the shared list of skipped keys.
        shown = Answer(Of SkippableMessage)(Sub(f)
                                                FindAll(Of CheckBox)(f)(0).Checked = True
                                                Click(f, "OK")
                                            End Sub, Sub() result = SkippableMessage.Show(Nothing, "TestKey", "Caption", "Text", True, True))
        Assert.Equal(1, shown)
        ' Now the message does not appear at all, and Show returns OK although the answer given
        ' would have been Cancel. The list is Shared, so TestKey stays skipped for the rest of the
        ' process.
        shown = Answer(Of SkippableMessage)(Sub(f) Click(f, "Cancel"), Sub() result = SkippableMessage.Show(Nothing, "TestKey", "Caption", "Text", True, True))
        Assert.Equal(0, shown)
        Assert.Equal(DialogResult.OK, result)
    End Sub

End Class

Public Class RuleTests

    <Fact> ' SVG round trip, to a URI other than the one loaded (none here)
    Public Sub SvgRoundTripKeepsKeysPointsAndStyle()
        Dim image As TestImage = NewImage()
        ' Fractional coordinates such as 1.5 and 2.25 must come back exactly.
        Dim ann As Annotation = AddAnnotation(image, "Roads", "Main road", New PointF(1.5, 2.25), New PointF(30, 40), New PointF(60, 10))
        ann.LineWidth = 2
        ann.PointSize = 4
        ann.Text = "Main"
        image.AnnotationContainers.Item("Roads").Text = "All roads"
        Dim target As New Uri(Path.Combine(NewFolder(), "a.svg"))
        ' The file is loaded into a second image, so only what the SVG holds can survive: keys,
        ' texts, colours, widths and point sizes.
        image.SaveAnnotations(target)

        Dim other As TestImage = NewImage()
        other.LoadAnnotations(target)
        Dim container As AnnotationContainer = other.AnnotationContainers.Item("Roads")
        Assert.Equal("All roads", container.Text)
        Assert.Equal(Color.Blue.ToArgb(), container.Color.ToArgb())
        Dim loaded As Annotation = container.Annotations.Item("Main road")
        Assert.Equal(DirectCast(ann.Points.ToArray(GetType(PointF)), PointF()), DirectCast(loaded.Points.ToArray(GetType(PointF)), PointF()))
        Assert.Equal(Color.Red.ToArgb(), loaded.Color.ToArgb())
        Assert.Equal(2, loaded.LineWidth)
        Assert.Equal(4, loaded.PointSize)
        Assert.Equal("Main", loaded.Text)
    End Sub

    <Fact> ' region add modes, and a mode changed afterwards
    Public Sub AddModesCombineTheContainerRegion()
        Dim image As TestImage = NewImage()
        Dim a As Annotation = AddAnnotation(image, "C", "A", Square(0, 0, 20))
        Dim b As Annotation = AddAnnotation(image, "C", "B", Square(10, 0, 20))
        ' A is 20 by 20 at the origin, and B is the same shifted 10 right, overlapping A in 10 by
        ' 20. Union is 400 + 400 - 200 = 600, exclusive or is 600 - 200 = 400, and intersection is
        ' 200.
        a.AddMode = Annotation.RegionAddMode.Union
        b.AddMode = Annotation.RegionAddMode.Union
        Dim container As AnnotationContainer = image.AnnotationContainers.Item("C")
        Assert.InRange(container.GetArea(), 600, 630)
        ' Changing only B's mode changes the container's area without adding B again.
        b.AddMode = Annotation.RegionAddMode.XorMode
        Assert.InRange(container.GetArea(), 400, 430)
        b.AddMode = Annotation.RegionAddMode.Intersect
        Assert.InRange(container.GetArea(), 200, 215)
    End Sub

End Class
