' Converts sizes given in logical pixels at 96 DPI into device pixels, using the desktop DPI read
' once when the class is first used. ScaleOnce records a control in a weak table and scales it by
' the factor. IsScaled walks up the parent chain, so every descendant of a recorded control counts
' as scaled. ScaleNew and Px only scale when the control or an ancestor is already recorded, so
' ScaleOnce on a top-level control has to come first.
Imports System.Runtime.CompilerServices

Public NotInheritable Class Dpi
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The DPI of the screen, read once from a Graphics of the desktop rather than on every Px.
    ''' </summary>
    Private Shared ReadOnly _screenDpi As Single = DesktopDpi()

    ''' <summary>
    ''' The factor comes only from the shared desktop DPI, so every control gets the same value: 144
    ''' DPI gives 1.5.
    ''' </summary>
    Public Shared Function Factor(c As Control) As Single
        Return _screenDpi / 96.0F
    End Function

    Private Shared Function DesktopDpi() As Single
        Using g = Graphics.FromHwnd(IntPtr.Zero)
            Return g.DpiX
        End Using
    End Function

    ''' <summary>
    ''' The weak table does not keep controls alive; its value is only a marker of membership.
    ''' </summary>
    Private Shared ReadOnly _scaled As New ConditionalWeakTable(Of Control, Object)

    Public Shared Function IsScaled(c As Control) As Boolean
        Dim x As Control = c
        Do While x IsNot Nothing
            Dim o As Object = Nothing
            If _scaled.TryGetValue(x, o) Then Return True
            x = x.Parent
        Loop
        Return False
    End Function

    Public Shared Sub ScaleOnce(c As Control)
        Dim o As Object = Nothing
        ' Returning when the control is already recorded keeps repeated calls from compounding the
        ' scaling.
        If _scaled.TryGetValue(c, o) Then Return
        _scaled.Add(c, True)
        Dim f = Factor(c)
        ' Factors within 0.01 of 1 skip Scale, so a 96 DPI desktop leaves layouts untouched.
        If Math.Abs(f - 1) > 0.01F Then c.Scale(New SizeF(f, f))
    End Sub

    Public Shared Sub ScaleNew(child As Control, parent As Control)
        If Not IsScaled(parent) Then Return
        Dim f = Factor(parent)
        If Math.Abs(f - 1) > 0.01F Then child.Scale(New SizeF(f, f))
    End Sub

    Public Shared Function Px(c As Control, logical As Integer) As Integer
        If Not IsScaled(c) Then Return logical
        ' For example, 28 logical pixels at factor 1.25 gives 35, and at 1.5 gives 42.
        Return CInt(logical * Factor(c))
    End Function
End Class
