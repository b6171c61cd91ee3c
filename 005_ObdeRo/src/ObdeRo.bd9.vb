' Declares two private user32 entry points: SetWindowLong changes a window attribute by index, and
' GetWindowRect fills a WindowRect with the window's screen bounds.
Imports System.IO.IsolatedStorage
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports MelnoRo
Imports Microsoft.Win32
Partial Public Class ObdeRo

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a call failed.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLong", SetLastError:=True)>
    Private Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As WindowRect) As Boolean
    End Function

End Class
