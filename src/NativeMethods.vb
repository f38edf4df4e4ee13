Imports System.Runtime.InteropServices

''' <summary>
''' The user32 calls the program makes: tint window styles and alpha, icon handles, the colour
''' dialog's fields, global hotkeys and the text box cue banner.
''' </summary>
Friend NotInheritable Class NativeMethods
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Passed to SetWindowPos to keep a window above all windows that are not topmost.
    ''' </summary>
    Public Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)

    <DllImport("user32.dll")>
    Public Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetLayeredWindowAttributes(hWnd As IntPtr, crKey As Integer, bAlpha As Byte, dwFlags As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetAncestor(hWnd As IntPtr, gaFlags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetDlgItemInt(hDlg As IntPtr, nIDDlgItem As Integer, ByRef lpTranslated As Integer, bSigned As Boolean) As UInteger
    End Function

    <DllImport("user32.dll")>
    Public Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function
End Class
