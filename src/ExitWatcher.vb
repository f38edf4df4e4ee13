''' <summary>
''' A hidden top-level window that hears Windows end the session, or an installer close the
''' program, and saves everything before the process is ended.
''' </summary>
Public NotInheritable Class ExitWatcher
    Inherits NativeWindow
    Implements IDisposable

    Private Const WM_ENDSESSION As Integer = &H16

    Public Sub New()
        CreateHandle(New CreateParams() With {.Caption = ""})
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' A non-zero wParam means the session really ends; the Restart Manager sends the same.
        If m.Msg = WM_ENDSESSION AndAlso m.WParam <> IntPtr.Zero Then
            AppHost.ShutdownNow()
            AppHost.RequestExit()
        End If
        MyBase.WndProc(m)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Mono's DestroyHandle throws InvalidCastException for a window that is not a control's
        ' (XplatUIX11.DestroyWindow casts it to Control.ControlNativeWindow).
        Try
            DestroyHandle()
        Catch ex As InvalidCastException
        End Try
    End Sub
End Class
