' Hosts a LoadingCircle control so it can sit in tool strips, menus and status strips. The
' designer attribute offers it in every tool strip item list. Layout asks the hosted circle for
' its size.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design
Imports RenleTro.Common

Namespace Windows.Forms

    <ToolStripItemDesignerAvailability(ToolStripItemDesignerAvailability.All)> _
    Public Class LoadingCircleToolStripMenuItem
        Inherits ToolStripControlHost

        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        <RefreshProperties(RefreshProperties.All)> _
        Public ReadOnly Property LoadingCircleControl() As LoadingCircle
            Get
                ' TryCast returns Nothing for any other control type, but the constructor always
                ' hosts a LoadingCircle.
                Return TryCast(Control, LoadingCircle)
            End Get
        End Property

        Public Sub New()
            MyBase.New(New LoadingCircle)
        End Sub

        Public Overrides Function GetPreferredSize(ByVal constrainingSize As System.Drawing.Size) As System.Drawing.Size
            ' Returning the circle's own preferred size lets the strip lay out around it.
            Return LoadingCircleControl.GetPreferredSize(constrainingSize)
        End Function

        ''' <summary>
        ''' Both overrides only defer to the base, so event subscription is the default
        ''' ToolStripControlHost behaviour.
        ''' </summary>
        Protected Overrides Sub OnSubscribeControlEvents(ByVal control As Control)
            MyBase.OnSubscribeControlEvents(control)
        End Sub
        Protected Overrides Sub OnUnsubscribeControlEvents(ByVal control As Control)
            MyBase.OnUnsubscribeControlEvents(control)
        End Sub

    End Class

End Namespace
