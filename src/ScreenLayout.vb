' Turns the current monitor layout from Windows Forms into forms other code can use: an ordered
' list of screen bounds, their combined bounding rectangle, a text signature of the layout, and a
' test of whether a window rectangle is usably visible.
Imports System.Drawing

Public NotInheritable Class ScreenLayout
    Private Const MinBounds As Integer = 50
    Private Const MinUsableWidth As Integer = 100
    Private Const MinUsableHeight As Integer = 60

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The primary screen, when present, is always the first entry.
    ''' </summary>
    Public Shared Function ScreensPrimaryFirst() As List(Of Rectangle)
        Dim list As New List(Of Rectangle)
        Dim primary = Screen.PrimaryScreen
        If primary IsNot Nothing Then list.Add(primary.Bounds)
        For Each s In Screen.AllScreens
            If Not s.Primary Then list.Add(s.Bounds)
        Next
        Return list
    End Function

    Public Shared Function AllScreens() As Rectangle
        Dim total As Rectangle = Rectangle.Empty
        For Each r In ScreensPrimaryFirst()
            ' The union also covers any gaps between monitors; with no screens the result stays
            ' Rectangle.Empty.
            total = If(total.IsEmpty, r, Rectangle.Union(total, r))
        Next
        Return total
    End Function

    Public Shared Function Signature() As String
        Return String.Join(";", ScreensPrimaryFirst().Select(Function(r) $"{r.X},{r.Y},{r.Width},{r.Height}"))
    End Function

    Public Shared Function IsOnScreen(ByVal r As Rectangle) As Boolean
        ' Visible means at least 100 by 60 of the rectangle lies inside a single screen's working
        ' area; overlap split across monitors is not added up.
        If r.Width < MinBounds OrElse r.Height < MinBounds Then Return False
        Return Screen.AllScreens.Any(Function(s)
                                         Dim visible = Rectangle.Intersect(s.WorkingArea, r)
                                         Return visible.Width >= MinUsableWidth AndAlso visible.Height >= MinUsableHeight
                                     End Function)
    End Function
End Class
