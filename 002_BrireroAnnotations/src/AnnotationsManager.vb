' Shows an annotated image's annotation containers (each with its annotations) and its masks as a
' tree with two roots, and keeps that tree in step with the image. The constructor builds the
' roots, tagging them with the image's two collections. The image's change events reach
' SynchronizeTree on the UI thread, which reconciles the child nodes against those collections.
' Selection flows both ways, guarded by the bUISelectEvent and buildingTree flags, while
' drag-drop, menu, key and double-click handlers dispatch on each node's Tag type. Closing hides
' the form rather than disposing it.
Imports Brirero.Polygons

Partial Class AnnotationsManager
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' bUISelectEvent lets AfterSelect pass a node's item to the image only during a user-driven
    ''' selection; buildingTree blocks that while SynchronizeTree or CreateRootNodes changes the
    ''' tree in code.
    ''' </summary>
    Private bUISelectEvent As Boolean = False, buildingTree As Boolean = False
    Private masksRootNode As TreeNode
    Private annotationsRootNode As TreeNode
    Private WithEvents annotatedImage As AnnotatedImage
    Public Sub New(ByVal annotatedImage As AnnotatedImage)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        Me.annotatedImage = annotatedImage
        AddHandler Me.Closing, AddressOf Me.CancelClose
        Me.CreateRootNodes()
        ' Before the form is first shown Visible is False, so this call returns at once; the first
        ' real fill comes from VisibleChanged.
        Me.SynchronizeTree()
    End Sub
    ''' <summary>
    ''' Cancelling the close keeps this instance and its tree alive, and hiding it means the next
    ''' VisibleChanged to True triggers a resync.
    ''' </summary>
    Protected Sub CancelClose(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Me.Visible = False
        e.Cancel = True
    End Sub
    Private Sub CreateRootNodes()
        Me.buildingTree = True
        Me.AnnotationsTree.BeginUpdate()
        Try
            Me.AnnotationsTree.AllowDrop = True
            Me.annotationsRootNode = New TreeNode("Annotations")
            Me.annotationsRootNode.SelectedImageIndex = 2
            Me.annotationsRootNode.ImageIndex = 2
            ' Each root's Tag holds the collection itself, so drag-drop, menus and delete
            ' recognise the roots by Tag type: AnnotationContainerCollection for this root,
            ' MaskCollection for the other.
            Me.annotationsRootNode.Tag = Me.annotatedImage.AnnotationContainers
            Me.AnnotationsTree.Nodes.Add(Me.annotationsRootNode)

            Me.masksRootNode = New TreeNode("Masks")
            Me.masksRootNode.SelectedImageIndex = 2
            Me.masksRootNode.ImageIndex = 2
            Me.masksRootNode.Tag = Me.annotatedImage.Masks
            Me.AnnotationsTree.Nodes.Add(Me.masksRootNode)
        Catch ex As Exception
        End Try
        ' Placed after the Try so it runs even when a step threw, because the Catch swallows the
        ' exception; the tree repaints and buildingTree is cleared either way.
        Me.AnnotationsTree.EndUpdate()
        Me.buildingTree = False
    End Sub
    ''' <summary>
    ''' Reconciles the annotations branch in place, so surviving nodes keep their expanded state.
    ''' The masks branch is rebuilt from scratch. While the form is hidden nothing happens, and
    ''' VisibleChanged catches up later.
    ''' </summary>
    Private Sub SynchronizeTree()
        If Me.Visible Then
            Dim selectedItem As Object = Me.annotatedImage.SelectedItem
            Me.buildingTree = True
            Me.AnnotationsTree.BeginUpdate()
            Try
                Dim cNode As TreeNode, container As AnnotationContainer, annotation As Annotation
                ' Loops over an ArrayList copy because nodes are removed inside the loop, and
                ' removing from the live TreeNodeCollection while enumerating it would break the
                ' enumeration.
                For Each cNode In New ArrayList(annotationsRootNode.Nodes)
                    container = CType(cNode.Tag, AnnotationContainer)
                    ' A container node whose key is gone is dropped with all its children.
                    ' Otherwise its annotation children are pruned by key, so an annotation that
                    ' was moved away disappears from this container.
                    If Me.annotatedImage.AnnotationContainers.KeyExists(container.Key) Then
                        cNode.Tag = container
                        Dim node As TreeNode
                        For Each node In New ArrayList(cNode.Nodes)
                            annotation = CType(node.Tag, Annotation)
                            If Not container.Annotations.KeyExists(annotation.Key) Then
                                cNode.Nodes.Remove(node)
                            End If
                        Next
                    Else
                        annotationsRootNode.Nodes.Remove(cNode)
                    End If
                Next
                ' This second pass adds nodes only for keys that have none yet. Example: if
                ' container "A" holds a1 and a2 but the tree shows only a1, then a2 is added and
                ' a1 is left untouched.
                For Each container In Me.annotatedImage.AnnotationContainers
                    If Not annotationsRootNode.Nodes.ContainsKey(container.Key) Then
                        ' Nodes.Add(key, text) sets the node's Name to the key, which is what the
                        ' ContainsKey and Item(key) lookups here match on.
                        cNode = annotationsRootNode.Nodes.Add(container.Key, container.Key)
                        cNode.Tag = container
                        cNode.ImageIndex = 1
                        cNode.SelectedImageIndex = 1
                        ' The image's current selection is applied only to newly created nodes;
                        ' existing nodes leave the tree's selection as it is.
                        If Object.Equals(selectedItem, container) Then
                            AnnotationsTree.SelectedNode = cNode
                        End If
                    Else
                        cNode = annotationsRootNode.Nodes.Item(container.Key)
                    End If
                    For Each annotation In container.Annotations
                        If Not cNode.Nodes.ContainsKey(annotation.Key) Then
                            Dim node As TreeNode = cNode.Nodes.Add(annotation.Key, annotation.Key)
                            node.Tag = annotation
                            If Object.Equals(selectedItem, annotation) Then
                                AnnotationsTree.SelectedNode = node
                            End If
                        End If
                    Next
                Next
                Dim index As Integer
                ' Mask nodes get no Name, only the key as their text, so this branch cannot be
                ' reconciled by key and is cleared each time instead.
                Me.masksRootNode.Nodes.Clear()
                For index = 0 To Me.annotatedImage.Masks.Count - 1
                    ' Relies on Keys(index) and Masks(index) referring to the same entry.
                    Dim mask As New TreeNode(Me.annotatedImage.Masks.Keys(index))
                    mask.Tag = Me.annotatedImage.Masks(index)
                    Me.masksRootNode.Nodes.Add(mask)
                Next
                Me.masksRootNode.Expand()
            Catch ex As Exception
            End Try
            Me.AnnotationsTree.EndUpdate()
            Me.buildingTree = False
        End If
    End Sub
    ''' <summary>
    ''' Image events may be raised off the UI thread. Invoke runs SynchronizeTree on the UI thread
    ''' and blocks the raising thread until it finishes.
    ''' </summary>
    Private Sub InvokeSynchronizeTree()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf Me.SynchronizeTree))
        Else
            Me.SynchronizeTree()
        End If
    End Sub
    Private Sub annotatedImage_Updated(ByVal sender As Object) Handles annotatedImage.Updated
        Me.InvokeSynchronizeTree()
    End Sub
    Private Sub annotatedImage_CollectionsChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles annotatedImage.AnnotationContainerCollectionChanged, _
                                                                      annotatedImage.AnnotationCollectionChanged, _
                                                                      annotatedImage.MaskCollectionChanged
        Me.InvokeSynchronizeTree()
    End Sub
    ''' <summary>
    ''' Searches only annotation nodes, the grandchildren of Nodes(0), which is the annotations root
    ''' because it was added first. Containers and masks are never matched here. Exit For leaves
    ''' only the inner loop, so the outer loop still visits the remaining containers.
    ''' </summary>
    Private Sub annotatedImage_AnnotationItemSelected(ByVal item As Object) Handles annotatedImage.ItemSelected
        Me.bUISelectEvent = False

        If (Me.AnnotationsTree.GetNodeCount(False) > 0 And Not item Is Nothing) Then
            Dim node As TreeNode
            For Each node In Me.AnnotationsTree.Nodes(0).Nodes
                Dim child As TreeNode
                For Each child In node.Nodes
                    If Object.Equals(child.Tag, item) Then
                        child.EnsureVisible()
                        Me.AnnotationsTree.SelectedNode = child
                        Exit For
                    End If
                Next
            Next
        End If
        ' Left True afterwards, so the next AfterSelect outside a rebuild forwards its node to the
        ' image and then clears the flag.
        Me.bUISelectEvent = True
    End Sub
    Private Sub AnnotationsTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles AnnotationsTree.AfterSelect
        If Not Me.buildingTree And Me.bUISelectEvent Then
            Dim node As TreeNode = e.Node
            ' Any other Tag (the collection on a root node) clears the image's selection.
            If TypeOf node.Tag Is Annotation Or TypeOf node.Tag Is AnnotationContainer Or TypeOf node.Tag Is Mask Then
                Me.annotatedImage.SelectedItem = node.Tag
            Else
                Me.annotatedImage.SelectedItem = Nothing
            End If
            ' Cleared so that each user action forwards at most one selection.
            Me.bUISelectEvent = False
        End If
    End Sub
    ''' <summary>
    ''' Selects the node under the pointer for any button, including right-clicks before the menu.
    ''' Because the flag is True while SelectedNode is set, AfterSelect forwards that node to the
    ''' image.
    ''' </summary>
    Private Sub AnnotationsTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AnnotationsTree.MouseDown
        Me.bUISelectEvent = True
        Dim node As TreeNode = Me.AnnotationsTree.GetNodeAt(e.X, e.Y)
        Me.AnnotationsTree.SelectedNode = node
        Me.bUISelectEvent = False
    End Sub
    Private Sub AnnotationsTree_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AnnotationsTree.MouseUp
        ' The menu shows once the click is over, so that the tree does not keep its pressed state.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.ShowNodeMenu(Me.AnnotationsTree.GetNodeAt(e.X, e.Y), New Point(e.X, e.Y))
        End If
    End Sub
    ''' <summary>
    ''' Checked on every activation: the tree stays disabled while the image has no bitmap.
    ''' </summary>
    Private Sub AnnotationsManager_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Me.annotatedImage.Bitmap Is Nothing Then
            Me.AnnotationsTree.Enabled = False
        Else
            Me.AnnotationsTree.Enabled = True
        End If
    End Sub
    Private Sub AnnotationsTree_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnnotationsTree.DoubleClick
        Me.ShowSelectedNodeProperties()
    End Sub
    ''' <summary>
    ''' Only annotations, masks and containers start a Move drag; the roots start a drag whose only
    ''' allowed effect is None.
    ''' </summary>
    Private Sub AnnotationsTree_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles AnnotationsTree.ItemDrag
        Dim node As TreeNode = CType(e.Item, TreeNode)
        If TypeOf node.Tag Is Annotation Or TypeOf node.Tag Is Mask Or TypeOf node.Tag Is AnnotationContainer Then
            Me.DoDragDrop(e.Item, Windows.Forms.DragDropEffects.Move)
        Else
            Me.DoDragDrop(e.Item, Windows.Forms.DragDropEffects.None)
        End If
    End Sub

    Private Sub AnnotationsTree_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles AnnotationsTree.DragDrop
        Dim moveToNode As TreeNode, moveFromNode As TreeNode
        ' Drag coordinates are in screen space and must be converted to the tree's client space
        ' before GetNodeAt.
        moveToNode = Me.AnnotationsTree.GetNodeAt(Me.AnnotationsTree.PointToClient(New Point(e.X, e.Y)))
        ' The drag payload is the dragged TreeNode itself, as passed to DoDragDrop in ItemDrag.
        moveFromNode = CType(e.Data.GetData(GetType(TreeNode)), TreeNode)
        If moveToNode Is Nothing OrElse moveFromNode Is Nothing Then
            Exit Sub
        End If
        If TypeOf moveFromNode.Tag Is Mask Then
            If TypeOf moveToNode.Tag Is AnnotationContainerCollection Then
                Me.annotatedImage.Updating = True
                Dim mask As Mask, key As String, zoomFactor As Single
                mask = CType(moveFromNode.Tag, Mask)
                ' The key is read before the mask is removed, and the new container reuses it.
                key = Me.annotatedImage.Masks.Key(mask)
                ' Both widths are Integers, but "/" divides in floating point. Example: an
                ' 800-pixel image and a 300-pixel mask give 2.666…, stored as a Single.
                zoomFactor = Me.annotatedImage.Bitmap.Width / mask.Bitmap.Width
                Me.annotatedImage.AnnotationContainers.Add(mask.Bitmap, zoomFactor, key)
                Me.annotatedImage.Masks.Remove(key)
                Me.annotatedImage.Updating = False
            End If
        ElseIf TypeOf moveFromNode.Tag Is Annotation Then
            Dim annotation As Annotation
            annotation = CType(moveFromNode.Tag, Annotation)
            If TypeOf moveToNode.Tag Is AnnotationContainer Then
                Dim container As AnnotationContainer
                container = CType(moveToNode.Tag, AnnotationContainer)
                ' The annotation is moved under its own key: first removed from its current
                ' container, then added to the target. Dropping it on the container it is already
                ' in removes and re-adds it there.
                annotation.AnnotationContainer.Annotations.Remove(annotation.Key)
                container.Annotations.Add(annotation, annotation.Key)
            ElseIf TypeOf moveToNode.Tag Is MaskCollection Then
                Me.annotatedImage.Updating = True
                ' The mask is built at the image bitmap's full size from the annotation and takes
                ' the annotation's key. The annotation is then removed from its container by
                ' object, not by key.
                Me.annotatedImage.Masks.Add(annotation, Me.annotatedImage.Bitmap.Width, Me.annotatedImage.Bitmap.Height, annotation.Key)
                annotation.AnnotationContainer.Annotations.Remove(annotation)
                Me.annotatedImage.Updating = False
            End If
        ElseIf TypeOf moveFromNode.Tag Is AnnotationContainer Then
            Dim container As AnnotationContainer
            container = CType(moveFromNode.Tag, AnnotationContainer)
            If TypeOf moveToNode.Tag Is MaskCollection Then
                Me.annotatedImage.Updating = True
                ' A whole container becomes one mask under the container's key, and the container
                ' is then removed from the image.
                Me.annotatedImage.Masks.Add(container, Me.annotatedImage.Bitmap.Width, Me.annotatedImage.Bitmap.Height, container.Key)
                Me.annotatedImage.AnnotationContainers.Remove(container)
                Me.annotatedImage.Updating = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the pairs DragDrop acts on: mask onto the annotations root, annotation onto a
    ''' container or the masks root, container onto the masks root. When the dragged node is a root,
    ''' Effect is left unchanged.
    ''' </summary>
    Private Sub AnnotationsTree_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles AnnotationsTree.DragOver
        Dim moveToNode As TreeNode, moveFromNode As TreeNode
        moveToNode = Me.AnnotationsTree.GetNodeAt(Me.AnnotationsTree.PointToClient(New Point(e.X, e.Y)))
        moveFromNode = CType(e.Data.GetData(GetType(TreeNode)), TreeNode)
        If moveToNode Is Nothing OrElse moveFromNode Is Nothing Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        If TypeOf moveFromNode.Tag Is Mask Then
            If TypeOf moveToNode.Tag Is AnnotationContainerCollection Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        ElseIf TypeOf moveFromNode.Tag Is Annotation Then
            If TypeOf moveToNode.Tag Is AnnotationContainer Or TypeOf moveToNode.Tag Is MaskCollection Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        ElseIf TypeOf moveFromNode.Tag Is AnnotationContainer Then
            If TypeOf moveToNode.Tag Is MaskCollection Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delete and Enter reach the same actions as the menu items and the double-click.
    ''' </summary>
    Private Sub AnnotationsTree_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles AnnotationsTree.KeyDown
        Select Case e.KeyCode
            Case Keys.Delete
                Me.DeleteSelectedNode()
            Case Keys.Enter
                Me.ShowSelectedNodeProperties()
        End Select
    End Sub
    Private Sub ShowSelectedNodeProperties()
        ' Properties are not opened while the image is creating an annotation, and masks and root
        ' nodes have none.
        If Not Me.annotatedImage.CreatingAnnotation AndAlso Me.AnnotationsTree.SelectedNode IsNot Nothing Then
            If TypeOf Me.AnnotationsTree.SelectedNode.Tag Is Annotation Then
                Me.annotatedImage.SetAnnotationProperties(CType(Me.AnnotationsTree.SelectedNode.Tag, Annotation))
            ElseIf TypeOf Me.AnnotationsTree.SelectedNode.Tag Is AnnotationContainer Then
                Me.annotatedImage.SetAnnotationContainerProperties(CType(Me.AnnotationsTree.SelectedNode.Tag, AnnotationContainer))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Disabled annotations, containers and masks get no menu. The node's item becomes the image's
    ''' SelectedItem before the menu shows, so menu commands act on that item.
    ''' </summary>
    Private Sub ShowNodeMenu(ByVal node As TreeNode, ByVal pt As Point)
        If Not node Is Nothing Then
            Dim menu As ContextMenu
            menu = Nothing
            If TypeOf node.Tag Is Annotation Then
                Dim annotation As Annotation = CType(node.Tag, Annotation)
                If annotation.Enabled Then
                    menu = Me.annotatedImage.annotationMenu
                End If
            ElseIf TypeOf node.Tag Is AnnotationContainer Then
                Dim container As AnnotationContainer = CType(node.Tag, AnnotationContainer)
                If container.Enabled Then
                    menu = Me.annotatedImage.annotationContainerMenu
                End If
            ElseIf TypeOf node.Tag Is Mask Then
                Dim mask As Mask = CType(node.Tag, Mask)
                If mask.Enabled Then
                    menu = Me.annotatedImage.MaskMenu
                End If
            ElseIf TypeOf node.Tag Is MaskCollection Then
                menu = Me.annotatedImage.MasksMenu
            ElseIf TypeOf node.Tag Is AnnotationContainerCollection Then
                menu = Me.annotatedImage.imageMenu
            End If
            If Not menu Is Nothing Then
                Me.annotatedImage.SelectedItem = node.Tag
                menu.Show(Me, pt)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Annotations, containers and the annotations root go through the image's Confirm methods. A
    ''' mask is removed directly, and the masks root clears every mask, both without those methods.
    ''' </summary>
    Private Sub DeleteSelectedNode()
        If Not Me.AnnotationsTree.SelectedNode Is Nothing Then
            Dim node As TreeNode = Me.AnnotationsTree.SelectedNode
            If TypeOf node.Tag Is Annotation Then
                Dim annotation As Annotation = CType(node.Tag, Annotation)
                If annotation.Enabled Then Me.annotatedImage.ConfirmDeleteAnnotation(Nothing, annotation)
            ElseIf TypeOf node.Tag Is AnnotationContainer Then
                Dim container As AnnotationContainer = CType(node.Tag, AnnotationContainer)
                If container.Enabled Then Me.annotatedImage.ConfirmDeleteAnnotationContainer(Nothing, container)
            ElseIf TypeOf node.Tag Is Mask Then
                Dim mask As Mask = CType(node.Tag, Mask)
                If mask.Enabled Then Me.annotatedImage.Masks.Remove(mask)
            ElseIf TypeOf node.Tag Is MaskCollection Then
                Me.annotatedImage.Masks.Clear()
            ElseIf TypeOf node.Tag Is AnnotationContainerCollection Then
                Me.annotatedImage.ConfirmDeleteAllAnnotationContainers(Nothing)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Catches up on changes skipped while the form was hidden, since SynchronizeTree does nothing
    ''' when not visible.
    ''' </summary>
    Private Sub AnnotationsManager_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then
            Me.SynchronizeTree()
        End If
    End Sub
    ''' <summary>
    ''' Both mask menu items share DeleteSelectedNode, so what happens depends on the selected node:
    ''' the masks root clears all masks, and a single mask removes only that one.
    ''' </summary>
    Private Sub DeleteAllMasksMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteAllMasksMenuItem.Click
        Me.DeleteSelectedNode()
    End Sub
    Private Sub DeleteMaskMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteMaskMenuItem.Click
        Me.DeleteSelectedNode()
    End Sub
    ''' <summary>
    ''' Does the same conversion as dropping a mask on the annotations root. The selected node's Tag
    ''' must be a Mask, or the CType throws.
    ''' </summary>
    Private Sub mniConvertToAnnotation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mniConvertToAnnotation.Click
        Me.annotatedImage.Updating = True
        Dim mask As Mask, key As String, zoomFactor As Single
        mask = CType(Me.AnnotationsTree.SelectedNode.Tag, Mask)
        key = Me.annotatedImage.Masks.Key(mask)
        zoomFactor = Me.annotatedImage.Bitmap.Width / mask.Bitmap.Width
        Me.annotatedImage.AnnotationContainers.Add(mask.Bitmap, zoomFactor, key)
        Me.annotatedImage.Masks.Remove(key)
        Me.annotatedImage.Updating = False
    End Sub
End Class
