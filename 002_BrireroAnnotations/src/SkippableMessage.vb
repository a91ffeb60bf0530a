''' <summary>
''' Message box with a "do not show this message again" choice. A message that was skipped is
''' remembered under its key while the program runs, and then answers OK without showing.
''' </summary>
Public Class SkippableMessage
    Inherits Form

    Private Shared skippedKeys As New ArrayList

    Friend WithEvents lblText As New Label
    Friend WithEvents chkSkip As New CheckBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Private Sub New(ByVal caption As String, ByVal text As String, ByVal okCancel As Boolean, ByVal skippable As Boolean)
        Me.Text = caption
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(360, 130)
        lblText.Text = text
        lblText.SetBounds(12, 12, 336, 50)
        chkSkip.Text = "Do not show this message again"
        chkSkip.SetBounds(12, 66, 336, 20)
        chkSkip.Visible = skippable
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Visible = okCancel
        btnCancel.SetBounds(273, 96, 75, 23)
        Me.AcceptButton = btnOK
        If okCancel Then
            btnOK.SetBounds(192, 96, 75, 23)
            Me.CancelButton = btnCancel
        Else
            btnOK.SetBounds(273, 96, 75, 23)
            Me.CancelButton = btnOK
        End If
        Me.Controls.AddRange(New Control() {lblText, chkSkip, btnOK, btnCancel})
    End Sub

    ''' <summary>
    ''' Shows the message unless it was skipped before.
    ''' </summary>
    ''' <param name="owner">The owner window, or Nothing</param>
    ''' <param name="key">Key under which "do not show again" is remembered</param>
    ''' <param name="okCancel">True for an OK/Cancel question, False for an OK message</param>
    ''' <param name="skippable">True to offer "do not show this message again"</param>
    ''' <returns>OK for a skipped message, else the button pressed</returns>
    Public Shared Shadows Function Show(ByVal owner As IWin32Window, ByVal key As String, ByVal caption As String, ByVal text As String, ByVal okCancel As Boolean, ByVal skippable As Boolean) As DialogResult
        If skippedKeys.Contains(key) Then Return DialogResult.OK
        Dim dialog As New SkippableMessage(caption, text, okCancel, skippable)
        Dim result As DialogResult = dialog.ShowDialog(owner)
        If result = DialogResult.OK And dialog.chkSkip.Checked Then skippedKeys.Add(key)
        dialog.Dispose()
        Return result
    End Function

End Class
