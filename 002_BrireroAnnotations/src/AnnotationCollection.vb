' Keyed store of the annotations belonging to one AnnotationContainer. Add hooks each annotation's
' Changed and PointsChanged events to this collection's own Friend events, gives the annotation
' its key and container, and fills in a missing color from the container. Remove, Clear and key
' replacement first unhook the outgoing annotation through Detach, then raise Changed. The
' container reference passed to the constructor is what every added annotation receives, so
' forwarded events and colors reach that container.
Imports System.Collections.Specialized
Imports System.Drawing.Drawing2D
Imports Brirero.Polygons

Public Class AnnotationCollection
    Inherits NameObjectCollectionBase
    Private annotationContainer As AnnotationContainer

    Public Sub New(ByVal annotationContainer As AnnotationContainer)
        Me.annotationContainer = annotationContainer
    End Sub

    ''' <summary>
    ''' BaseGet returns Nothing when no entry has this key, which is what KeyExists relies on.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal key As String) As Annotation
        Get
            Return BaseGet(key)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the keyed lookup, an index outside 0 to Count - 1 throws rather than returning
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Annotation
        Get
            Return BaseGet(index)
        End Get
    End Property

    Public Function KeyExists(ByVal key As String) As Boolean
        If Item(key) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Linear scan using Object.Equals, so an annotation matches by reference unless Annotation
    ''' overrides Equals.
    ''' </summary>
    Public Function ItemExists(ByVal objAnn As Annotation) As Boolean
        Dim i As Integer
        For i = 0 To Me.Count - 1
            If Object.Equals(Me(i), objAnn) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A key already in use is unhooked, loses its container and is removed before the new value is
    ''' appended, so the replacement moves to the end. The ItemAdded index is Count - 1 after
    ''' BaseAdd: adding a new key to 3 items reports index 3, and replacing a key among 3 items
    ''' reports index 2.
    ''' </summary>
    Public Sub Add(ByVal value As Annotation, ByVal key As String)
        '*** if this annotation already exists, remove it from the collection
        If KeyExists(key) Then
            Detach(Item(key))
            Item(key)._annotationContainer = Nothing
            BaseRemove(key)
        End If

        '*** add to collection
        AddHandler value.Changed, AddressOf RaiseAnnotationChanged
        AddHandler value.PointsChanged, AddressOf RaiseAnnotationPointCollectionChanged
        BaseAdd(key, value)
        value._annotationContainer = Me.annotationContainer
        value._key = key

        'set annotation container's color to the annotation if the annotation's
        'own color is not set
        If value.Color.A = 0 And value.Color.R = 0 And value.Color.B = 0 And value.Color.G = 0 Then
            value.Color = Color.FromArgb(255, Me.annotationContainer.Color)
        End If

        '*** raise event
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemAdded, value, MyBase.Count - 1))
    End Sub

    ''' <summary>
    ''' Only this overload clears the annotation's container reference; the entry removed is
    ''' whichever one is stored under ann.Key.
    ''' </summary>
    Public Sub Remove(ByVal ann As Annotation)
        ann._annotationContainer = Nothing
        Remove(ann.Key)
    End Sub

    ''' <summary>
    ''' For a missing key the lookup yields Nothing, Detach skips it and BaseRemove removes nothing,
    ''' yet ItemDeleted is still raised, carrying no index.
    ''' </summary>
    Public Sub Remove(ByVal key As String)
        Detach(Item(key))
        BaseRemove(key)
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted))
    End Sub

    ''' <summary>
    ''' The lookup throws for a bad index before anything is removed or raised.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        Detach(Item(index))
        BaseRemoveAt(index)
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemDeleted, index))
    End Sub

    ''' <summary>
    ''' Every annotation is unhooked before the single BaseClear, and one ItemsDeleted event covers
    ''' them all.
    ''' </summary>
    Public Sub Clear()
        Dim i As Integer
        For i = 0 To Me.Count - 1
            Detach(Item(i))
        Next
        BaseClear()
        RaiseEvent Changed(Me, New CollectionChangedEventArgs(CollectionChangedEventArgs.EventType.ItemsDeleted))
    End Sub

    ''' <summary>
    ''' The index starts at -1, so Current is valid only after MoveNext returns True. MoveNext
    ''' compares against the live Count on each call, so removals during enumeration shift later
    ''' items and can skip them.
    ''' </summary>
    Public Class AnnotationCollectionEnumerator
        Implements IEnumerator
        Private objAnnotationCollection As AnnotationCollection
        Private index As Integer = -1

        Public Sub New(ByVal objAnnotationCollection As AnnotationCollection)
            Me.objAnnotationCollection = objAnnotationCollection
        End Sub

        Public ReadOnly Property current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return objAnnotationCollection.Item(index)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If index < objAnnotationCollection.Count - 1 Then
                index = index + 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            index = -1
        End Sub
    End Class

    ''' <summary>
    ''' Yields Annotation values, whereas the base NameObjectCollectionBase enumerator yields the
    ''' string keys.
    ''' </summary>
    Public Function GetEnumerator() As AnnotationCollectionEnumerator '*** strongly typed overload for GetEnumerator
        Return New AnnotationCollectionEnumerator(Me)
    End Function

    '*** events
    Friend Event Changed(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    ''' <summary>
    ''' Re-raised from each contained annotation's Changed event, with the annotation as sender.
    ''' </summary>
    Friend Event AnnotationChanged(ByVal sender As Object)
    Friend Event AnnotationPointCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)

    '*** routes down events form Annotation to AnnotationContainer to owning control
    Private Sub RaiseAnnotationChanged(ByVal sender As Object)
        RaiseEvent AnnotationChanged(sender)
    End Sub

    Private Sub RaiseAnnotationPointCollectionChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
        RaiseEvent AnnotationPointCollectionChanged(sender, e)
    End Sub

    ''' <summary>
    ''' An annotation that leaves the collection no longer routes its events through it.
    ''' </summary>
    Private Sub Detach(ByVal value As Annotation)
        ' Nothing is ignored so Remove(key) with an absent key does not fail here; RemoveHandler
        ' must name the same handlers that Add attached.
        If value Is Nothing Then Exit Sub
        RemoveHandler value.Changed, AddressOf RaiseAnnotationChanged
        RemoveHandler value.PointsChanged, AddressOf RaiseAnnotationPointCollectionChanged
    End Sub

    Private _updating As Boolean = False
End Class
