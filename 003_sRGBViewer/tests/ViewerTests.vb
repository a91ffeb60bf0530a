Imports System.IO
Imports Brirero.Annotations

Public Class ViewerTests

    ''' <summary>
    ''' The fixture has one "Default" container with red fill at opacity 0.25, and one polyline
    ''' keyed "Annotation 1" with stroke-width 2. The tests below depend on these keys, widths and
    ''' colours.
    ''' </summary>
    Private Const Svg As String = "<?xml version=""1.0"" encoding=""utf-8""?><svg><g id=""Default"" fill=""#FF0000"" fill-opacity=""0.25""><title></title>" &
        "<g><title>a</title><polyline id=""Annotation 1"" stroke=""#0000FF"" stroke-width=""2"" points=""20,20,150,20,150,80,20,20""/></g></g></svg>"

    ''' <summary>The viewer as Main creates it for one image path.</summary>
    Private Shared Function NewViewer(ByVal imagePath As String) As sRGBViewer
        ' The annotations URI is the image path with an .svg extension, and the session is Nothing
        ' because local files need none.
        Return New sRGBViewer("sRGBViewer", New Uri(imagePath), New Uri(Path.ChangeExtension(imagePath, ".svg")), Nothing)
    End Function

    ''' <summary>The viewer on a new image with Svg beside it.</summary>
    Private Shared Function NewViewerWithAnnotation() As sRGBViewer
        Dim imagePath As String = WriteImage(Path.Combine(NewFolder(), "photo.png"), 200, 100)
        ' The SVG is written beside the image, where NewViewer's derived URI points.
        File.WriteAllText(Path.ChangeExtension(imagePath, ".svg"), Svg)
        Return NewViewer(imagePath)
    End Function

    <Fact>
    Public Sub WithoutArgumentsCancelInTheFileDialogEndsTheProgram()
        ' Main without arguments shows a form titled "Load an image". Closing it acts as Cancel,
        ' after which no viewer may remain open.
        Dim dialogs As Integer = Answer(Of Form)(Sub(f)
                                                     Assert.Equal("Load an image", f.Text)
                                                     f.Close()
                                                 End Sub, Sub() Main.Main(New String() {}))
        Assert.Equal(1, dialogs)
        For Each f As Form In Application.OpenForms
            Assert.False(TypeOf f Is sRGBViewer)
        Next
    End Sub

    <Fact> ' on a BMP (0 dpi here)
    Public Sub OneImagePathOpensTheWindowWithEmptyAnnotations()
        Dim imagePath As String = WriteImage(Path.Combine(NewFolder(), "photo.bmp"), 200, 100)
        Dim seen As AnnotatedImage = Nothing
        Dim caption As String = Nothing
        Dim hint As String = Nothing
        ' Main shows the viewer through Application.Run. The handler reads its state, then Answer
        ' closes the window so that Main returns.
        Answer(Of sRGBViewer)(Sub(f)
                                  seen = f.AnnotatedImage1
                                  caption = f.Text
                                  hint = seen.ttHint.GetToolTip(seen)
                              End Sub, Sub() Main.Main(New String() {imagePath}))
        Assert.Equal("sRGBViewer", caption)
        Assert.Contains("Shift-Z", hint)
        ' The assert shows that ImageSize stays at the 200 by 100 pixels written, even for this
        ' BMP.
        Assert.Equal(New Size(200, 100), seen.ImageSize)
        Assert.Equal(0, seen.AnnotationContainers.Count)
    End Sub

    <Fact> ' over http: the session id goes with every request
    Public Sub HttpUrisAndSessionIdLoadAndSave()
        ' Each run gets a fresh folder under WebRoot, which the server publishes at WebUrl, so
        ' logs and files from other runs cannot match.
        Dim folder As String = Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(Path.Combine(WebRoot, folder))
        WriteImage(Path.Combine(WebRoot, folder, "photo.png"), 200, 100)
        File.WriteAllText(Path.Combine(WebRoot, folder, "photo.svg"), Svg)
        Dim session As String = "s-" & folder
        Dim annotations As Integer = 0
        Answer(Of sRGBViewer)(Sub(f)
                                  annotations = f.AnnotatedImage1.AnnotationContainers.Item("Default").Annotations.Count
                                  f.AnnotatedImage1.AnnotationContainers.Item("Default").Annotations.Item("Annotation 1").LineWidth = 5
                                  f.btnSaveToWebserver.PerformClick()
                              End Sub, Sub() Main.Main(New String() {WebUrl & folder & "/photo.png", WebUrl & folder & "/photo.svg", session}))
        Assert.Equal(1, annotations)
        Assert.Contains("stroke-width=""5""", File.ReadAllText(Path.Combine(WebRoot, folder, "photo.svg")))
        ' Each log line reads "METHOD path status session=id". Assert.Contains on the array needs
        ' one whole line to match.
        Dim log As String() = File.ReadAllLines("/tmp/brirero-webserver/access.log")
        Assert.Contains("GET /" & folder & "/photo.png 200 session=" & session, log)
        Assert.Contains("GET /" & folder & "/photo.svg 200 session=" & session, log)
        Assert.Contains("PUT /" & folder & "/photo.svg 204 session=" & session, log)
    End Sub

    <Fact>
    Public Sub ToolbarZoomsInOutAndToOne()
        Dim viewer As sRGBViewer = NewViewer(WriteImage(Path.Combine(NewFolder(), "photo.png"), 200, 100))
        viewer.btnZoomPlus.PerformClick()
        ' At zoom 1.25, the 200-pixel image becomes a control 250 wide. Zoom is compared to 4
        ' decimals.
        Assert.Equal(1.25F, viewer.AnnotatedImage1.DisplayZoom, 4)
        Assert.Equal(250, viewer.AnnotatedImage1.Width)
        viewer.btnZoomPlus.PerformClick()
        viewer.btnZoomMin.PerformClick()
        Assert.Equal(1.25F, viewer.AnnotatedImage1.DisplayZoom, 4)
        viewer.btnZoom1.PerformClick()
        Assert.Equal(1.0F, viewer.AnnotatedImage1.DisplayZoom, 4)
    End Sub

    <Fact>
    Public Sub DrawButtonsStartCreationWithTheirPresets()
        Dim viewer As sRGBViewer = NewViewer(WriteImage(Path.Combine(NewFolder(), "photo.png"), 200, 100))
        Dim image As AnnotatedImage = viewer.AnnotatedImage1
        viewer.btnDrawClosedAnnotation.PerformClick()
        Assert.True(image.CreatingAnnotation)
        ' The first draw creates "Default" with alpha 64, because the image has no annotation
        ' file.
        Assert.Equal(64, image.AnnotationContainers.Item("Default").Color.A)
        Assert.True(image.AnnotationBeingCreated.CloseOnCreation)
        Assert.Equal(-1, image.AnnotationBeingCreated.MaximumNumberOfPointsOnCreation)
        ' Creation is cancelled before each next button, since DrawAnnotation ignores clicks while
        ' an annotation is being created.
        image.CancelInteractiveAnnotationCreation()

        viewer.btnDrawOpenAnnotation.PerformClick()
        Assert.False(image.AnnotationBeingCreated.CloseOnCreation)
        Assert.Equal(1, image.AnnotationBeingCreated.LineWidth)
        image.CancelInteractiveAnnotationCreation()

        viewer.btnDrawLineAnnotation.PerformClick()
        Assert.Equal(2, image.AnnotationBeingCreated.MaximumNumberOfPointsOnCreation)
        image.CancelInteractiveAnnotationCreation()

        Answer(Of Form)(Sub(f)
                            ' The InputBox form gets text in its first TextBox, and its OK button
                            ' is clicked.
                            FindAll(Of TextBox)(f)(0).Text = "Bridge"
                            Click(f, "OK")
                        End Sub, Sub() viewer.btnDrawTextAnnotation.PerformClick())
        Assert.Equal("Bridge", image.AnnotationBeingCreated.Text)
        Assert.Equal(1, image.AnnotationBeingCreated.MaximumNumberOfPointsOnCreation)
        Assert.Equal(0, image.AnnotationBeingCreated.LineWidth)
        ' "Annotation 1" despite three earlier draws shows that a cancelled creation leaves its
        ' key free.
        Assert.Equal("Annotation 1", image.AnnotationBeingCreated.Key)
    End Sub

    <Fact>
    Public Sub ColourAndSizesGoToNewAndSelectedAnnotations()
        Dim viewer As sRGBViewer = NewViewerWithAnnotation()
        Dim image As AnnotatedImage = viewer.AnnotatedImage1
        Dim existing As Annotation = image.AnnotationContainers.Item("Default").Annotations.Item("Annotation 1")
        image.SelectedItem = existing
        viewer.btnDrawColorGreen.PerformClick()
        ' Index 2 of {1,2,3,5,8} is 3. Index 3 of {0,3,5,7,9} is 7. Index 2 of {8,10,12,16,24} is
        ' 12.
        viewer.ddLineSize.DropDownItems(2).PerformClick()
        viewer.ddPointSize.DropDownItems(3).PerformClick()
        viewer.ddFontSize.DropDownItems(2).PerformClick()
        Assert.Equal(Color.Green, existing.Color)
        Assert.Equal(3, existing.LineWidth)
        Assert.Equal(7, existing.PointSize)
        Assert.Equal(12, existing.FontSize)

        viewer.btnDrawOpenAnnotation.PerformClick()
        Dim created As Annotation = image.AnnotationBeingCreated
        ' The new key is "Annotation 2" because the fixture already holds "Annotation 1".
        Assert.Equal("Annotation 2", created.Key)
        Assert.Equal(Color.Green, created.Color)
        Assert.Equal(3, created.LineWidth)
        Assert.Equal(7, created.PointSize)
        Assert.Equal(12, created.FontSize)
    End Sub

    <Fact>
    Public Sub RegionTransparencySetsTheContainersAlpha()
        Dim viewer As sRGBViewer = NewViewerWithAnnotation()
        Dim container As AnnotationContainer = viewer.AnnotatedImage1.AnnotationContainers.Item("Default")
        viewer.btnRegionTransparency75.PerformClick()
        ' 75 % transparency gives alpha 64, while red stays 255 from the fixture's #FF0000 fill.
        Assert.Equal(64, container.Color.A)
        Assert.Equal(255, container.Color.R)
        viewer.btnRegionTransparency0.PerformClick()
        Assert.Equal(255, container.Color.A)
        viewer.btnRegionTransparency100.PerformClick()
        Assert.Equal(0, container.Color.A)
    End Sub

    <Fact>
    Public Sub TrashDeletesTheSelectionAfterConfirmation()
        Dim viewer As sRGBViewer = NewViewerWithAnnotation()
        Dim image As AnnotatedImage = viewer.AnnotatedImage1
        image.SelectedItem = image.AnnotationContainers.Item("Default").Annotations.Item("Annotation 1")
        ' The delete asks once through a SkippableMessage, and OK confirms it.
        Dim asked As Integer = Answer(Of SkippableMessage)(Sub(f) Click(f, "OK"), Sub() viewer.btnTrash.PerformClick())
        Assert.Equal(1, asked)
        Assert.Equal(0, image.AnnotationContainers.Item("Default").Annotations.Count)
    End Sub

    <Fact> ' saving to a file
    Public Sub SaveWritesTheAnnotationsBesideTheImage()
        Dim imagePath As String = WriteImage(Path.Combine(NewFolder(), "photo.png"), 200, 100)
        Dim viewer As sRGBViewer = NewViewer(imagePath)
        viewer.btnDrawLineAnnotation.PerformClick()
        ' Points are added directly instead of by mouse, then creation is ended so the line
        ' becomes part of the container.
        viewer.AnnotatedImage1.AnnotationBeingCreated.Points.AddRange(New PointF() {New PointF(10, 10), New PointF(90, 40)})
        viewer.AnnotatedImage1.EndInteractiveAnnotationCreation()
        viewer.btnSaveToWebserver.PerformClick()
        Dim svgText As String = File.ReadAllText(Path.ChangeExtension(imagePath, ".svg"))
        ' The saved SVG lists points flat and comma-separated, in the same form as the fixture.
        Assert.Contains("points=""10,10,90,40""", svgText)
    End Sub

End Class
