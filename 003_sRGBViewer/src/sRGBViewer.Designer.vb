<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class sRGBViewer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents AnnotatedImage1 As Brirero.Annotations.AnnotatedImage
    Friend WithEvents btnZoomPlus As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnZoomMin As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnZoom1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnDrawClosedAnnotation As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawOpenAnnotation As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawLineAnnotation As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawTextAnnotation As System.Windows.Forms.ToolStripButton
    Friend WithEvents sep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnDrawColorBlack As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorBlue As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorCyan As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorGreen As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorMagenta As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorRed As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorWhite As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDrawColorYellow As System.Windows.Forms.ToolStripButton
    Friend WithEvents ddLineSize As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ddPointSize As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ddFontSize As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents sep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnRegionTransparency0 As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRegionTransparency25 As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRegionTransparency50 As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRegionTransparency75 As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnRegionTransparency100 As System.Windows.Forms.ToolStripButton
    Friend WithEvents sep4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnTrash As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSaveToWebserver As System.Windows.Forms.ToolStripButton

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.AnnotatedImage1 = New Brirero.Annotations.AnnotatedImage
        Me.btnZoomPlus = New System.Windows.Forms.ToolStripButton
        Me.btnZoomMin = New System.Windows.Forms.ToolStripButton
        Me.btnZoom1 = New System.Windows.Forms.ToolStripButton
        Me.sep1 = New System.Windows.Forms.ToolStripSeparator
        Me.btnDrawClosedAnnotation = New System.Windows.Forms.ToolStripButton
        Me.btnDrawOpenAnnotation = New System.Windows.Forms.ToolStripButton
        Me.btnDrawLineAnnotation = New System.Windows.Forms.ToolStripButton
        Me.btnDrawTextAnnotation = New System.Windows.Forms.ToolStripButton
        Me.sep2 = New System.Windows.Forms.ToolStripSeparator
        Me.btnDrawColorBlack = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorBlue = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorCyan = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorGreen = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorMagenta = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorRed = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorWhite = New System.Windows.Forms.ToolStripButton
        Me.btnDrawColorYellow = New System.Windows.Forms.ToolStripButton
        Me.ddLineSize = New System.Windows.Forms.ToolStripDropDownButton
        Me.ddPointSize = New System.Windows.Forms.ToolStripDropDownButton
        Me.ddFontSize = New System.Windows.Forms.ToolStripDropDownButton
        Me.sep3 = New System.Windows.Forms.ToolStripSeparator
        Me.btnRegionTransparency0 = New System.Windows.Forms.ToolStripButton
        Me.btnRegionTransparency25 = New System.Windows.Forms.ToolStripButton
        Me.btnRegionTransparency50 = New System.Windows.Forms.ToolStripButton
        Me.btnRegionTransparency75 = New System.Windows.Forms.ToolStripButton
        Me.btnRegionTransparency100 = New System.Windows.Forms.ToolStripButton
        Me.sep4 = New System.Windows.Forms.ToolStripSeparator
        Me.btnTrash = New System.Windows.Forms.ToolStripButton
        Me.btnSaveToWebserver = New System.Windows.Forms.ToolStripButton
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnZoomPlus, Me.btnZoomMin, Me.btnZoom1, Me.sep1, Me.btnDrawClosedAnnotation, Me.btnDrawOpenAnnotation, Me.btnDrawLineAnnotation, Me.btnDrawTextAnnotation, Me.sep2, Me.btnDrawColorBlack, Me.btnDrawColorBlue, Me.btnDrawColorCyan, Me.btnDrawColorGreen, Me.btnDrawColorMagenta, Me.btnDrawColorRed, Me.btnDrawColorWhite, Me.btnDrawColorYellow, Me.ddLineSize, Me.ddPointSize, Me.ddFontSize, Me.sep3, Me.btnRegionTransparency0, Me.btnRegionTransparency25, Me.btnRegionTransparency50, Me.btnRegionTransparency75, Me.btnRegionTransparency100, Me.sep4, Me.btnTrash, Me.btnSaveToWebserver})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.TabIndex = 0
        '
        'btnZoomPlus
        '
        Me.btnZoomPlus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnZoomPlus.Image = Global.sRGBViewer.My.Resources.Resources.ZoomPlus
        Me.btnZoomPlus.Name = "btnZoomPlus"
        Me.btnZoomPlus.Text = "Zoom in (Shift-Z)"
        '
        'btnZoomMin
        '
        Me.btnZoomMin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnZoomMin.Image = Global.sRGBViewer.My.Resources.Resources.ZoomMin
        Me.btnZoomMin.Name = "btnZoomMin"
        Me.btnZoomMin.Text = "Zoom out (Z)"
        '
        'btnZoom1
        '
        Me.btnZoom1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnZoom1.Image = Global.sRGBViewer.My.Resources.Resources.Zoom1
        Me.btnZoom1.Name = "btnZoom1"
        Me.btnZoom1.Text = "Zoom 1:1"
        '
        'btnDrawClosedAnnotation
        '
        Me.btnDrawClosedAnnotation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawClosedAnnotation.Image = Global.sRGBViewer.My.Resources.Resources.DrawClosedAnnotation
        Me.btnDrawClosedAnnotation.Name = "btnDrawClosedAnnotation"
        Me.btnDrawClosedAnnotation.Tag = AnnotationKind.Closed
        Me.btnDrawClosedAnnotation.Text = "Draw a closed annotation"
        '
        'btnDrawOpenAnnotation
        '
        Me.btnDrawOpenAnnotation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawOpenAnnotation.Image = Global.sRGBViewer.My.Resources.Resources.DrawOpenAnnotation
        Me.btnDrawOpenAnnotation.Name = "btnDrawOpenAnnotation"
        Me.btnDrawOpenAnnotation.Tag = AnnotationKind.Open
        Me.btnDrawOpenAnnotation.Text = "Draw an open annotation"
        '
        'btnDrawLineAnnotation
        '
        Me.btnDrawLineAnnotation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawLineAnnotation.Image = Global.sRGBViewer.My.Resources.Resources.DrawLineAnnotation
        Me.btnDrawLineAnnotation.Name = "btnDrawLineAnnotation"
        Me.btnDrawLineAnnotation.Tag = AnnotationKind.Line
        Me.btnDrawLineAnnotation.Text = "Draw a line"
        '
        'btnDrawTextAnnotation
        '
        Me.btnDrawTextAnnotation.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawTextAnnotation.Image = Global.sRGBViewer.My.Resources.Resources.DrawTextAnnotation
        Me.btnDrawTextAnnotation.Name = "btnDrawTextAnnotation"
        Me.btnDrawTextAnnotation.Tag = AnnotationKind.Text
        Me.btnDrawTextAnnotation.Text = "Place a text"
        '
        'btnDrawColorBlack
        '
        Me.btnDrawColorBlack.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorBlack.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorBlack
        Me.btnDrawColorBlack.Name = "btnDrawColorBlack"
        Me.btnDrawColorBlack.Text = "Black"
        Me.btnDrawColorBlack.Tag = System.Drawing.Color.Black
        '
        'btnDrawColorBlue
        '
        Me.btnDrawColorBlue.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorBlue.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorBlue
        Me.btnDrawColorBlue.Name = "btnDrawColorBlue"
        Me.btnDrawColorBlue.Text = "Blue"
        Me.btnDrawColorBlue.Tag = System.Drawing.Color.Blue
        '
        'btnDrawColorCyan
        '
        Me.btnDrawColorCyan.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorCyan.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorCyan
        Me.btnDrawColorCyan.Name = "btnDrawColorCyan"
        Me.btnDrawColorCyan.Text = "Cyan"
        Me.btnDrawColorCyan.Tag = System.Drawing.Color.Cyan
        '
        'btnDrawColorGreen
        '
        Me.btnDrawColorGreen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorGreen.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorGreen
        Me.btnDrawColorGreen.Name = "btnDrawColorGreen"
        Me.btnDrawColorGreen.Text = "Green"
        Me.btnDrawColorGreen.Tag = System.Drawing.Color.Green
        '
        'btnDrawColorMagenta
        '
        Me.btnDrawColorMagenta.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorMagenta.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorMagenta
        Me.btnDrawColorMagenta.Name = "btnDrawColorMagenta"
        Me.btnDrawColorMagenta.Text = "Magenta"
        Me.btnDrawColorMagenta.Tag = System.Drawing.Color.Magenta
        '
        'btnDrawColorRed
        '
        Me.btnDrawColorRed.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorRed.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorRed
        Me.btnDrawColorRed.Name = "btnDrawColorRed"
        Me.btnDrawColorRed.Text = "Red"
        Me.btnDrawColorRed.Tag = System.Drawing.Color.Red
        '
        'btnDrawColorWhite
        '
        Me.btnDrawColorWhite.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorWhite.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorWhite
        Me.btnDrawColorWhite.Name = "btnDrawColorWhite"
        Me.btnDrawColorWhite.Text = "White"
        Me.btnDrawColorWhite.Tag = System.Drawing.Color.White
        '
        'btnDrawColorYellow
        '
        Me.btnDrawColorYellow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDrawColorYellow.Image = Global.sRGBViewer.My.Resources.Resources.DrawColorYellow
        Me.btnDrawColorYellow.Name = "btnDrawColorYellow"
        Me.btnDrawColorYellow.Text = "Yellow"
        Me.btnDrawColorYellow.Tag = System.Drawing.Color.Yellow
        '
        'ddLineSize
        '
        Me.ddLineSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ddLineSize.Image = Global.sRGBViewer.My.Resources.Resources.LineSize
        Me.ddLineSize.Name = "ddLineSize"
        Me.ddLineSize.Text = "Line width"
        '
        'ddPointSize
        '
        Me.ddPointSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ddPointSize.Image = Global.sRGBViewer.My.Resources.Resources.PointSize
        Me.ddPointSize.Name = "ddPointSize"
        Me.ddPointSize.Text = "Point size"
        '
        'ddFontSize
        '
        Me.ddFontSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ddFontSize.Image = Global.sRGBViewer.My.Resources.Resources.FontSize
        Me.ddFontSize.Name = "ddFontSize"
        Me.ddFontSize.Text = "Font size"
        '
        'btnRegionTransparency0
        '
        Me.btnRegionTransparency0.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRegionTransparency0.Image = Global.sRGBViewer.My.Resources.Resources.RegionTransparency0
        Me.btnRegionTransparency0.Name = "btnRegionTransparency0"
        Me.btnRegionTransparency0.Text = "Region transparency 0 %"
        Me.btnRegionTransparency0.Tag = 0
        '
        'btnRegionTransparency25
        '
        Me.btnRegionTransparency25.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRegionTransparency25.Image = Global.sRGBViewer.My.Resources.Resources.RegionTransparency25
        Me.btnRegionTransparency25.Name = "btnRegionTransparency25"
        Me.btnRegionTransparency25.Text = "Region transparency 25 %"
        Me.btnRegionTransparency25.Tag = 25
        '
        'btnRegionTransparency50
        '
        Me.btnRegionTransparency50.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRegionTransparency50.Image = Global.sRGBViewer.My.Resources.Resources.RegionTransparency50
        Me.btnRegionTransparency50.Name = "btnRegionTransparency50"
        Me.btnRegionTransparency50.Text = "Region transparency 50 %"
        Me.btnRegionTransparency50.Tag = 50
        '
        'btnRegionTransparency75
        '
        Me.btnRegionTransparency75.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRegionTransparency75.Image = Global.sRGBViewer.My.Resources.Resources.RegionTransparency75
        Me.btnRegionTransparency75.Name = "btnRegionTransparency75"
        Me.btnRegionTransparency75.Text = "Region transparency 75 %"
        Me.btnRegionTransparency75.Tag = 75
        '
        'btnRegionTransparency100
        '
        Me.btnRegionTransparency100.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRegionTransparency100.Image = Global.sRGBViewer.My.Resources.Resources.RegionTransparency100
        Me.btnRegionTransparency100.Name = "btnRegionTransparency100"
        Me.btnRegionTransparency100.Text = "Region transparency 100 %"
        Me.btnRegionTransparency100.Tag = 100
        '
        'btnTrash
        '
        Me.btnTrash.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnTrash.Image = Global.sRGBViewer.My.Resources.Resources.Trash
        Me.btnTrash.Name = "btnTrash"
        Me.btnTrash.Text = "Delete the selected annotation"
        '
        'btnSaveToWebserver
        '
        Me.btnSaveToWebserver.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSaveToWebserver.Image = Global.sRGBViewer.My.Resources.Resources.SaveToWebserverSmall
        Me.btnSaveToWebserver.Name = "btnSaveToWebserver"
        Me.btnSaveToWebserver.Text = "Save"
        '
        'AnnotatedImage1
        '
        Me.AnnotatedImage1.Location = New System.Drawing.Point(0, 25)
        Me.AnnotatedImage1.Name = "AnnotatedImage1"
        Me.AnnotatedImage1.TabIndex = 1
        '
        'sRGBViewer
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.AnnotatedImage1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Name = "sRGBViewer"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
