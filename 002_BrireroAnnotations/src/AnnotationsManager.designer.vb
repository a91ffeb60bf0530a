Partial Class AnnotationsManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents AnnotationsTree As System.Windows.Forms.TreeView
    Friend WithEvents Icons As System.Windows.Forms.ImageList
    Friend WithEvents ctxMaskMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents ctxMasksMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents DeleteMaskMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents DeleteAllMasksMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents mniConvertToAnnotation As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mniMorphology As System.Windows.Forms.MenuItem
    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnnotationsManager))
        Me.AnnotationsTree = New System.Windows.Forms.TreeView
        Me.Icons = New System.Windows.Forms.ImageList(Me.components)
        Me.ctxMaskMenu = New System.Windows.Forms.ContextMenu
        Me.mniMorphology = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mniConvertToAnnotation = New System.Windows.Forms.MenuItem
        Me.DeleteMaskMenuItem = New System.Windows.Forms.MenuItem
        Me.ctxMasksMenu = New System.Windows.Forms.ContextMenu
        Me.DeleteAllMasksMenuItem = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'AnnotationsTree
        '
        Me.AnnotationsTree.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.AnnotationsTree.HideSelection = False
        Me.AnnotationsTree.ImageIndex = 0
        Me.AnnotationsTree.ImageList = Me.Icons
        Me.AnnotationsTree.Location = New System.Drawing.Point(0, 0)
        Me.AnnotationsTree.Name = "AnnotationsTree"
        Me.AnnotationsTree.SelectedImageIndex = 0
        Me.AnnotationsTree.Size = New System.Drawing.Size(203, 338)
        Me.AnnotationsTree.TabIndex = 0
        '
        'Icons
        '
        Me.Icons.ImageStream = CType(resources.GetObject("Icons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.Icons.TransparentColor = System.Drawing.Color.Transparent
        Me.Icons.Images.SetKeyName(0, "ThumbnailLoadingHS.png")
        Me.Icons.Images.SetKeyName(1, "ThumbnailView.png")
        Me.Icons.Images.SetKeyName(2, "ShowAllCommentsHS.png")
        '
        'ctxMaskMenu
        '
        Me.ctxMaskMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mniMorphology, Me.MenuItem2, Me.mniConvertToAnnotation, Me.DeleteMaskMenuItem})
        '
        'mniMorphology
        '
        Me.mniMorphology.Index = 0
        Me.mniMorphology.Text = "Morphology"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.Text = "-"
        '
        'mniConvertToAnnotation
        '
        Me.mniConvertToAnnotation.Index = 2
        Me.mniConvertToAnnotation.Text = "Convert to annotation"
        '
        'DeleteMaskMenuItem
        '
        Me.DeleteMaskMenuItem.Index = 3
        Me.DeleteMaskMenuItem.Text = "Delete"
        '
        'ctxMasksMenu
        '
        Me.ctxMasksMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.DeleteAllMasksMenuItem})
        '
        'DeleteAllMasksMenuItem
        '
        Me.DeleteAllMasksMenuItem.Index = 0
        Me.DeleteAllMasksMenuItem.Text = "Delete all"
        '
        'AnnotationsManager
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(204, 337)
        Me.Controls.Add(Me.AnnotationsTree)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Location = New System.Drawing.Point(500, 0)
        Me.Name = "AnnotationsManager"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Annotation & Mask Manager"
        Me.ResumeLayout(False)

    End Sub

End Class
