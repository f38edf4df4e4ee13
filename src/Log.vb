''' <summary>
''' Appends timestamped, level-tagged lines, each with the calling thread's id, to one log file per
''' calendar day under the user's application data folder. Every public method funnels into Write,
''' which serialises on a shared lock and, on the first write of the process, deletes log files last
''' written more than the retention period ago.
''' </summary>
Public NotInheritable Class Log
    Private Const RetentionDays As Integer = 30
    Private Shared _cleaned As Boolean
    Private Shared ReadOnly _lock As New Object

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Folder() As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PC Sunscreen", "Logs")
        End Get
    End Property

    Public Shared Sub Info(ByVal message As String)
        Write("INFO ", message)
    End Sub

    Public Shared Sub Warn(ByVal message As String)
        Write("WARN ", message)
    End Sub

    Public Shared Sub [Error](ByVal where As String, ByVal ex As Exception)
        Write("ERROR", where & ": " & If(ex Is Nothing, "(no details)", ex.ToString()))
    End Sub

    Public Shared Sub [Error](ByVal message As String)
        Write("ERROR", message)
    End Sub

    Private Shared Sub Write(ByVal level As String, ByVal message As String)
        Dim line = $"{Date.Now:HH:mm:ss.fff} {level} [{Threading.Thread.CurrentThread.ManagedThreadId}] {message}"
        SyncLock _lock
            ' Any failure here is swallowed, so a logging call never throws to its caller.
            Try
                IO.Directory.CreateDirectory(Folder)
                If Not _cleaned Then
                    ' The flag is set before the sweep, so a sweep that fails partway is not
                    ' retried on later writes.
                    _cleaned = True
                    For Each f As String In IO.Directory.GetFiles(Folder, "*.log")
                        If IO.File.GetLastWriteTime(f) < Date.Now.AddDays(-RetentionDays) Then IO.File.Delete(f)
                    Next
                End If
                IO.File.AppendAllText(IO.Path.Combine(Folder, Date.Now.ToString("yyyy-MM-dd") & ".log"), line & Environment.NewLine)
            Catch
            End Try
        End SyncLock
    End Sub
End Class
