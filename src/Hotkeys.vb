''' <summary>
''' The global hotkey Ctrl+Alt+S, which switches the sunscreen on and off from any program. A
''' hidden window of its own receives the hotkey message.
''' </summary>
Public NotInheritable Class Hotkeys
    Inherits NativeWindow
    Implements IDisposable

    Private Const WM_HOTKEY As Integer = &H312
    Private Const ToggleId As Integer = 1
    ''' <summary>MOD_ALT Or MOD_CONTROL, with the S key.</summary>
    Private Const Modifiers As Integer = &H1 Or &H2
    Private _registered As Boolean

    Public Sub New()
        CreateHandle(New CreateParams() With {.Caption = ""})
    End Sub

    ''' <summary>
    ''' Registers the hotkey when enabled and releases it when not. A failed registration, such as
    ''' keys already taken by another program, is only logged.
    ''' </summary>
    Public Sub SetEnabled(enabled As Boolean)
        If enabled = _registered Then Return
        If enabled Then
            _registered = NativeMethods.RegisterHotKey(Handle, ToggleId, Modifiers, Keys.S)
            If Not _registered Then Log.Warn("The hotkey Ctrl+Alt+S could not be registered")
        Else
            NativeMethods.UnregisterHotKey(Handle, ToggleId)
            _registered = False
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_HOTKEY AndAlso m.WParam.ToInt32() = ToggleId Then
            ' The same as the tray menu's on/off item.
            AppHost.Sunscreen.Toggle()
            AppHost.SaveSettings()
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetEnabled(False)
        ' Mono throws here as in ExitWatcher.Dispose.
        Try
            DestroyHandle()
        Catch ex As InvalidCastException
        End Try
    End Sub
End Class
