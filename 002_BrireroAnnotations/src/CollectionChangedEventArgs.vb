''' <summary>
''' Adds nothing to the Brirero.Polygons base; each constructor passes its arguments straight
''' through, so events here carry this namespace's own type.
''' </summary>
Public Class CollectionChangedEventArgs
    Inherits Brirero.Polygons.CollectionChangedEventArgs
    Public Sub New(ByVal eventType As CollectionChangedEventArgs.EventType, ByVal item As Object, ByVal index As Integer)
        MyBase.New(eventType, item, index)
    End Sub
    Public Sub New(ByVal eventType As CollectionChangedEventArgs.EventType, ByVal item As Object)
        MyBase.New(eventType, item)
    End Sub
    Public Sub New(ByVal eventType As CollectionChangedEventArgs.EventType, ByVal index As Integer)
        MyBase.New(eventType, index)
    End Sub
    Public Sub New(ByVal eventType As CollectionChangedEventArgs.EventType)
        MyBase.New(eventType)
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
End Class
