Imports System.IO
Imports System.Drawing.Imaging

' Windows Forms and libgdiplus under Mono take one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An AnnotatedImage whose key and mouse handlers the tests drive as Windows Forms would.
''' </summary>
Public Class TestImage
    Inherits AnnotatedImage

    Public Sub Key(ByVal keyData As Keys)
        OnKeyDown(New KeyEventArgs(keyData))
    End Sub

    Public Sub Press(ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        OnMouseDown(New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Public Sub Drag(ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        OnMouseMove(New MouseEventArgs(button, 0, x, y, 0))
    End Sub

    Public Sub Release(ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        OnMouseUp(New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Public Sub Wheel(ByVal delta As Integer)
        OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, 0, 0, delta))
    End Sub
End Class

Public Module TestSupport

    Public ReadOnly WebRoot As String = "/tmp/brirero-webserver/www"
    Public Const WebUrl As String = "http://127.0.0.1:8089/"

    ''' <summary>A folder of its own for each test.</summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "brirero-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A grey image of the given size, written to path in the format of its extension.</summary>
    Public Function WriteImage(ByVal path As String, ByVal width As Integer, ByVal height As Integer) As String
        Using b As New Bitmap(width, height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(Color.Gray)
            End Using
            b.Save(path, Brirero.SystemUtil.GetImageFileType(path))
        End Using
        Return path
    End Function

    ''' <summary>An image control of 800 by 600 at most, on a 200 by 100 image unless told.</summary>
    Public Function NewImage(Optional ByVal width As Integer = 200, Optional ByVal height As Integer = 100) As TestImage
        Dim image As New TestImage
        image.MaximimumSize = New Size(800, 600)
        image.LoadBitmap(New Uri(WriteImage(Path.Combine(NewFolder(), "image.png"), width, height)))
        image.AnnotationsVisible = True
        image.MasksVisible = True
        image.EnableContextMenus = True
        image.EnablePropertyDialogs = True
        Return image
    End Function

    ''' <summary>Adds an annotation with the given points to the container key, creating it.</summary>
    Public Function AddAnnotation(ByVal image As AnnotatedImage, ByVal containerKey As String, ByVal key As String, ByVal ParamArray points As PointF()) As Annotation
        If Not image.AnnotationContainers.KeyExists(containerKey) Then
            image.AnnotationContainers.Add(New AnnotationContainer(Color.FromArgb(128, Color.Blue)), containerKey)
        End If
        Dim ann As New Annotation
        ann.Color = Color.Red
        image.AnnotationContainers.Item(containerKey).Annotations.Add(ann, key)
        ann.Points.AddRange(points)
        Return ann
    End Function

    Public Function Square(ByVal x As Single, ByVal y As Single, ByVal size As Single) As PointF()
        Return New PointF() {New PointF(x, y), New PointF(x + size, y), New PointF(x + size, y + size), New PointF(x, y + size), New PointF(x, y)}
    End Function

    ''' <summary>
    ''' Runs body; each form of type T that it shows is handed to answer, which closes a modal
    ''' dialog; another window is closed after the answer. Returns how many were answered.
    ''' </summary>
    Public Function Answer(Of T As Form)(ByVal answerDialog As Action(Of T), ByVal body As Action) As Integer
        Dim answered As Integer = 0
        Dim failure As Exception = Nothing
        Dim timer As New Timer
        timer.Interval = 50
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If TypeOf f Is T AndAlso f.Visible Then
                                           answered += 1
                                           Try
                                               answerDialog(DirectCast(f, T))
                                           Catch ex As Exception
                                               ' A dialog left open would block the test run.
                                               failure = ex
                                               f.Close()
                                           End Try
                                           ' A window that Application.Run shows is closed here.
                                           If Not f.Modal AndAlso f.Visible Then f.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            body()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        If failure IsNot Nothing Then Throw failure
        Return answered
    End Function

    ''' <summary>
    ''' The user's mouse, through xdotool and these commands, while the windows handle their
    ''' events; returns an exception that the events raised, or Nothing.
    ''' </summary>
    Public Function UserDoes(ByVal commands As String) As Exception
        Dim failure As Exception = Nothing
        Dim handler As New Threading.ThreadExceptionEventHandler(Sub(s, e) failure = e.Exception)
        AddHandler Application.ThreadException, handler
        Dim start As New ProcessStartInfo("xdotool", commands)
        start.UseShellExecute = False
        Dim user As Process = Process.Start(start)
        Dim settle As Date = Date.MaxValue
        Do While Date.Now < settle
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            If user.HasExited And settle = Date.MaxValue Then settle = Date.Now.AddMilliseconds(300)
        Loop
        RemoveHandler Application.ThreadException, handler
        Return failure
    End Function

    ''' <summary>Clicks the button with this text on a dialog.</summary>
    Public Sub Click(ByVal dialog As Form, ByVal text As String)
        For Each b As Button In FindAll(Of Button)(dialog)
            If b.Text = text Then
                b.PerformClick()
                Return
            End If
        Next
        Throw New InvalidOperationException("No button " & text)
    End Sub

    Public Function FindAll(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then found.Add(DirectCast(c, T))
            found.AddRange(FindAll(Of T)(c))
        Next
        Return found
    End Function

    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return DirectCast(parent.Controls.Find(name, True)(0), T)
    End Function

End Module
