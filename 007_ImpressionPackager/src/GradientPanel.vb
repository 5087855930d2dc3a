''' <summary>
''' Panel that paints its background as a linear gradient between two colors, optionally framed by a
''' one-pixel border. Each appearance setter invalidates the panel so the change repaints at once.
''' </summary>
Public Class GradientPanel
    Inherits System.Windows.Forms.Panel

    Protected _gradientBeginColor As Color = System.Drawing.SystemColors.GradientInactiveCaption
    Protected _gradientEndColor As Color = System.Drawing.SystemColors.GradientActiveCaption
    Protected _gradientMode As System.Drawing.Drawing2D.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
    Protected _borderColor As Color = Color.Transparent

    Public Sub New()
        MyBase.New()

        ' ResizeRedraw repaints the whole gradient on resize rather than only newly exposed areas;
        ' AllPaintingInWmPaint skips the separate erase step, reducing flicker.
        Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim graphic As Graphics = e.Graphics
        ' A zero-width or zero-height rectangle cannot be used to build the gradient brush, e.g.
        ' while the panel is collapsed.
        If ClientRectangle.Width <= 0 OrElse ClientRectangle.Height <= 0 Then Return
        Using brush As New System.Drawing.Drawing2D.LinearGradientBrush(ClientRectangle, _gradientBeginColor, _gradientEndColor, _gradientMode)
            graphic.FillRectangle(brush, ClientRectangle)
        End Using

        ' Transparent means no border is drawn.
        If BorderColor <> Color.Transparent Then

            Using pen As System.Drawing.Pen = New Pen(_borderColor, 1)
                Dim r As System.Drawing.Rectangle = ClientRectangle
                ' Shrinking by one pixel keeps the right and bottom edges inside: a 100x50 client
                ' gives a rectangle at (1,1) sized 98x48, drawn from x 1 to 99 and y 1 to 49.
                r.Inflate(-1, -1)
                graphic.DrawRectangle(pen, r)
            End Using

        End If

    End Sub

    Public Property GradientBeginColor() As Color
        Get
            Return _gradientBeginColor
        End Get
        Set(ByVal Value As Color)
            _gradientBeginColor = Value
            Invalidate()
        End Set
    End Property

    Public Property GradientEndColor() As Color
        Get
            Return _gradientEndColor
        End Get
        Set(ByVal Value As Color)
            _gradientEndColor = Value
            Invalidate()
        End Set
    End Property

    Public Property GradientMode() As System.Drawing.Drawing2D.LinearGradientMode
        Get
            Return _gradientMode
        End Get
        Set(ByVal Value As System.Drawing.Drawing2D.LinearGradientMode)
            _gradientMode = Value
            Invalidate()
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal Value As Color)
            _borderColor = Value
            Invalidate()
        End Set
    End Property

End Class
