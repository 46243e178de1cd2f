Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Namespace Alrevo.Tools
''' <summary>
''' Shows or hides the maximize and minimize buttons of a WPF window. A window without a handle
''' yet gets the change once its handle is created.
''' </summary>
Public Class WindowCustomizer
    <DllImport("user32.dll")>
    Private Shared Function GetWindowLong(hwnd As IntPtr, index As Integer) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SetWindowLong(hwnd As IntPtr, index As Integer, newStyle As Integer) As Integer
    End Function

    Private Const GWL_STYLE As Integer = -16
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000

    Public Shared Sub SetCanMaximize(Window As Window, Value As Boolean)
        SetStyle(Window, WS_MAXIMIZEBOX, Value)
    End Sub

    Public Shared Sub SetCanMinimize(Window As Window, Value As Boolean)
        SetStyle(Window, WS_MINIMIZEBOX, Value)
    End Sub

    Private Shared Sub SetStyle(Window As Window, Flag As Integer, Value As Boolean)
        Dim hwnd As IntPtr = New WindowInteropHelper(Window).Handle
        If hwnd = IntPtr.Zero Then
            AddHandler Window.SourceInitialized, Sub() SetStyle(Window, Flag, Value)
            Exit Sub
        End If
        Dim Style As Integer = GetWindowLong(hwnd, GWL_STYLE)
        SetWindowLong(hwnd, GWL_STYLE, If(Value, Style Or Flag, Style And Not Flag))
    End Sub
End Class
End Namespace
