''' <summary>
''' Event data naming which single display or source setting of an annotated image changed; the
''' parameterless constructor leaves Type at its default value, PhysicalZoom, the first enum member.
''' </summary>
Public Class AnnotatedImageChangedEventArgs
    Inherits EventArgs

    Public Enum PropertyType
        PhysicalZoom
        DisplayZoom
        DisplayOffset
        Resolution
        MasksVisible
        AnnotationsVisible
        EnableContextMenus
        EnablePropertyDialogs
        PixelAveragingWindowSize
        BitmapUri
        AnnotationUri
        AnnotationsManagerVisible
    End Enum

    Public Property Type() As PropertyType
    Public Sub New(ByVal propertyType As PropertyType)
        _type = propertyType
    End Sub

    Public Sub New()

    End Sub
End Class
