' Windows form that shows and edits an AnnotationContainer's key, text, visibility, region
' visibility and colour. SetDialogProperties copies a container into the controls, and
' SetAnnotationProperties writes them back. The collection overload instead creates a new
' container, adds it under a unique key and then applies the values.
Option Strict On
Partial Public Class AnnotationContainerProperties
    ' *************************************************************************************************
    ' * Windows form used to modify the properties of an annotation container
    ' *************************************************************************************************
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Sub SetDialogNewProperties()
        ' The key box is enabled here for new containers. Existing keys are only displayed.
        txtKey.Enabled = True
    End Sub

    Public Sub SetDialogProperties(ByVal oAnn As AnnotationContainer)
        txtKey.Text = oAnn.Key
        txtText.Text = oAnn.Text
        chkVisible.Checked = oAnn.Visible
        pnlColor.BackColor = oAnn.Color
        chkRegionVisible.Checked = oAnn.RegionVisible
    End Sub
    Public Sub SetAnnotationProperties(ByVal oAnn As AnnotationContainer)
        ' Each setter raises the container's Changed event, so listeners are notified once per
        ' property.
        oAnn.Color = pnlColor.BackColor
        oAnn.Text = txtText.Text
        oAnn.Visible = chkVisible.Checked
        oAnn.RegionVisible = chkRegionVisible.Checked
    End Sub
    Public Function SetAnnotationProperties(ByVal oAnnContainers As AnnotationContainerCollection) As AnnotationContainer
        Dim oAnn As AnnotationContainer
        Dim Key As String
        ' An empty key box triggers auto-naming. For example, if "Container 1" and "Container 2"
        ' exist, the loop stops at 3 and the key becomes "Container 3".
        If txtKey.TextLength > 0 Then
            Key = txtKey.Text
        Else
            Dim i As Integer = 1
            Do While oAnnContainers.KeyExists("Container " & CStr(i))
                i += 1
            Loop
            Key = "Container " & CStr(i)
        End If
        oAnn = New AnnotationContainer
        ' The container is added to the collection before its properties are applied.
        oAnnContainers.Add(oAnn, Key)
        SetAnnotationProperties(oAnn)
        Return oAnn
    End Function
    Private Sub txtKey_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtKey.TextChanged
        ' The text follows whatever is typed as the key, overwriting any earlier text.
        txtText.Text = txtKey.Text
    End Sub
    Private Sub chkRegionVisible_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRegionVisible.CheckedChanged
        ' Colour picking is only offered while the region fill is shown.
        pnlColor.Enabled = chkRegionVisible.Checked
    End Sub
    Private Sub pnlColor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlColor.Click
        If AnnColorDialog.ShowDialog() = DialogResult.OK Then
            pnlColor.BackColor = AnnColorDialog.Color
        End If
    End Sub
End Class
