' Stand-in for the WebCam_Capture library (a Windows web camera, which can't be had here). Only the
' members the program calls are here. The "camera" films a moving scene of its own: while started,
' a timer on the UI thread draws a new frame about ten times a second and hands it to the
' PictureBox given to InitializeWebCam, as the real camera's preview does.
Imports System.Drawing.Imaging

Public Class WebCam
    Private mPicture As PictureBox
    Private WithEvents mTimer As New Timer With {.Interval = 100}
    Private mFrame As Integer

    Public Sub InitializeWebCam(ByRef ImageControl As PictureBox)
        mPicture = ImageControl
    End Sub

    Public Sub Start()
        mTimer.Start()
    End Sub

    Public Sub [Stop]()
        mTimer.Stop()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        If mPicture Is Nothing Then Return
        ' Frames of the camera's own size, which the picture box scales, as a real camera's are.
        Dim Size As New Size(320, 240)
        Dim Frame As New Bitmap(Size.Width, Size.Height)
        mFrame += 1
        Using G As Graphics = Graphics.FromImage(Frame)
            G.Clear(Color.FromArgb(40, 60, 90))
            Dim X As Integer = (mFrame * 8) Mod Math.Max(Size.Width, 1)
            G.FillEllipse(Brushes.Orange, X - 20, Size.Height \ 2 - 20, 40, 40)
            G.DrawString(Now.ToString("HH:mm:ss.f"), SystemFonts.DefaultFont, Brushes.White, 4, 4)
        End Using
        Dim Previous As Image = mPicture.Image
        mPicture.Image = Frame
        If Previous IsNot Nothing Then Previous.Dispose()
    End Sub
End Class

Public Class VideoHelper
    ''' <summary>Saves a captured frame as a JPEG file (through a file stream, so that a path written with
    ''' backslashes names the same file under MONO_IOMAP as the program's other file calls).</summary>
    Public Shared Sub SaveImageCapture(ByVal Image As Image, ByVal FilePath As String)
        Using Stream As New IO.FileStream(FilePath, IO.FileMode.Create)
            Image.Save(Stream, ImageFormat.Jpeg)
        End Using
    End Sub
End Class
