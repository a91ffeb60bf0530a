' Two keyed collections built on NameObjectCollectionBase: MaskCollection holds Mask objects, and
' AnnotationContainerCollection holds the annotation containers of one AnnotatedImage and reads
' and writes them as an SVG-style XML document. Both raise a Changed event after each add, remove
' or clear. AnnotationContainerCollection also subscribes to each container it adds and re-raises
' that container's four change events as its own Friend events, so a listener needs only this
' collection. Load clears the collection and rebuilds it from a local file or an HTTP stream. Save
' writes it back the same way, and when the collection is empty it deletes the file or uploads an
' empty body.
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Drawing
Imports Brirero.Polygons
Imports System.Globalization

Public Class MaskCollection
    Inherits Specialized.NameObjectCollectionBase

    Default Public Shadows ReadOnly Property Item(ByVal key As String) As Mask
        Get
            Return CType(BaseGet(key), Mask)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Mask
        Get
            Return CType(BaseGet(index), Mask)
        End Get
    End Property

    ''' <summary>
    ''' BaseGet returns Nothing for a key that is not present, so a key whose stored value is
    ''' Nothing also reports False.
    ''' </summary>
    Public Function KeyExists(ByVal key As String) As Boolean
        If Item(key) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the first index whose item equals objMask under Mask's Equals, or -1.
    ''' </summary>
    Public Function ItemExists(ByVal objMask As Mask) As Integer
        For i As Integer = 0 To Me.Count - 1
            ' Object.Equals is True when both values are Nothing or the same reference, and
            ' otherwise calls Mask's Equals, so a Nothing argument matches only a Nothing entry.
            If Object.Equals(Me(i), objMask) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Gives the key of the first entry equal to value, or Nothing when no entry matches.
    ''' </summary>
    Public Function Key(ByVal value As Mask) As String
        Dim iIndex As Integer = ItemExists(value)
        If iIndex > -1 Then
            Return BaseGetKey(iIndex)
        End If
        Return Nothing
    End Function

    Public Overloads Sub Add(ByVal value As Mask, ByVal key As String)
        ' BaseAdd accepts duplicate keys, so a second Add with the same key appends a new entry,
        ' and the string indexer then returns only the first one.
        BaseAdd(key, value)
        ' The new entry is always appended, so Count - 1 is its index.
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, value, Me.Count - 1))
    End Sub

    Public Overloads Sub Add(ByVal annContainer As AnnotationContainer, ByVal width As Integer, ByVal heigth As Integer, ByVal key As String)
        ' Converts the container into a Mask of the given width and height and then takes the same
        ' path, including the Changed event.
        Me.Add(Mask.FromAnnotationContainer(annContainer, width, heigth), key)
    End Sub

    Public Overloads Sub Add(ByVal ann As Annotation, ByVal width As Integer, ByVal heigth As Integer, ByVal key As String)
        Me.Add(Mask.FromAnnotation(ann, width, heigth), key)
    End Sub

    Public Shadows Sub Remove(ByVal mask As Mask)
        ' Removes only the first equal entry, and raises Changed only when one was found.
        Dim iIndex As Integer = ItemExists(mask)
        If iIndex > -1 Then
            BaseRemoveAt(iIndex)
            RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted))
        End If
    End Sub

    Public Shadows Sub Remove(ByVal key As String)
        ' BaseRemove drops every entry with this key and does nothing if there is none; Changed is
        ' raised in both cases.
        BaseRemove(key)
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted))
    End Sub

    Public Shadows Sub Remove(ByVal index As Integer)
        ' BaseRemoveAt throws for an index out of range, so in that case no event is raised.
        BaseRemoveAt(index)
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted, index))
    End Sub

    Public Shadows Sub Clear()
        MyBase.BaseClear()
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemsDeleted))
    End Sub

    ''' <summary>
    ''' Visual Basic's For Each uses this public GetEnumerator, so loops over the collection walk it
    ''' by index through the enumerator below.
    ''' </summary>
    Public Shadows Function GetEnumerator() As MaskCollectionEnumerator
        Return New MaskCollectionEnumerator(Me)
    End Function


    ''' <summary>
    ''' Walks the collection by index. Count is read again on every MoveNext, so entries added or
    ''' removed during a loop change what is visited, and nothing detects the change.
    ''' </summary>
    Public Class MaskCollectionEnumerator
        Implements IEnumerator
        Private objMaskCollection As MaskCollection
        Private index As Integer = -1

        Public Sub New(ByVal objMaskCollection As MaskCollection)
            Me.objMaskCollection = objMaskCollection
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Valid only after MoveNext has returned True; at the starting index of -1 the
                ' indexer is called with -1.
                Return Me.objMaskCollection(index)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If (index < (Me.objMaskCollection.Count - 1)) Then
                index += 1
                Return True
            End If
            Return False
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            index = -1
        End Sub
    End Class

    Public Event Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
