Imports System.Drawing.Drawing2D

Namespace Common

    ''' <summary>
    ''' A spinning circle of spokes that shows work in progress. It spins while it is visible; the
    ''' brightest spoke moves on one step per timer tick and the others fade behind it.
    ''' </summary>
    Public Class LoadingCircle
        Inherits Control

        Private Const SPOKES As Integer = 12
        ''' <summary>
        ''' Each tick moves the bright spoke one step, so a full turn of 12 spokes takes 1.2 seconds
        ''' at this interval.
        ''' </summary>
        Private WithEvents mTimer As New Timer With {.Interval = 100}
        Private mPosition As Integer = 0

        Public Sub New()
            ' Double buffering with user painting keeps each Invalidate from flickering, and
            ' ResizeRedraw repaints the whole spinner when its size changes.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            ForeColor = Color.DimGray
        End Sub

        Protected Overrides ReadOnly Property DefaultSize() As Size
            Get
                Return New Size(20, 20)
            End Get
        End Property

        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' A hidden spinner stops ticking, so it causes no repaints while it is not shown.
            mTimer.Enabled = Visible
        End Sub

        Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
            ' Wraps from 11 back to 0, so the bright spoke keeps circling.
            mPosition = (mPosition + 1) Mod SPOKES
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Spokes run from half the radius out to one pixel inside the shorter side; at the
            ' default 20x20, outer is 9 and inner 4.5.
            Dim outer As Single = Math.Min(ClientSize.Width, ClientSize.Height) / 2.0F - 1
            Dim inner As Single = outer / 2
            Dim center As New PointF(ClientSize.Width / 2.0F, ClientSize.Height / 2.0F)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' A spoke trailing by d steps gets alpha 255 - d*200\12, so the faintest (d = 11) gets
            ' 255 - 183 = 72.
            For i As Integer = 0 To SPOKES - 1
                ' The spoke at mPosition is opaque; each one before it is fainter.
                Dim alpha As Integer = 255 - ((mPosition - i + SPOKES) Mod SPOKES) * 200 \ SPOKES
                ' Spoke 0 points along +x, and screen y grows downward, so rising i and the
                ' advancing position turn clockwise.
                Dim angle As Double = i * 2 * Math.PI / SPOKES
                Dim dx As Single = CSng(Math.Cos(angle)), dy As Single = CSng(Math.Sin(angle))
                ' Width is a fifth of the outer radius but at least one pixel; at the default size
                ' that gives 1.8.
                Using pen As New Pen(Color.FromArgb(alpha, ForeColor), Math.Max(1.0F, outer / 5))
                    pen.StartCap = LineCap.Round
                    pen.EndCap = LineCap.Round
                    e.Graphics.DrawLine(pen, center.X + dx * inner, center.Y + dy * inner, center.X + dx * outer, center.Y + dy * outer)
                End Using
            Next
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then mTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
