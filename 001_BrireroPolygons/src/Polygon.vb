#Region " Imports "

Imports System.Drawing.Drawing2D

Imports Brirero.ImageProcessing

#End Region ' Imports

Public Class Polygon : Implements IDisposable

#Region " Static methods to create a Polygon Array "

  ''' <summary>
  ''' Create an array of polygons from the black objects in a 1 bit image.
  ''' </summary>
  ''' <param name="mask">1 bit mask that defines the outlines of the polygons</param>
  ''' <param name="scale">Factor to scale created polygons with</param>
  ''' <returns>Polygon() containing all objects in the image</returns>
  Public Shared Function FromImage(ByVal mask As Bitmap, ByVal scale As Single) As Polygon()

    ' Only 1 bit images are accepted; any other format throws.
    If (mask.PixelFormat = Imaging.PixelFormat.Format1bppIndexed) Then
      Dim pointArrArr As Point()() = Image1.GetObjectBorderPoints(mask)
      Dim objRet(pointArrArr.Length - 1) As Polygon
      For I As Integer = 0 To pointArrArr.GetUpperBound(0)
        Dim aPts(pointArrArr(I).Length - 1) As PointF
        For II As Integer = 0 To pointArrArr(I).Length - 1
          ' Example: border pixel (10,4) at scale 0.5 becomes (5,2).
          aPts(II).X = pointArrArr(I)(II).X * scale
          aPts(II).Y = pointArrArr(I)(II).Y * scale
        Next
        objRet(I) = New Polygon
        objRet(I).Points.AddRange(aPts)
      Next
      Return objRet
    Else : Throw New ArgumentException("Can only create an polygon array from a 1 bit image")
    End If

  End Function 'FromImage

#End Region ' Static methods to create a Polygon Array

