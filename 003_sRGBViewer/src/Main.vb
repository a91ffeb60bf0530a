''' <summary>
''' Picks an image path from the command line or a file dialog, builds an sRGBViewer form from it,
''' and runs that form until it closes.
''' </summary>
Module Main

    ''' <summary>
    ''' OpenFileDialog needs a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Sub Main(ByVal args As String())

        Dim sViewer As sRGBViewer = Nothing

        Select Case args.Length
            Case 0
                Dim dialog As New OpenFileDialog
                dialog.Title = "Load an image"
                dialog.Filter = "Image files (*.jpg, *.png, *.bmp, *.tif)|*.jpg;*.png;*.bmp; *.tif|jpeg (*.jpg)|*.jpg|Portable network graphic (*.png)|*.png|Windows bitmap (*.bmp)|*.bmp|Tagged fmage file (*.tif)|*.tif"
                dialog.Multiselect = False

                If dialog.ShowDialog() = DialogResult.OK Then
                    ' The second Uri swaps the chosen file's extension, so photo.jpg gives
                    ' photo.svg.
                    sViewer = New sRGBViewer("sRGBViewer", New Uri(dialog.FileName), New Uri(IO.Path.ChangeExtension(dialog.FileName, ".svg")), Nothing)
                End If
            Case 1
                sViewer = New sRGBViewer("sRGBViewer", New Uri(args(0)), New Uri(IO.Path.ChangeExtension(args(0), ".svg")), Nothing)
            Case 2
                sViewer = New sRGBViewer("sRGBViewer", New Uri(args(0)), New Uri(args(1)), Nothing)
            Case 3
                sViewer = New sRGBViewer("sRGBViewer", New Uri(args(0)), New Uri(args(1)), args(2))
        End Select

        ' Still Nothing when the dialog is cancelled or more than three arguments are given, so
        ' the program exits without a window.
        If sViewer Is Nothing Then
            Return
        End If

        sViewer.Show()
        Application.Run(sViewer)

    End Sub

End Module
