''' <summary>
''' Shows one image at a larger size. The constructor stores a file path, and Load assigns it to the
''' picture box's ImageLocation, which loads the image from there.
''' </summary>
Public Class frmShowPhotoLarge

    Private PathToFile As String
    Private Sub frmShowPhotoLarge_Load(ByVal sender As System.Object, _
                                       ByVal e As System.EventArgs) Handles MyBase.Load
        picPhotoLarge.ImageLocation = PathToFile
    End Sub

    Public Sub New(ByVal FilePath As String)
        Me.InitializeComponent()
        PathToFile = FilePath
    End Sub

    Public Sub New()
        Me.InitializeComponent()
    End Sub

End Class