End Class

Public Class AnnotationContainerCollection
    Inherits Specialized.NameObjectCollectionBase

    ''' <summary>
    ''' The image that owns this collection; Add gives it to every container.
    ''' </summary>
    Private _annotatedImage As AnnotatedImage
    ''' <summary>
    ''' While True, Add, Remove and Clear skip raising Changed.
    ''' </summary>
    Private _updating As Boolean = False

    Public Sub New(ByVal annotatedImage As AnnotatedImage)
        _annotatedImage = annotatedImage
    End Sub

    Default Public Shadows ReadOnly Property Item(ByVal key As String) As AnnotationContainer
        Get
            Return CType(BaseGet(key), AnnotationContainer)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As AnnotationContainer
        Get
            Return CType(BaseGet(index), AnnotationContainer)
        End Get
    End Property

    Public Overloads Sub Add(ByVal value As AnnotationContainer, ByVal key As String)

        ' BaseRemove drops every entry with this key, so adding under an existing key replaces the
        ' old container and keys stay unique here.
        If KeyExists(key) Then BaseRemove(key)
        value._key = key
        value._annotatedImage = _annotatedImage
        ' Wire the container's events to the forwarders at the end of the class, so listeners on
        ' this collection hear about changes inside any container.
        AddHandler value.AnnotationChanged, AddressOf RaiseAnnotationChangedEvent
        AddHandler value.AnnotationCollectionChanged, AddressOf RaiseAnnotationCollectionChangedEvent
        AddHandler value.AnnotationPointCollectionChanged, AddressOf RaiseAnnotationPointCollectionChangedEvent
        AddHandler value.Changed, AddressOf RaiseAnnotationContainerChangedEvent
        ' The container is stored under value.Key, which is read after _key was set from the key
        ' argument.
        BaseAdd(value.Key, value)
        If Not _updating Then
            RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, value, Count - 1))
        End If
    End Sub

    Public Overloads Sub Add(ByVal bitmap As System.Drawing.Bitmap, ByVal scale As Single, ByVal key As String)
        ' Only indexed images are handled. An 8bpp image gives one container per used palette
        ' index, a 1bpp image gives one container, and any other pixel format adds nothing.
        Select Case bitmap.PixelFormat
            Case Imaging.PixelFormat.Format8bppIndexed
                Dim objColorPalette As Imaging.ColorPalette = bitmap.Palette
                Dim i As Integer
                Dim objBitmap1 As Bitmap
                For i = 0 To 255
                    ' The alpha byte converts to Boolean, so any palette entry with nonzero alpha
                    ' is processed and fully transparent entries are skipped.
                    If objColorPalette.Entries(i).A Then
                        objBitmap1 = Brirero.ImageProcessing.Image8.Extract(bitmap, i)
                        ' An index is skipped unless the extracted bitmap's pixel count is above
                        ' 1. Each kept index is added under key plus the index number, so key
                        ' "roi" and index 7 give "roi7".
                        If Brirero.ImageProcessing.Image1.CountPixels(objBitmap1) > 1 Then
                            Add(AnnotationContainer.FromImage(objBitmap1, scale), key & CStr(i))
                        End If
                    End If
                Next
            Case Imaging.PixelFormat.Format1bppIndexed
                Add(AnnotationContainer.FromImage(bitmap, scale), key)
            Case Else
        End Select
    End Sub

    Public Function KeyExists(ByVal key As String) As Boolean
        If Item(key) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overloads Sub Remove(ByVal container As AnnotationContainer)
        ' The container is detached from the image before removal by key, which also removes any
        ' other entry sharing that key.
        container._annotatedImage = Nothing
        Remove(container.Key)
    End Sub

    Public Overloads Sub Remove(ByVal key As String)
        BaseRemove(key)
        If Not _updating Then
            RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted))
        End If
    End Sub

    Public Overloads Sub Remove(ByVal index As Integer)
        BaseRemoveAt(index)
        If Not _updating Then
            RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted, index))
        End If
    End Sub

    Public Overloads Sub Clear()
        MyBase.BaseClear()
        If Not _updating Then
            RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemsDeleted))
        End If
    End Sub

    Friend Overloads Function Load(ByVal oUri As Uri) As Boolean
        Return Load(oUri, "")
    End Function

    Friend Overloads Function Load(ByVal oUri As Uri, ByVal sessionID As String) As Boolean
        Dim invariantFormat As Globalization.NumberFormatInfo = NumberFormatInfo.InvariantInfo
        Dim oSVGXMLDocument As New XmlDocument

        ' The collection is emptied first and no Changed event is raised for this, so any failed
        ' load below leaves the collection empty.
        BaseClear()
        If oUri.IsFile Then
            If IO.File.Exists(oUri.LocalPath) Then
                Try
                    Using objStreamReader As New IO.StreamReader(oUri.LocalPath)
                        Dim objXmlTextReader As New XmlTextReader(objStreamReader)
                        ' With no resolver, the DOCTYPE that Save writes does not make the reader
                        ' fetch the external DTD.
                        objXmlTextReader.XmlResolver = Nothing
                        oSVGXMLDocument.XmlResolver = Nothing
                        oSVGXMLDocument.Load(objXmlTextReader)
                    End Using
                Catch ex As Exception
                    ' Any read or XML parse error makes Load return False instead of throwing.
                    Return False
                End Try
            Else
                Return False
            End If
        Else
            Try
                ' Non-file URIs are read through SystemUtil's download stream with the session ID,
                ' and failures again return False.
                Using oStream As Stream = SystemUtil.GetHTTPDownloadStream(oUri, sessionID)
                    oSVGXMLDocument.XmlResolver = Nothing
                    oSVGXMLDocument.Load(oStream)
                End Using
            Catch ex As Exception
                Return False
            End Try
        End If

        ' Each top-level g element becomes one container keyed by its id. The XPath has no
        ' namespace, so it matches the element names exactly as Save writes them.
        For Each oGroup As XmlNode In oSVGXMLDocument.SelectNodes("/svg/g")
            Dim iRegionVisible As Integer
            Dim strID As String = oGroup.Attributes.GetNamedItem("id").Value
            ' fill must be "#RRGGBB"; WebColorToColor makes the color fully opaque.
            Dim oColor As Color = WebColorToColor(oGroup.Attributes.GetNamedItem("fill").Value)
            ' The opacity only decides RegionVisible here. For example, 0.5 * 255 = 127.5, which
            ' Math.Round makes 128, so the region is visible, while "0" gives 0 and a hidden
            ' region.
            iRegionVisible = Math.Round(Single.Parse(oGroup.Attributes.GetNamedItem("fill-opacity").Value, invariantFormat) * 255)
            Dim oContainer As New AnnotationContainer(oColor)
            ' The container is added before its visibility and text are set, so the Changed event
            ' for it fires first.
            Add(oContainer, strID)
            If iRegionVisible > 0 Then
                oContainer.RegionVisible = True
            Else
                oContainer.RegionVisible = False
            End If
            ' A missing title gives "" rather than Nothing.
            oContainer.Text = GetSVGText(oGroup, "title")
            For Each oAnn As XmlNode In oGroup.SelectNodes("g")
                Dim oAnnotation As New Annotation
                oAnnotation.Text = GetSVGText(oAnn, "title")
                ' This XPath is case-sensitive and matches the "Marker" element that Save writes;
                ' with no marker, PointSize is 0.
                Dim oDefs As XmlNode = oAnn.SelectSingleNode("./defs/Marker")
                If Not oDefs Is Nothing Then
                    oAnnotation.PointSize = Integer.Parse(oDefs.Attributes.GetNamedItem("marker-height").Value)
                Else
                    oAnnotation.PointSize = 0
                End If
                Dim oLine As XmlNode = oAnn.SelectSingleNode("polyline")
                ' Each nested g becomes an annotation only if it has a polyline; without one, the
                ' annotation is built and then dropped.
                If Not oLine Is Nothing Then
                    strID = oLine.Attributes.GetNamedItem("id").Value
                    Dim fLineWidth As String = oLine.Attributes.GetNamedItem("stroke-width").Value
                    oColor = WebColorToColor(oLine.Attributes.GetNamedItem("stroke").Value)
                    oAnnotation.Color = oColor
                    ' The annotation is stored under the polyline's id, and its line width and
                    ' points are filled in after it joins the container.
                    oContainer.Annotations.Add(oAnnotation, strID)
                    oAnnotation.LineWidth = fLineWidth
                    Dim oPointList As XmlNode = oLine.Attributes.GetNamedItem("points")
                    If Not oPointList Is Nothing Then
                        Dim strPoints As String = oPointList.Value
                        strPoints = strPoints.Trim()
                        ' Points are read as a flat comma-separated list of x and y values in
                        ' invariant culture.
                        Dim strPts() As String = strPoints.Split(",")
                        ' An odd count drops the last value. For example, "1,2,3,4,5" keeps four
                        ' values, giving points (1,2) and (3,4). An empty attribute splits to one
                        ' empty string, which is cut to zero values, so no points are added.
                        If (strPts.Length Mod 2) Then ReDim Preserve strPts(strPts.Length - 2)
                        Dim pts((strPts.Length \ 2) - 1) As PointF
                        Dim i As Integer
                        For i = 0 To strPts.Length - 1 Step 2
                            pts(i \ 2).X = Single.Parse(strPts(i), invariantFormat)
                            pts(i \ 2).Y = Single.Parse(strPts(i + 1), invariantFormat)
                        Next
                        oAnnotation.Points.AddRange(pts)
                    End If
                End If
            Next
        Next
        Return True
    End Function

    Friend Overloads Sub Save(ByVal oUri As Uri)
        Save(oUri, "")
    End Sub

    Friend Overloads Sub Save(ByVal oUri As Uri, ByVal sessionID As String)
        Dim invariantFormat As Globalization.NumberFormatInfo = NumberFormatInfo.InvariantInfo
        ' Count converts to Boolean, so any nonzero count writes a document, and an empty
        ' collection takes the delete path at the end.
        If Me.Count Then
            Dim oHTTPUploadRequest As HttpWebRequest = Nothing
            Dim oSVGXMLFile As XmlTextWriter
            If oUri.IsFile Then
                ' A local URI is written straight to its path, replacing any existing file. Other
                ' URIs write into the body of the upload request from SystemUtil.
                oSVGXMLFile = New XmlTextWriter(oUri.LocalPath, Encoding.UTF8)
            Else
                oHTTPUploadRequest = SystemUtil.GetHTTPUploadRequest(oUri, sessionID)
                oSVGXMLFile = New XmlTextWriter(oHTTPUploadRequest.GetRequestStream, Encoding.UTF8)
            End If
            ' False writes standalone="no" in the XML declaration, which goes with the external
            ' DOCTYPE that follows.
            oSVGXMLFile.WriteStartDocument(False)
            oSVGXMLFile.WriteDocType("svg", Nothing, "http://www.w3.org/Graphics/SVG/1.1/DTD/svg11.dtd", Nothing)

            oSVGXMLFile.WriteStartElement("svg")

            Dim oAnnotationContainer As AnnotationContainer
            Dim oAnnotation As Annotation
            ' This For Each uses the custom enumerator, so containers are written in index order.
            For Each oAnnotationContainer In Me
                oSVGXMLFile.WriteStartElement("g")
                oSVGXMLFile.WriteAttributeString("id", oAnnotationContainer.Key)
                oSVGXMLFile.WriteAttributeString("fill", ColorToWebColor(oAnnotationContainer.Color))
                oSVGXMLFile.WriteAttributeString("fill-rule", "evenodd")
                If oAnnotationContainer.RegionVisible Then
                    ' The container's alpha is written as a fraction in invariant culture; for
                    ' example, A = 255 gives "1". Load turns any value above zero back into a
                    ' visible region.
                    oSVGXMLFile.WriteAttributeString("fill-opacity", (oAnnotationContainer.Color.A / 255).ToString(invariantFormat))
                Else
                    oSVGXMLFile.WriteAttributeString("fill-opacity", "0")
                End If
                ' Load sets Text to "" when a title is missing, so after a load every container
                ' writes a title here.
                If Not oAnnotationContainer.Text Is Nothing Then
                    oSVGXMLFile.WriteElementString("title", oAnnotationContainer.Text)
                    If oAnnotationContainer.Annotations.Count > 0 AndAlso oAnnotationContainer.Annotations(0).Points.Count > 0 Then
                        ' The label is placed at the first point of the first annotation, and only
                        ' when such a point exists.
                        AddSVGText(oSVGXMLFile, oAnnotationContainer.Text, oAnnotationContainer.Annotations(0).Points(0), 12, oAnnotationContainer.Color, invariantFormat)
                    End If
                End If

                For Each oAnnotation In oAnnotationContainer.Annotations
                    oSVGXMLFile.WriteStartElement("g")
                    ' The marker id is the annotation key prefixed with "M", and the polyline's
                    ' marker attribute below refers to this same id.
                    Dim strPointID As String = "M" + oAnnotation.Key
                    If oAnnotation.PointSize > 0 Then
                        oSVGXMLFile.WriteStartElement("defs")
                        oSVGXMLFile.WriteStartElement("Marker")
                        oSVGXMLFile.WriteAttributeString("id", strPointID)
                        oSVGXMLFile.WriteAttributeString("markerUnits", "strokeWidth")
                        oSVGXMLFile.WriteAttributeString("orient", "auto")
                        oSVGXMLFile.WriteAttributeString("marker-height", oAnnotation.PointSize.ToString())
                        oSVGXMLFile.WriteAttributeString("marker-width", oAnnotation.PointSize.ToString())
                        oSVGXMLFile.WriteStartElement("path")
                        ' The marker path is a square of side PointSize; PointSize 4 gives "M 0 0
                        ' L 0 4 4 4 4 0 z".
                        oSVGXMLFile.WriteAttributeString("d", "M 0 0 L 0 " & oAnnotation.PointSize & " " & oAnnotation.PointSize & " " & oAnnotation.PointSize & " " & oAnnotation.PointSize & " 0 z")
                        oSVGXMLFile.WriteEndElement()
                        oSVGXMLFile.WriteEndElement()
                        oSVGXMLFile.WriteEndElement()
                    End If
                    If Not oAnnotation.Text Is Nothing Then
                        oSVGXMLFile.WriteElementString("title", oAnnotation.Text)
                        If oAnnotation.Points.Count > 0 Then
                            AddSVGText(oSVGXMLFile, oAnnotation.Text, oAnnotation.Points(0), 12, oAnnotation.Color, invariantFormat)
                        End If
                    End If
                    oSVGXMLFile.WriteStartElement("polyline")
                    oSVGXMLFile.WriteAttributeString("id", oAnnotation.Key)
                    oSVGXMLFile.WriteAttributeString("stroke", ColorToWebColor(oAnnotation.Color))
                    ' Load reads this value back as a string, and the polyline id written next
                    ' becomes the annotation key on load.
                    oSVGXMLFile.WriteAttributeString("stroke-width", oAnnotation.LineWidth.ToString())
                    If oAnnotation.PointSize > 0 Then
                        oSVGXMLFile.WriteAttributeString("marker", "url(#" & strPointID & ")")
                    End If
                    Dim strPointList As String = ""
                    Dim oPt As PointF
                    For Each oPt In oAnnotation.Points
                        ' Every coordinate is followed by a comma, so points (1.5,2) and (3,4)
                        ' build "1.5,2,3,4," before the trailing comma is cut below.
                        strPointList += oPt.X.ToString(invariantFormat) & "," & oPt.Y.ToString(invariantFormat) & ","
                    Next
                    ' An annotation with no points gets no points attribute, and Load then adds no
                    ' points for it.
                    If strPointList.Length > 0 Then
                        strPointList = strPointList.Substring(0, strPointList.Length - 1)
                        oSVGXMLFile.WriteAttributeString("points", strPointList)
                    End If
                    oSVGXMLFile.WriteEndElement()
                    oSVGXMLFile.WriteEndElement()
                Next
                oSVGXMLFile.WriteEndElement()
            Next
            oSVGXMLFile.WriteEndElement()
            oSVGXMLFile.WriteEndDocument()
            ' Closing the writer finishes the request body; only after that does GetResponse send
            ' the upload and wait for the server's reply.
            oSVGXMLFile.Close()
            If Not oUri.IsFile Then oHTTPUploadRequest.GetResponse().Close()
        Else
            If oUri.IsFile Then
                Dim strFileName As String = oUri.LocalPath
                ' Saving an empty collection to a file removes the file instead of writing an
                ' empty SVG.
                If File.Exists(strFileName) Then File.Delete(strFileName)
            Else
                Dim objWebClient As New WebClient()
                ' The session travels as a SessionID cookie, the same way SystemUtil's calls get
                ' it from the sessionID argument.
                If Not String.IsNullOrEmpty(sessionID) Then objWebClient.Headers.Add(HttpRequestHeader.Cookie, "SessionID=" & sessionID)
                Dim strBindMethod As String = "PUT"
                ' A URI with a query string is sent with POST, and without one with PUT.
                If oUri.Query.Length > 0 Then strBindMethod = "POST"
                ' Opening and closing the write stream at once uploads an empty body in place of
                ' the document.
                Dim writeStream As Stream = objWebClient.OpenWrite(oUri.ToString(), strBindMethod)
                writeStream.Close()
            End If
        End If
    End Sub


    Private Function GetSVGText(ByVal oParent As XmlNode, ByVal strName As String) As String
        ' XmlNode.Item returns the first child element with this name; "" is returned when there
        ' is none.
        Dim oNode As XmlNode = oParent.Item(strName)
        If oNode Is Nothing Then
            Return ""
        Else
            Return oNode.InnerText
        End If
    End Function

    ''' <summary>
    ''' Writes a visible text label in the given color at the given point. Load reads only title
    ''' elements, so these labels are not read back.
    ''' </summary>
    Private Sub AddSVGText(ByVal SVGXMLFile As XmlTextWriter, ByVal strText As String, ByVal oPt As PointF, ByVal iFontSize As Integer, ByVal oColor As Color, ByVal numberFormat As Globalization.NumberFormatInfo)
        SVGXMLFile.WriteStartElement("text")
        SVGXMLFile.WriteAttributeString("x", oPt.X.ToString(numberFormat))
        SVGXMLFile.WriteAttributeString("y", oPt.Y.ToString(numberFormat))
        SVGXMLFile.WriteAttributeString("font-family", "Verdana")
        SVGXMLFile.WriteAttributeString("font-size", iFontSize.ToString())
        SVGXMLFile.WriteAttributeString("fill", ColorToWebColor(oColor))
        SVGXMLFile.WriteAttributeString("fill-opacity", "1")
        SVGXMLFile.WriteAttributeString("stroke", ColorToWebColor(oColor))
        SVGXMLFile.WriteString(strText)
        SVGXMLFile.WriteEndElement()
    End Sub

    Private Function ColorToWebColor(ByVal oColor As Color) As String
        ' Only the RGB bits are kept, so alpha is lost. Hex omits leading zeros, so the loop pads
        ' to six digits: an ARGB of FF0010FF masks to 10FF, which is padded to "#0010FF".
        Dim strColor As String = Hex(oColor.ToArgb() And &HFFFFFF)
        While strColor.Length < 6
            strColor = "0" & strColor
        End While
        strColor = "#" + strColor
        Return strColor
    End Function

    Private Function WebColorToColor(ByVal strColor As String) As Color
        ' The leading '#' is replaced by "FF", so "#0010FF" becomes "FF0010FF" and the result is
        ' always opaque.
        strColor = "FF" & strColor.Substring(1)
        ' With HexNumber, eight digits fill all 32 bits, so values starting with FF parse as
        ' negative Integers, which is the ARGB layout FromArgb expects.
        Dim iCol As Integer = Integer.Parse(strColor, Globalization.NumberStyles.HexNumber)
        Return Color.FromArgb(iCol)
    End Function

    ''' <summary>
    ''' Visual Basic's For Each, including the one in Save, uses this enumerator instead of the base
    ''' class's key enumerator, so loop items are containers, not keys.
    ''' </summary>
    Public Shadows Function GetEnumerator() As AnnotationContainerCollectionEnumerator
        Return New AnnotationContainerCollectionEnumerator(Me)
    End Function

    Public Class AnnotationContainerCollectionEnumerator
        Implements IEnumerator
        Private objAnnotationContainerCollection As AnnotationContainerCollection
        Private index As Integer = -1

        Public Sub New(ByVal objAnnotationContainerCollection As AnnotationContainerCollection)
            Me.objAnnotationContainerCollection = objAnnotationContainerCollection
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Valid only after MoveNext has returned True; each read goes through the integer
                ' indexer, so an entry replaced at that index is seen at once.
                Return Me.objAnnotationContainerCollection(index)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Count is read on every call, so removing entries during a loop shifts which
            ' containers are visited.
            If (index < (Me.objAnnotationContainerCollection.Count - 1)) Then
                index += 1
                Return True
            End If
            Return False
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            index = -1
        End Sub
    End Class

    Friend Event Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Friend Event AnnotationCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Friend Event AnnotationChanged(ByVal sender As Object)
    Friend Event AnnotationContainerChanged(ByVal sender As Object)
    Friend Event AnnotationPointCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

    ''' <summary>
    ''' Each forwarder passes the original sender, the container or item that changed, unchanged, so
    ''' listeners see the source of the change rather than this collection.
    ''' </summary>
    Private Sub RaiseAnnotationChangedEvent(ByVal sender As Object)
        RaiseEvent AnnotationChanged(sender)
    End Sub

    Private Sub RaiseAnnotationContainerChangedEvent(ByVal sender As Object)
        RaiseEvent AnnotationContainerChanged(sender)
    End Sub

    ''' <summary>
    ''' The event args from the container are passed on as they are, so index and item details still
    ''' refer to the container's inner collection.
    ''' </summary>
    Private Sub RaiseAnnotationCollectionChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
        RaiseEvent AnnotationCollectionChanged(sender, e)
    End Sub

    Private Sub RaiseAnnotationPointCollectionChangedEvent(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
        RaiseEvent AnnotationPointCollectionChanged(sender, e)
    End Sub

End Class
