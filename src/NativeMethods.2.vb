Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Win32 user32 imports used by the saver to handle windows and DPI.
''' </summary>
Module NativeMethods
    <DllImport("user32.dll", EntryPoint:="SetParent")>
    Public Function SetParent(ByVal child As IntPtr, ByVal newParent As IntPtr) As IntPtr : End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Public Function GetWindowLong(ByVal hWnd As IntPtr, ByVal index As Integer) As Integer : End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Public Function SetWindowLong(ByVal hWnd As IntPtr, ByVal index As Integer, ByVal value As Integer) As Integer : End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowDpiAwarenessContext")>
    Public Function GetWindowDpiAwarenessContext(ByVal hWnd As IntPtr) As IntPtr : End Function
    <DllImport("user32.dll", EntryPoint:="SetThreadDpiAwarenessContext")>
    Public Function SetThreadDpiAwarenessContext(ByVal context As IntPtr) As IntPtr : End Function
    <DllImport("user32.dll", EntryPoint:="GetClientRect")>
    Public Function GetClientRect(ByVal hWnd As IntPtr, ByRef rect As RECT) As Boolean : End Function
    <DllImport("user32.dll", EntryPoint:="IsWindow")>
    Public Function IsWindow(ByVal hWnd As IntPtr) As Boolean : End Function
    <DllImport("user32.dll", EntryPoint:="SetProcessDPIAware")>
    Public Function SetProcessDPIAware() As Boolean : End Function
    ''' <summary>
    ''' Index that makes GetWindowLong and SetWindowLong read or write the window style bits.
    ''' </summary>
    Public Const GWL_STYLE As Integer = -16
    Public Const WS_CHILD As Integer = &H40000000
    ''' <summary>
    ''' The hex literal is typed Integer, so this is the sign bit and the value is negative. Bitwise
    ''' Or and And tests still work.
    ''' </summary>
    Public Const WS_POPUP As Integer = &H80000000
    ''' <summary>
    ''' Field order and 32-bit types match the Win32 RECT that GetClientRect fills by position. In
    ''' the client rectangle, Left and Top are 0.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer, Top As Integer, Right As Integer, Bottom As Integer
    End Structure
End Module
