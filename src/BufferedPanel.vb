''' <summary>
''' Panel whose painting is double-buffered, handled only in WM_PAINT, and redone on every resize.
''' </summary>
Public Class BufferedPanel
    Inherits Panel

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint _
                 Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub
End Class
