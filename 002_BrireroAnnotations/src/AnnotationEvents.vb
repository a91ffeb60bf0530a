Imports System.Drawing
#Region " Event handling: classes and delegates for changed events "

'The next delegate is an event type used for annotation selection. The delegate
'doesn't have to be implemented in the same class as where the event is raised,
'but it must be included inside the namespace

Public Delegate Sub AnnotationSelectionEventHandler(ByVal sender As Object, ByVal e As AnnotationSelectionEventArgs)

#End Region

''' <summary>
''' Carries the selection state and item for AnnotationSelectionEventHandler. The two-argument
''' constructor leaves location at its default of (0, 0).
''' </summary>
Public Class AnnotationSelectionEventArgs
    Inherits EventArgs

    Public selected As Boolean
    Public item As Object
    Public location As PointF
    Sub New(ByVal selected As Boolean, ByVal item As Object)
        Me.selected = selected
        Me.item = item
    End Sub

    Sub New(ByVal selected As Boolean, ByVal item As Object, ByVal location As PointF)
        Me.selected = selected
        Me.item = item
        Me.location = location
    End Sub
End Class
