Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design
Imports RenleTro.Common

''' <summary>
''' Renders logo for a completed form
''' </summary>
''' <remarks>Created to allow multiple forms to adopt a common default logo</remarks>
Public Class RenleTroRFIDLogo225x133

    ''' <summary>
    ''' Only shows the designer's fixed 225x133 picture at the origin and adds no setup of its own.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
