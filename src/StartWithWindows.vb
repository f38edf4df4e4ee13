Imports Microsoft.Win32

''' <summary>
''' Whether the program starts, in the tray, when the user signs in: a value in the current
''' user's Run key.
''' </summary>
Public NotInheritable Class StartWithWindows
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const ValueName As String = "PC Sunscreen"

    Private Sub New()
    End Sub

    Public Shared Property Enabled As Boolean
        Get
            Using key = Registry.CurrentUser.OpenSubKey(RunKey)
                Return key IsNot Nothing AndAlso key.GetValue(ValueName) IsNot Nothing
            End Using
        End Get
        Set(value As Boolean)
            Using key = Registry.CurrentUser.CreateSubKey(RunKey)
                If value Then
                    key.SetValue(ValueName, $"""{Reflection.Assembly.GetExecutingAssembly().Location}"" /tray")
                Else
                    key.DeleteValue(ValueName, False)
                End If
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Rewrites the value with the current program path, so a program moved by an update still
    ''' starts.
    ''' </summary>
    Public Shared Sub RefreshPath()
        If Enabled Then Enabled = True
    End Sub

    ''' <summary>
    ''' The classic program started from a shortcut in the Startup folder. That shortcut is
    ''' replaced by the Run value once, so the user keeps starting with Windows without a second
    ''' copy.
    ''' </summary>
    Public Shared Sub MigrateOldShortcut()
        Dim folder = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
        ' Where no Startup folder is named (Mono), its place under the roaming folder is used.
        If folder = "" Then folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Windows", "Start Menu", "Programs", "Startup")
        For Each name In {"SunScreen.lnk", "PC SunScreen.lnk"}
            Dim shortcut = IO.Path.Combine(folder, name)
            If IO.File.Exists(shortcut) Then
                Try
                    IO.File.Delete(shortcut)
                    Enabled = True
                    Log.Info($"Start with Windows moved from the shortcut {name} to the Run key")
                Catch ex As Exception
                    Log.Error("MigrateOldShortcut", ex)
                End Try
            End If
        Next
    End Sub
End Class
