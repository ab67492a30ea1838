Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images in My Project\Resources.resx (resource RenleTro.Resources).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RenleTro.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property keyboard_key() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("keyboard_key"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RenleTroRFIDLogo255x133() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("RenleTroRFIDLogo255x133"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
