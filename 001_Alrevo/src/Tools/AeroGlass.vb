' Extends the DWM glass frame of a WPF window into its client area. ExtendGlass first asks
' IsCompositionEnabled, which only queries dwmapi when SystemTools reports Vista or later. It then
' requires the window's native handle and clears both the WPF background and the HwndSource
' composition background so glass can show through. Last, it converts the margins from
' device-independent units to device pixels with the DPI factor from Graphic before making the DWM
' call.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media

Namespace Alrevo.Tools
Public Class AeroGlass
    <DllImport("user32.dll")>
    Private Shared Function GetWindowLong(hwnd As IntPtr, index As Integer) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SetWindowLong(hwnd As IntPtr, index As Integer, newStyle As Integer) As Integer
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hwnd As IntPtr, hwndInsertAfter As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, flags As UInteger) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hwnd As IntPtr, msg As UInteger, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function


    ''' <summary>
    ''' Fields follow the native margins layout of left, right, top, bottom widths, which is the
    ''' order DwmExtendFrameIntoClientArea reads them in.
    ''' </summary>
    Public Structure MARGINS
        Public Left As Integer
        Public Right As Integer
        Public Top As Integer
        Public Bottom As Integer

        ''' <summary>
        ''' Each side is scaled by the DPI factor and truncated toward zero with Fix; for example, a
        ''' top of 10 at a height factor of 1.25 gives 12.5, stored as 12 pixels.
        ''' </summary>
        Public Sub New(t As Thickness, DPIFactor As Size)
            Left = CInt(Fix(t.Left * DPIFactor.Width))
            Right = CInt(Fix(t.Right * DPIFactor.Width))
            Top = CInt(Fix(t.Top * DPIFactor.Height))
            Bottom = CInt(Fix(t.Bottom * DPIFactor.Height))
        End Sub
    End Structure

    ''' <summary>
    ''' PreserveSig False turns a failing HRESULT into an exception instead of a return value, so a
    ''' DWM error propagates out of ExtendGlass.
    ''' </summary>
    <DllImport("dwmapi.dll", PreserveSig:=False)>
    Private Shared Sub DwmExtendFrameIntoClientArea(hwnd As IntPtr, ByRef frameMargins As MARGINS)
    End Sub

    <DllImport("dwmapi.dll", PreserveSig:=False)>
    Private Shared Function DwmIsCompositionEnabled() As Boolean
    End Function

    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_EX_DLGMODALFRAME As Integer = &H1
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const SWP_FRAMECHANGED As Integer = &H20

    Private Const WM_SETICON As UInteger = &H80


    ''' <summary>
    ''' The OS check keeps dwmapi.dll from being called on systems before Vista, where the DWM
    ''' functions do not exist.
    ''' </summary>
    Public Shared Function IsCompositionEnabled() As Boolean
        If SystemTools.RunsOnVista() = True Then
            Return DwmIsCompositionEnabled()
        Else
            Return False
        End If
    End Function

    Public Shared Function ExtendGlass(window As Window, margin As Thickness) As Boolean
        If Not IsCompositionEnabled() Then
            Return False
        End If

        ' The handle stays zero until the window's native source exists, which is why unshown
        ' windows are rejected below.
        Dim handle As IntPtr = (New System.Windows.Interop.WindowInteropHelper(window)).Handle

        If handle = IntPtr.Zero Then
            Throw New InvalidOperationException("The Window must be shown before extending glass.")
        End If

        'setting a transparent, black background means nothing will
        ' be drawn on the window except for glass
        window.Background = Brushes.Transparent
        ' The WPF background alone is not enough: the HWND's own composition surface must also be
        ' transparent for the glass to be visible.
        HwndSource.FromHwnd(handle).CompositionTarget.BackgroundColor = Colors.Transparent

        Dim DPIFactor As Size = Graphic.GetDPIFactor(window)
        Dim glassMargins As New MARGINS(margin, DPIFactor)

        DwmExtendFrameIntoClientArea(handle, glassMargins)

        ' True means DWM accepted the margins, because any DWM failure would already have thrown.
        Return True
    End Function

End Class
End Namespace
