' Wraps a paletted mask bitmap together with an enabled flag. Every constructor runs
' SetColorMapTransparency with DefaultTransparency, so visible palette colors start out
' semi-transparent while fully transparent entries stay invisible. The shared factory methods
' rasterize an annotation's or container's region into a width-by-height bitmap in its color.
Imports System.Drawing.Imaging

'*** wrapper for a mask bitmaps
Public Class Mask
    Private _bitmap As Bitmap
    Private _enabled As Boolean = True
    ''' <summary>
    ''' Alpha levels in the 0 to 255 range for SetColorMapTransparency; shared and writable, so a
    ''' change affects every Mask built or updated afterwards.
    ''' </summary>
    Public Shared SelectedTransparency As Integer = &HC4
    Public Shared DefaultTransparency As Integer = &H40
    Public Sub New(ByVal mask As Bitmap)
        Me.New(mask, True)
    End Sub
    Public Sub New(ByVal mask As Bitmap, ByVal enabled As Boolean)
        MyBase.New()
        _bitmap = mask
        _enabled = enabled
        SetColorMapTransparency(DefaultTransparency)
    End Sub

    Public Shared Function FromAnnotation(ByVal ann As Annotation, ByVal width As Integer, ByVal height As Integer) As Mask
        Return New Mask(Brirero.ImageProcessing.Image1.FromRegion(ann.GetRegion(), width, height, ann.Color))
    End Function
    Public Shared Function FromAnnotationContainer(ByVal annContainer As AnnotationContainer, ByVal width As Integer, ByVal height As Integer) As Mask
        Return New Mask(Brirero.ImageProcessing.Image1.FromRegion(annContainer.GetRegion(), width, height, annContainer.Color))
    End Function

    Public ReadOnly Property Bitmap() As Bitmap
        Get
            Return _bitmap
        End Get
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _enabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Entries with alpha 0 are left alone; every other entry keeps its RGB and takes the given
    ''' alpha, so (255,255,0,0) with 64 becomes (64,255,0,0). Bitmap.Palette returns a copy, so the
    ''' edited palette must be assigned back at the end.
    ''' </summary>
    Public Sub SetColorMapTransparency(ByVal transparency As Integer)
        Dim palette As ColorPalette = _bitmap.Palette
        Dim i As Integer
        For i = 0 To palette.Entries.Length - 1
            If palette.Entries(i).A > 0 Then
                palette.Entries(i) = Color.FromArgb(transparency, palette.Entries(i))
            End If
        Next
        _bitmap.Palette = palette
    End Sub
End Class
