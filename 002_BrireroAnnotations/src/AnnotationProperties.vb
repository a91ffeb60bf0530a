' A Windows Forms dialog that moves annotation settings in both directions. It loads either
' creation defaults from an AnnotationContainer or the values of an existing Annotation into its
' controls, and later writes the controls back onto an annotation. For a new annotation the caller
' uses SetDialogNewProperties, then the function form of SetAnnotationProperties, which picks a
' key, adds a fresh annotation to the container and fills it in. For an existing annotation the
' caller uses SetDialogProperties, then the Sub form. The creation-type radio buttons only preset
' point size, line width, closed flag and point limit.
Imports System

Public Partial Class AnnotationProperties
	Inherits System.Windows.Forms.Form
	
	#Region "///// Members /////"
    ' no members
    #End Region
	
	#Region "///// Constructors /////"
	Public Sub New()
		InitializeComponent()
	End Sub
	#End Region
	
	#Region "///// Public Methods /////"
	
    ''' <summary>
	''' Sets default values into dialog members
	''' </summary>
	''' <param name="oAnnCon">Annotation Container to be used</param>
	Public Sub SetDialogNewProperties(oAnnCon As AnnotationContainer)
	    ' Only R, G and B are copied, so the panel colour is fully opaque whatever alpha the
	    ' container colour has.
	    pnlColor.BackColor = Drawing.Color.FromArgb (oAnnCon.Color.R, oAnnCon.Color.G, oAnnCon.Color.B ) 
	    txtKey.Enabled = True
		pnlCreation.Enabled = True
	    ' Checking this radio fires its CheckedChanged handler only if the state changes, so the
	    ' explicit call below still applies the presets when it was already checked.
	    rdClosedContour.Checked = True
		Call SetClosedContour
	End Sub
	
	''' <summary>
    ''' Sets annotation properties into dialog members
  	''' </summary>
    ''' <param name="oAnn"> Annotation to be examined</param>
	Public Sub SetDialogProperties(oAnn As Annotation)
	    ' A mode outside these four cases leaves the radio buttons as they were.
	    Select Case oAnn.AddMode
	    	Case Annotation.RegionAddMode.Complement
	    		rdComplement.Checked = True
	    	Case Annotation.RegionAddMode.Intersect 
	   			rdIntersect.Checked = True
	    	Case Annotation.RegionAddMode.Union
	 			rdUnion.Checked = True   
	    	Case Annotation.RegionAddMode.XorMode
	    		rdXor.Checked = True
	    End Select
	        
	 	txtKey.Text = oAnn.Key
	    txtText.Text = oAnn.Text
	    chkVisible.Checked = oAnn.Visible
	    pnlColor.BackColor = Drawing.Color.FromArgb (oAnn.Color.R, oAnn.Color.G, oAnn.Color.B ) 
		nudPointSize.Value = oAnn.PointSize
		nudLineWidth.Value = oAnn.LineWidth
		ChkImageDimensions.Checked = oAnn.ImageDimensions
		chkClosed.Checked = oAnn.CloseOnCreation
		nudMaximumNrPts.Value = oAnn.MaximumNumberOfPointsOnCreation
		' The key is locked for an existing annotation because the Sub form of
		' SetAnnotationProperties never writes a key, and the creation presets are locked too.
		txtKey.Enabled = False
		pnlCreation.Enabled = False
	End Sub
	
	''' <summary>
    ''' Sets new annotation's properties by creating a set key and placing the annotation to set in an AnnotationContainer object
  	''' </summary>
    ''' <param name="oAnnContainer">AnnotationContainer mother</param>
    ''' <return> New annotation</return>
  	Public Function SetAnnotationProperties(oAnnContainer As AnnotationContainer) As Annotation
		Dim oAnn As Annotation
		Dim fTempKey As String
		Dim fSuffix As Integer

		'Create a set key
		If txtKey.TextLength > 0 Then
			fTempKey = txtKey.Text 
		Else
		  ' Counts up to the lowest free default key: with "Annotation 1" and "Annotation 2"
		  ' taken, the loop stops at 3. A typed key is used as it stands, with no duplicate check
		  ' here.
		  fSuffix = 1
		Do While oAnnContainer.Annotations.KeyExists("Annotation " & fSuffix)
			fSuffix = fSuffix + 1
		Loop
			fTempKey = "Annotation " & fSuffix
		End If

		'Create Annotation
		oAnn = New Annotation
	
		'Add Annotation to annotations setted into AnnotationContainer oAnnContainer
    	oAnnContainer.Annotations.Add(oAnn,fTempKey)
		' The annotation is already in the container when its properties are filled in.
		Call SetAnnotationProperties(oAnn)

    	'Return a Annotation
       	Return oAnn
    End Function
	
	''' <summary>
    ''' Sets annotation properties
  	''' </summary>
    ''' <param name ="oAnn">Annotation to be set</param>
	Public Sub SetAnnotationProperties(oAnn As Annotation)
    	' Each radio is tested on its own, and if none is checked, AddMode keeps its current
    	' value.
    	If rdComplement.Checked Then
	    	oAnn.AddMode = Annotation.RegionAddMode.Complement
		End If
		If rdUnion.Checked Then
	    	oAnn.AddMode = Annotation.RegionAddMode.Union
		End If
		If rdIntersect.Checked Then
	    	oAnn.AddMode = Annotation.RegionAddMode.Intersect
		End If
		If rdXor.Checked Then
			oAnn.AddMode = Annotation.RegionAddMode.XorMode
		End If
	    oAnn.Color = pnlColor.BackColor
	    oAnn.Text = txtText.Text
	    oAnn.Visible = chkVisible.Checked
	    ' The NumericUpDown values are Decimal and are converted implicitly to the property types.
	    oAnn.PointSize = nudPointSize.Value
	    oAnn.LineWidth = nudLineWidth.Value
	    oAnn.MaximumNumberOfPointsOnCreation = nudMaximumNrPts.Value
	    oAnn.ImageDimensions = ChkImageDimensions.Checked
		oAnn.CloseOnCreation = chkClosed.Checked
	End Sub
		
	#End Region
	
	#Region "///// Private Methods /////"
	Private Sub SetClosedContour
		chkVisible.Checked = True
		nudLineWidth.Value = 1
		nudPointSize.Value = 3
		chkClosed.Checked = True
		' Closed-contour preset: visible, line width 1, point size 3, closed, with the same point
		' limit of -1 as the loose-points and open presets.
		nudMaximumNrPts.Value = -1
	End Sub
	
	#End Region

	#Region "///// Windows Forms Controls Event Handlers /////"
	
	Private Sub rdClosedContour_CheckedChanged(sender As Object, e As EventArgs) Handles rdClosedContour.CheckedChanged
		If rdClosedContour.Checked Then
			Call SetClosedContour
		End If
	End Sub
	
	Private Sub rdLoosePoints_CheckedChanged(sender As Object, e As EventArgs) Handles rdLoosePoints.CheckedChanged
		If rdLoosePoints.Checked Then
			chkVisible.Checked = True
			' Loose points get larger markers and no line width, unlike the other presets.
			nudPointSize.Value = 7
			nudLineWidth.Value = 0
			chkClosed.Checked = False
			nudMaximumNrPts.Value = -1
		End If
	End Sub
	
	Private Sub rdText_CheckedChanged(sender As Object, e As EventArgs) Handles rdText.CheckedChanged
		If rdText.Checked Then
			chkVisible.Checked = True
			nudPointSize.Value = 3
			nudLineWidth.Value = 0
			chkClosed.Checked = False
			' The text preset limits creation to 1 point, and the line preset limits it to 2.
			nudMaximumNrPts.Value = 1
		End If
	End Sub
	
	Private Sub rdOpen_CheckedChanged(sender As Object, e As EventArgs) Handles rdOpen.CheckedChanged
		If rdOpen.Checked Then
			chkVisible.Checked = True
			nudPointSize.Value = 3
			nudLineWidth.Value = 1
			chkClosed.Checked = False
			nudMaximumNrPts.Value = -1
		End If
	End Sub
	
	Private Sub rdLine_CheckedChanged(sender As Object, e As EventArgs) Handles rdLine.CheckedChanged
		If rdLine.Checked Then
			chkVisible.Checked = True
			nudPointSize.Value = 3
			nudLineWidth.Value = 1
			chkClosed.Checked = False
			nudMaximumNrPts.Value = 2
		End If
	End Sub
	
	Private Sub pnlColor_Click(sender As Object, e As EventArgs) Handles pnlColor.Click
		' The colour changes only when the dialog returns OK; Cancel keeps the previous colour.
		If AnnColorDialog.ShowDialog = DialogResult.OK Then
			pnlColor.BackColor = AnnColorDialog.Color
		End If
	End Sub
	#End Region
End Class