#Region " Public Properties "

  ''' <summary>
  ''' Points object that holds the actual points that define the polygon.
  ''' </summary>
  Protected WithEvents _points As New PolygonPoints

  Public ReadOnly Property Points() As PolygonPoints
    Get
      Return _points
    End Get
  End Property

#End Region ' Public Properties

#Region " Public Methods "

#Region " Shapes "

  Public Overridable Function GetBoundingBox() As Rectangle

    Dim myPoints As PolygonPoints = Points

    If myPoints.Count > 0 Then

      Dim I As Integer

      Dim iMaxX As Integer
      Dim iMaxY As Integer
      Dim iMinX As Integer
      Dim iMinY As Integer

      ' Start from the extremes so the first point sets all four bounds.
      iMaxX = -Integer.MaxValue
      iMaxY = -Integer.MaxValue
      iMinX = Integer.MaxValue
      iMinY = Integer.MaxValue

      For I = 0 To myPoints.Count - 1

        If myPoints(I).X > iMaxX Then
          ' Max is rounded up and min down so the box covers fractional points. Example: X from
          ' 1.2 to 3.7 gives X = 1, Width = 3.
          iMaxX = CInt(Math.Ceiling(myPoints(I).X))
        End If

        If myPoints(I).Y > iMaxY Then
          iMaxY = CInt(Math.Ceiling(myPoints(I).Y))
        End If

        If myPoints(I).X < iMinX Then
          iMinX = CInt(Math.Floor(myPoints(I).X))
        End If

        If myPoints(I).Y < iMinY Then
          iMinY = CInt(Math.Floor(myPoints(I).Y))
        End If

      Next I

      Return New Rectangle(iMinX, iMinY, iMaxX - iMinX, iMaxY - iMinY)

    Else

      Return Rectangle.Empty

    End If

  End Function 'GetBoundingBox

  Public Function CreateGraphicsPath() As System.Drawing.Drawing2D.GraphicsPath

    ' Method to convert the Points collection to a Drawing2D.GraphicsPath

    Dim pth As New GraphicsPath

    ' AddLines needs at least two points; otherwise an empty path is returned, and the figure is
    ' left open.
    If _points.Count > 1 Then

      Dim points() As PointF

      points = CType(_points.ToArray(GetType(PointF)), PointF())

      pth.AddLines(points)

    End If

    Return pth

  End Function 'CreateGraphicsPath

  Public Overridable Function GetRegion() As System.Drawing.Region

    Return New Region(Me.CreateGraphicsPath)

  End Function 'GetRegion

#End Region ' Shapes

#Region " Statistics "

  Public Overridable Function GetCentroid() As PointF

    ' Get the center point of the polygon.

    Return GetCentroid(GetArea())

  End Function 'GetCentroid

  ''' <summary>
  ''' sArea must be the unsigned area of this same point list, as GetArea returns it.
  ''' </summary>
  Public Overridable Function GetCentroid(ByVal sArea As Single) As PointF

    ' Get the center point of the polygon if you already know the area.

    Dim iPt As Integer
    Dim res As PointF
    Dim f As Single
    Dim sSigned As Single

    With _points
      ' Add the terms for each part of the polygon to
      ' find the polygon's centroid.
      For iPt = 0 To .Count - 2
        ' f is the cross term of each edge, the same term GetArea sums.
        f = .Item(iPt).X * _
         .Item(iPt + 1).Y - _
         .Item(iPt + 1).X * .Item(iPt).Y
        sSigned += f
        res.X += (.Item(iPt).X + _
            .Item(iPt + 1).X) * f
        res.Y += (.Item(iPt).Y + _
            .Item(iPt + 1).Y) * f
      Next iPt
    End With

    ' An area of zero or less returns (0,0) rather than dividing by zero.
    If sArea > 0 Then
      ' Rounded to whole numbers, so the centroid has no fractional part. sSigned is twice the
      ' signed area, so either point order and any position give the centroid.
      res.X = CInt(Math.Round(res.X / (3 * sSigned)))
      res.Y = CInt(Math.Round(res.Y / (3 * sSigned)))
    Else
      res.X = 0
      res.Y = 0
    End If

    Return res

  End Function 'GetCentroid

  Public Overridable Function GetArea() As Double

    Dim iPt As Integer
    Dim res As Single

    With _points
      ' Fewer than three points gives area 0.
      If .Count > 2 Then
        For iPt = 0 To .Count - 2
          ' Shoelace sum over consecutive pairs only, so the closing edge counts only when the
          ' last point repeats the first. Example: (0,0),(2,0),(2,2),(0,2),(0,0) gives 0+4+4+0 =
          ' 8, area 4.
          res += .Item(iPt).X * _
              .Item(iPt + 1).Y - _
              .Item(iPt + 1).X * _
              .Item(iPt).Y
        Next iPt
      End If
    End With
    ' Abs makes the result the same for clockwise and counter-clockwise point order.
    res = Math.Abs(res / 2)
    Return res

  End Function 'GetArea

  Public Overridable Function GetPerimeter() As Double

    'Add the lengths of the sides

    Dim J As Integer
    Dim dLength As Double

    With _points
      ' Like GetArea, the closing edge counts only when the last point repeats the first; zero
      ' or one point gives 0.
      For J = 1 To .Count - 1
        dLength += Math.Sqrt( _
           (.Item(J).X - .Item(J - 1).X) ^ 2 + _
           (.Item(J).Y - .Item(J - 1).Y) ^ 2)
      Next J
    End With

    Return dLength

  End Function 'GetPerimeter

  ''' <summary>
  ''' Calculate the compactness of a polygon according to Price and scalable with Zhu
  ''' </summary>
  ''' <param name="perimeter">Perimeter</param>
  ''' <param name="area">Area</param>
  ''' <returns>A 1 value means no deviations from a circle. The larger the compactness value the larger the deviation from a circle-shape.</returns>
  ''' <remarks>Price, E., P. Bhandari (2000),  "Shape, size and color as forces in perceptual grouping." Acoustics, Speech, and Signal Processing, 
  ''' 2000.ICASSP'00. Proceedings. 2000 IEEE International Conference on. Vol. 4. IEEE, 2000.
  ''' Zhu, Wen-Bo,  et al.  "A  fractal analysis of shape in image segmentation." Image and Signal Processing (CISP), 2010 3rd 
  ''' International Congress on. Vol. 3. IEEE, 2010.</remarks>
  Public Overridable Function GetCompactness(ByVal perimeter As Double, ByVal area As Double) As Double

    ' According to Zhu et al., also suitable for digital compactness
    Return (Math.Sqrt(area) * 3.53) / perimeter
  End Function

  ''' <summary>
  ''' Example: square of side 2 gives Sqrt(4) * 3.53 / 8 = 0.8825. A zero perimeter gives Infinity
  ''' or NaN, not an exception.
  ''' </summary>
  Public Overridable Function GetCompactness() As Double

    Return Me.GetCompactness(Me.GetPerimeter(), Me.GetArea())

  End Function

  Public Delegate Sub ChangedEventHandler(ByVal sender As System.Object, ByVal e As CollectionChangedEventArgs)
  Public Event Changed As ChangedEventHandler
  ''' <summary>
  ''' Re-raises point changes with this polygon as sender instead of the points collection.
  ''' </summary>
  Private Sub RaiseEventChanged(ByVal sender As Object, ByVal e As CollectionChangedEventArgs) Handles _points.Changed
    RaiseEvent Changed(Me, e)
  End Sub    ' RaiseEventChanged

#End Region ' Statistics

  Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  ''' <summary>
  ''' Nothing to release, but overrides can add their own cleanup.
  ''' </summary>
  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

  End Sub

  ''' <summary>
  ''' Returns a string representation of the polygon values in a polygon
  ''' Each point is different from previous and next one by a pointSeparator. 
  ''' Coordinates themselves are separated by a coordinateSeparator
  ''' </summary>
  ''' <param name="strCoordinateSep">String to be added between the coordinates of a point</param>
  ''' <param name="strPointSeperator">String to be added between points</param>
  Public Function ToString(ByVal strCoordinateSep As String, ByVal strPointSeperator As String) As String

    Dim strRet As String = ""
    With Me._points
      For I As Integer = 0 To .Count - 1
        If I > 0 Then strRet &= strPointSeperator
        ' & formats coordinates with the current culture, so a decimal comma can clash with a
        ' comma separator. An empty polygon returns "".
        strRet &= .Item(I).X & strCoordinateSep & .Item(I).Y
      Next
    End With

    Return strRet

  End Function

#End Region 'Public Methods

End Class 'Polygon
