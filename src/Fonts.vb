' Creates the application's shared fonts once, when the type is first used, and all callers reuse
' them, so these instances must not be disposed. The icon fonts use whichever of two icon families
' is installed first. Imports System.Linq supplies Any for that check.
Imports System.Linq

''' <summary>Shared font definitions. Shared read-only fonts for use throughout the app.</summary>
Public NotInheritable Class Fonts
    Public Shared ReadOnly Body As New Font("Segoe UI", 9.75F)
    Public Shared ReadOnly Strong As New Font("Segoe UI Semibold", 9.75F)
    Public Shared ReadOnly Small As New Font("Segoe UI", 8.75F)
    Public Shared ReadOnly SmallStrong As New Font("Segoe UI Semibold", 8.75F)
    Public Shared ReadOnly Section As New Font("Segoe UI Semibold", 11.5F)
    Public Shared ReadOnly Title As New Font("Segoe UI Semibold", 16.0F)
    Public Shared ReadOnly Display As New Font("Segoe UI Light", 26.0F)

    ''' <summary>
    ''' Icon and IconLarge are Nothing when neither icon family is installed, so code that uses them
    ''' must handle Nothing.
    ''' </summary>
    Public Shared ReadOnly Icon As Font = CreateIconFont(10.5F)
    Public Shared ReadOnly IconLarge As Font = CreateIconFont(16.0F)

    Private Shared Function CreateIconFont(ByVal size As Single) As Font
        Using collection As New System.Drawing.Text.InstalledFontCollection()
            ' The array order prefers Segoe Fluent Icons and falls back to Segoe MDL2 Assets.
            For Each family As String In New String() {"Segoe Fluent Icons", "Segoe MDL2 Assets"}
                If collection.Families.Any(Function(f) f.Name = family) Then
                    Return New Font(family, size)
                End If
            Next
        End Using
        Return Nothing
    End Function

    Private Sub New()
    End Sub
End Class
