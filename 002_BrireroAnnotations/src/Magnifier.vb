''' <summary>
''' Borderless topmost window of 302 by 302 holding one image panel. It is disabled, so it takes
''' no mouse or keyboard input.
''' </summary>
Public Class Magnifier

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

End Class
