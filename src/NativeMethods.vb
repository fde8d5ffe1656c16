' Declares the user32 calls and constants used to embed the preview window in its host, read the
' host's client size, check the host still exists, and set DPI awareness.
Imports System.Runtime.InteropServices

Friend Module NativeMethods

    Public Const GWL_STYLE As Integer = -16
    Public Const WS_CHILD As Integer = &H40000000
    Public Const WS_VISIBLE As Integer = &H10000000
    Public Const WS_POPUP As Integer = &H80000000


    ''' <summary>
    ''' Sequential layout matches the native RECT of four integers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer, Top As Integer, Right As Integer, Bottom As Integer
    End Structure


    <DllImport("user32.dll")>
    Public Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Public Function SetParent(hWndChild As IntPtr, hWndNewParent As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' ByRef lets the native call fill in the caller's structure.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Function GetClientRect(hWnd As IntPtr, ByRef rect As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function SetProcessDPIAware() As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function GetWindowDpiAwarenessContext(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Function SetThreadDpiAwarenessContext(dpiContext As IntPtr) As IntPtr
    End Function

End Module
