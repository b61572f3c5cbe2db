' Stand-in for ScottPlot.WinForms, which NuGet does not serve: a control that holds a real
' ScottPlot.Plot (from the ScottPlot core package) and paints the plot's rendered image.
Namespace ScottPlot.WinForms
    Public Class FormsPlot
        Inherits Control

        Public ReadOnly Property Plot As New ScottPlot.Plot()
        Public ReadOnly Property UserInputProcessor As New InputSwitch()

        ''' <summary>Mouse panning and zooming, which this stand-in does not do; only the switch is kept.</summary>
        Public Class InputSwitch
            Public Property IsEnabled As Boolean = True
        End Class

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Width < 1 OrElse Height < 1 Then Return
            Dim bytes As Byte() = Plot.GetImageBytes(Width, Height, ScottPlot.ImageFormat.Png)
            Using ms As New System.IO.MemoryStream(bytes), img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(img, 0, 0, Width, Height)
            End Using
        End Sub
    End Class
End Namespace
