Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Math
Imports System.Drawing.Drawing2D

''' <summary>
''' Event data for changes in a @link(PolygonPoints) collection
''' </summary>
Public Class CollectionChangedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Kind of change
    ''' </summary>
    Public Enum EventType
        ItemSet
        ItemsSet
        ItemAdded
        ItemsAdded
        ItemDeleted
        ItemsDeleted
        Update
    End Enum

    Protected _type As EventType
    Protected _item As Object
    Protected _index As Integer
    ''' <summary>
    ''' Change type
    ''' </summary>
    Public Property Type() As EventType
        Get
            Return _type
        End Get
        Set(ByVal value As EventType)
            _type = value
        End Set
    End Property
    ''' <summary>
    ''' The changed object
    ''' </summary>
    Public Property Item() As Object
        Get
            Return _item
        End Get
        Set(ByVal value As Object)
            _item = value
        End Set
    End Property
    ''' <summary>
    ''' The index where changes happened
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property
    ''' <summary>
    ''' Multiple item added or deleted
    ''' </summary>
    Public Sub New(ByVal eventType As EventType, ByVal item As Object, ByVal index As Integer)
        _type = eventType
        _item = item
        _index = index
    End Sub
    ''' <summary>
    ''' One item added or deleted
    ''' </summary>
    Public Sub New(ByVal eventType As EventType, ByVal item As Object)
        _type = eventType
        _item = item
        ' An Index of -1 means no single position applies.
        _index = -1
    End Sub
    ''' <summary>
    ''' An item is set
    ''' </summary>
    Public Sub New(ByVal eventType As EventType, ByVal index As Integer)
        _type = eventType
        _item = Nothing
        _index = index
    End Sub
    ''' <summary>
    ''' All or multiple items have been set
    ''' </summary>
    Public Sub New(ByVal eventType As EventType)
        _type = eventType
        _item = Nothing
        _index = -1
    End Sub
    ''' <summary>
    ''' Empty constructor
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' Container for the actual @link(BrireroOutliner) points data
''' </summary>
Public Class PolygonPoints
    Inherits ArrayList
    Implements IDisposable
    ''' <summary>
    ''' Handlers receive the list itself as sender and can read its state after the change.
    ''' </summary>
    Public Delegate Sub ChangedEventHandler(ByVal sender As Object, ByVal e As CollectionChangedEventArgs)
    Public Event Changed As ChangedEventHandler
    ''' <summary>
    ''' Required by the IDisposable interface
    ''' </summary>
    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take yourself off the Finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub
    '
    ' Override DISPOSE to add method-specific cleanup.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Dispose empties the list through the base Clear, so no Changed event is raised.
            MyBase.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Add a @link(PointF) with X and Y variables to the array
    ''' </summary>
    Overloads Sub Add(ByVal value As PointF)
        MyBase.Add(value)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemAdded
        myArgs.Item = value
        ' Events are raised after the list has changed, so handlers see the new contents. Index is
        ' the position of the item just added.
        myArgs.Index = Count - 1
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Add a @link(PointF()) with X and Y variables to the array
    ''' </summary>
    Overloads Sub AddRange(ByVal value() As PointF)
        MyBase.AddRange(value)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsAdded
        myArgs.Item = value
        ' Index is the position of the last added point, and Item is the array that was passed in.
        myArgs.Index = Count - 1
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Add a @link(PolygonPoints) with X and Y variables to the array
    ''' </summary>
    Overloads Sub AddRange(ByVal value As PolygonPoints)
        MyBase.AddRange(value)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsAdded
        myArgs.Item = value
        myArgs.Index = Count - 1
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Insert a @link(PointF) in the array on a new index location, X and Y variables
    ''' </summary>
    Overloads Sub Insert(ByVal index As Integer, ByVal value As PointF)
        MyBase.Insert(index, value)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemAdded
        myArgs.Item = value
        myArgs.Index = index
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Insert a @link(PointF()) in the array on a new index location, X and Y variables
    ''' </summary>
    Overloads Sub InsertRange(ByVal index As Integer, ByVal value() As PointF)
        MyBase.InsertRange(index, value)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsAdded
        ' Unlike AddRange, Item is not filled in here; Index is where the inserted block begins.
        myArgs.Item = Nothing
        myArgs.Index = index
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Insert a @link(PolygonPoints) in the array on a new index location, X and Y variables
    ''' </summary>
    Overloads Sub InsertRange(ByVal index As Integer, ByVal value As PolygonPoints)
        MyBase.InsertRange(index, value)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsAdded
        myArgs.Index = index
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Get a @link(PointF()) value from the array
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As PointF
        Get
            ' Items added through inherited ArrayList members that are not PointF fail this cast.
            Return CType(MyBase.Item(index), PointF)
        End Get
    End Property
    ''' <summary>
    ''' Remove an item from the array
    ''' </summary>
    Overloads Sub RemoveAt(ByVal index As Integer)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        ' The old value is read before removal so listeners get the deleted point.
        Dim oldValue As Object = MyBase.Item(index)
        MyBase.RemoveAt(index)
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemDeleted
        myArgs.Item = oldValue
        myArgs.Index = index
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Remove an item from the array
    ''' </summary>
    Overloads Sub Remove(ByVal value As PointF)
        ' IndexOf returns -1 when the point is not in the list, and RemoveAt then throws. Only the
        ' first equal point is removed.
        RemoveAt(MyBase.IndexOf(value))
    End Sub
    ''' <summary>
    ''' Empty all items from the array
    ''' </summary>
    Overloads Sub Clear()
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        MyBase.Clear()
        ' The event uses the empty constructor, so Index is 0 here and not -1.
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsDeleted
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Set a @link(PointF) value in the array
    ''' </summary>
    Public Sub SetPoint(ByVal index As Integer, ByVal x As Single, ByVal y As Single)
        Dim myArgs As New Brirero.Polygons.CollectionChangedEventArgs
        MyBase.Item(index) = New PointF(x, y)
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemSet
        myArgs.Index = index
        myArgs.Item = MyBase.Item(index)
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Set a @link(PointF) value in the array
    ''' </summary>
    Public Sub SetPoint(ByVal index As Integer, ByVal pt As PointF)
        SetPoint(index, pt.X, pt.Y)
    End Sub
    ''' <summary>
    ''' Set the points to the corners of a @link(RectangleF)
    ''' </summary>
    Public Sub Rectangle(ByVal objRect As RectangleF)
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        ' The array bound is 4, which makes five points. The fifth repeats the first so the
        ' outline is closed.
        Dim arOut(4) As PointF
        ' The base Clear raises no event here, so listeners get one ItemsSet after the new points
        ' are in place.
        MyBase.Clear()
        arOut(0).X = objRect.X
        arOut(0).Y = objRect.Y
        arOut(1).X = arOut(0).X + objRect.Width
        arOut(1).Y = arOut(0).Y
        arOut(2).X = arOut(1).X
        arOut(2).Y = arOut(1).Y + objRect.Height
        arOut(3).X = arOut(2).X - objRect.Width
        arOut(3).Y = arOut(2).Y
        arOut(4).X = arOut(0).X
        arOut(4).Y = arOut(0).Y
        MyBase.AddRange(arOut)
        myArgs = New CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Set the points to the corners of a @link(RectangleF) defined by two points
    ''' </summary>
    Public Sub SetToRectangle(ByVal pt1 As PointF, ByVal pt2 As PointF)
        ' A negative size is kept when pt2 lies left of or above pt1, so the corners still run
        ' through pt1 and pt2. Example: pt1 (0,0) and pt2 (4,3) give (0,0), (4,0), (4,3), (0,3),
        ' (0,0).
        Rectangle(New RectangleF(pt1, New SizeF(pt2.X - pt1.X, pt2.Y - pt1.Y)))
    End Sub
    ''' <summary>
    ''' Set the points to a circle
    ''' </summary>
    Public Sub SetToCircle(ByVal center As PointF, ByVal radius As Double, ByVal nrPts As Integer)
        SetToEllipse(center, radius, radius, 0, nrPts)
    End Sub
    ''' <summary>
    ''' Set the points of an ellipse
    ''' </summary>
    Public Sub SetToEllipse(ByVal center As PointF, ByVal semiMajorAxis As Double, ByVal semiMinorAxis As Double, ByVal angle As Double, ByVal nrPts As Integer)
        ' The ring has nrPts + 1 points, and the last repeats the first so IsClosed is true.
        ' Example: center (0,0), semiMajorAxis 2, semiMinorAxis 1, angle 0, nrPts 4 gives about
        ' (2,0), (0,1), (-2,0), (0,-1), (2,0). With nrPts 0 the loop does not run and only one
        ' point at (0,0) is added.
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        Dim phi As Double = 2 * PI / nrPts
        Dim i As Integer
        Dim arOut(nrPts) As PointF

        Dim x, y, cs, ss, xe, ye As Double

        MyBase.Clear()
        If angle = 0 Then
            For i = 0 To nrPts - 1
                cs = Cos(phi * i)
                ss = Sin(phi * i)
                arOut(i).X = CSng(center.X + (semiMajorAxis * cs))
                arOut(i).Y = CSng(center.Y + (semiMinorAxis * ss))
            Next
        Else
            ' The angle is in degrees. This is a standard rotation by angle of the axis-aligned
            ' ellipse around center. With angle 0 it gives the same points as the branch above,
            ' which skips the trig.
            angle = angle / 180.0 * PI
            cs = Cos(angle)
            ss = Sin(angle)
            For i = 0 To nrPts - 1
                x = Cos(phi * i)
                y = Sin(phi * i)
                xe = (semiMajorAxis * x)
                ye = (semiMinorAxis * y)
                arOut(i).X = CSng(center.X + (xe * cs) - (ye * ss))
                arOut(i).Y = CSng(center.Y + (xe * ss) + (ye * cs))
            Next
        End If
        arOut(nrPts).X = arOut(0).X
        arOut(nrPts).Y = arOut(0).Y
        MyBase.AddRange(arOut)
        myArgs = New CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Quantize a polygon to constant segment lengths
    ''' </summary>
    Public Sub Quantize(ByVal sMinDist As Double, ByVal sMaxDist As Double)
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        Dim i As Integer = 0
        ' Vertices of selected segment
        Dim pt1, pt2 As PointF
        ' Length of the selected segment
        Dim d, m As Double
        Dim arrCopy As ArrayList
        Dim Quantized As Boolean = False
        Dim e As PointF
        Dim j As Integer
        Dim arAdd As PointF

        ' The list needs more than two points because both passes read the last two entries of the
        ' copy.
        If Me.Count > 2 Then
            If sMinDist > 0 Then
                ' quantize with shortest segment
                arrCopy = CType(MyBase.Clone, ArrayList)
                MyBase.Clear()
                ' select first point
                pt1 = CType(arrCopy(0), PointF)
                MyBase.Add(pt1)
                ' test all segments
                For i = 0 To arrCopy.Count - 3
                    ' Vertices of segment
                    pt2 = CType(arrCopy(i + 1), PointF)
                    ' Length of segment
                    d = Sqrt((pt1.X - pt2.X) ^ 2 + (pt1.Y - pt2.Y) ^ 2)
                    ' Keep all segments longer than sMinDist, remove shorter
                    If d > sMinDist Then
                        ' Add point
                        MyBase.Add(pt2)
                        ' Remember first point of added vector
                        pt1.X = pt2.X
                        ' Later segments are measured from the last kept point, so a run of short
                        ' steps is dropped until the summed distance exceeds sMinDist.
                        pt1.Y = pt2.Y
                    Else
                        Quantized = True
                    End If
                Next
                ' Vertices of segment
                pt1 = CType(arrCopy(arrCopy.Count - 2), PointF)
                pt2 = CType(arrCopy(arrCopy.Count - 1), PointF)
                ' Length of segment
                d = Sqrt((pt2.X - pt1.X) ^ 2 + (pt2.Y - pt1.Y) ^ 2)
                ' Add last point of closing segment?
                If d > 0 Then
                    MyBase.Add(pt2)
                End If
            End If
            If sMaxDist > 0 Then
                ' subdivide with largest segment
                arrCopy = CType(MyBase.Clone, ArrayList)
                MyBase.Clear()
                ' select first point
                pt1 = CType(arrCopy(0), PointF)
                MyBase.Add(pt1)
                ' test all segments
                For i = 0 To arrCopy.Count - 2
                    ' Vertices of segment
                    pt2 = CType(arrCopy(i + 1), PointF)
                    ' Difference vector of segment
                    e = New PointF(pt2.X - pt1.X, pt2.Y - pt1.Y)
                    ' Length of segment
                    d = Sqrt(e.X ^ 2 + e.Y ^ 2)
                    ' Split segments longer than sMaxDist
                    If d > sMaxDist Then
                        ' Number of points needed to split segment
                        m = Floor(d / sMaxDist)
                        ' Add points
                        For j = 1 To CInt(m)
                            arAdd = New PointF()
                            arAdd.X = CSng(pt1.X + (e.X * j / (m + 1)))
                            ' m points split the segment into m + 1 equal parts. Example: d = 10
                            ' and sMaxDist = 3 give m = 3, with points at 2.5, 5 and 7.5 along the
                            ' segment.
                            arAdd.Y = CSng(pt1.Y + (e.Y * j / (m + 1)))
                            MyBase.Add(arAdd)
                        Next
                        Quantized = True
                    End If
                    MyBase.Add(pt2)
                    pt1.X = pt2.X
                    pt1.Y = pt2.Y
                Next
            End If
        End If
        ' One event covers the whole operation, and it has type ItemsDeleted whether points were
        ' removed or added. If no segment was dropped or split, nothing is raised.
        If Quantized Then
            myArgs = New CollectionChangedEventArgs
            myArgs.Type = CollectionChangedEventArgs.EventType.ItemsDeleted
            RaiseEvent Changed(Me, myArgs)
        End If
    End Sub
    ''' <summary>
    ''' Move all points in the array by a (dx,dy) displacement
    ''' </summary>
    Public Sub Move(ByVal dx As Single, ByVal dy As Single)
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        If Me.Count > 0 Then
            Dim i As Integer
            Dim ptFrom As PointF
            ' All points are shifted before a single ItemsSet event is raised. An empty list
            ' raises no event.
            For i = 0 To MyBase.Count - 1
                ptFrom = CType(MyBase.Item(i), PointF)
                MyBase.Item(i) = New PointF(ptFrom.X + dx, ptFrom.Y + dy)
            Next
            myArgs = New CollectionChangedEventArgs
            myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
            RaiseEvent Changed(Me, myArgs)
        End If
    End Sub
    ''' <summary>
    ''' Expand (or shrink) polygon points with a given distance 
    ''' </summary>
    ''' <param name="refPt">Point of reference</param>
    ''' <param name="distance">Change in units</param>
    Public Sub Expand(ByVal refPt As PointF, ByVal distance As Single)
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        If Me.Count > 0 Then
            Dim i As Integer
            Dim pt, dPt As PointF
            Dim m, d As Double

            For i = 0 To MyBase.Count - 1
                pt = CType(MyBase.Item(i), PointF)
                dPt = New PointF(pt.X - refPt.X, pt.Y - refPt.Y)
                m = Sqrt(dPt.X ^ 2 + dPt.Y ^ 2)
                If m > 0 Then
                    ' d rescales the offset from refPt so its length changes by distance. Example:
                    ' m = 5 and distance 2 give d = 1.4. A negative distance larger than m makes d
                    ' negative and puts the point on the other side of refPt. A point at refPt has
                    ' no direction and stays where it is.
                    d = (m + distance) / m
                    MyBase.Item(i) = New PointF(CSng(refPt.X + (d * dPt.X)), CSng(refPt.Y + (d * dPt.Y)))
                End If
            Next
            myArgs = New CollectionChangedEventArgs
            myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
            RaiseEvent Changed(Me, myArgs)
        End If
    End Sub
    ''' <summary>
    ''' Move a point in the array by a (dx,dy) displacement
    ''' </summary>
    Public Sub Move(ByVal index As Integer, ByVal dx As Single, ByVal dy As Single)
        Dim ptFrom, ptTo As PointF
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        ptFrom = CType(MyBase.Item(index), PointF)
        ptTo = New PointF(ptFrom.X + dx, ptFrom.Y + dy)
        ' In a closed polygon the first and last entries are the same vertex, so both are moved to
        ' keep the polygon closed. IsClosed is checked before anything is written.
        If index = Me.Count - 1 Or index = 0 Then
            If Me.IsClosed Then
                MyBase.Item(0) = ptTo
                MyBase.Item(Me.Count - 1) = ptTo
            Else
                MyBase.Item(index) = ptTo
            End If
        Else
            MyBase.Item(index) = ptTo
        End If
        myArgs = New CollectionChangedEventArgs
        myArgs.Type = CollectionChangedEventArgs.EventType.ItemSet
        myArgs.Index = index
        ' The event reports only index, even when the matching end point was also changed.
        myArgs.Item = MyBase.Item(index)
        RaiseEvent Changed(Me, myArgs)
    End Sub
    ''' <summary>
    ''' Scale a polygon with given scale factor
    ''' </summary>
    Public Sub Scale(ByVal scale As Double)
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        If Me.Count > 0 Then
            Dim i As Integer
            Dim ptFrom As PointF
            For i = 0 To MyBase.Count - 1
                ptFrom = CType(MyBase.Item(i), PointF)
                ' This scales about the origin (0,0). For scaling about another location, use the
                ' overload with refPt.
                MyBase.Item(i) = New PointF(CSng(ptFrom.X * scale), CSng(ptFrom.Y * scale))
            Next
            myArgs = New CollectionChangedEventArgs
            myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
            RaiseEvent Changed(Me, myArgs)
        End If
    End Sub
    ''' <summary>
    ''' Scale a polygon with given scale factor and reference location
    ''' </summary>
    ''' <param name="scale">Factor to scale</param>
    ''' <param name="refPt">Reference location</param>
    Public Sub Scale(ByVal scale As Double, ByVal refPt As PointF)
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        If Me.Count > 0 Then
            Dim i As Integer
            Dim ptFrom As PointF
            For i = 0 To MyBase.Count - 1
                ptFrom = CType(MyBase.Item(i), PointF)
                ' Each point keeps its direction from refPt, and its offset is multiplied by
                ' scale. Example: refPt (1,1), point (3,1) and scale 2 give (5,1).
                MyBase.Item(i) = New PointF(CSng(refPt.X + ((ptFrom.X - refPt.X) * scale)), CSng(refPt.Y + ((ptFrom.Y - refPt.Y) * scale)))
            Next
            myArgs = New CollectionChangedEventArgs
            myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
            RaiseEvent Changed(Me, myArgs)
        End If
    End Sub
    ''' <summary>
    ''' Apply a transformation
    ''' </summary>
    ''' <param name="m">Matrix to transform with</param>
    Public Sub Transform(ByVal m As Matrix)
        ' Transform works on a copy because TransformPoints changes the array in place. The list
        ' is then replaced in one step. The matrix is not disposed here, so it stays owned by the
        ' caller.
        Dim pts As PointF() = DirectCast(Me.ToArray(GetType(PointF)), PointF())
        Dim myArgs As Brirero.Polygons.CollectionChangedEventArgs
        If pts.Length > 0 Then
            m.TransformPoints(pts)
            MyBase.Clear()
            MyBase.AddRange(pts)
            myArgs = New CollectionChangedEventArgs
            myArgs.Type = CollectionChangedEventArgs.EventType.ItemsSet
            RaiseEvent Changed(Me, myArgs)
        End If
    End Sub
    ''' <summary>
    ''' Check whether polygon was closed
    ''' </summary>
    ''' <returns>True or false</returns>
    Public Function IsClosed() As Boolean
        If Me.Count > 1 Then
            ' This is an exact Equals comparison of the Single coordinates, so ends that differ
            ' only by rounding count as open.
            Return (Me.Item(0).Equals(Me.Item(Me.Count - 1)))
        End If
        Return False
    End Function
End Class
