' Keeps WPF menus and popups dropping in the standard direction by overwriting a private static
' field of SystemParameters through reflection. SetPopupAlignment must run first, because it looks
' up the field that each later reset writes. WndProc reacts to system setting, theme, display and
' device messages by scheduling one reset shortly afterwards.
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows
Imports System.Reflection
Imports System.ComponentModel

Namespace Alrevo.Tools
Public Class Touch

    Private Const WM_WININICHANGE As Integer = 26
    Private Const WM_DEVICECHANGE As Integer = 537
    Private Const WM_DISPLAYCHANGE As Integer = 126
    Private Const WM_THEMECHANGED As Integer = 794
    Private Const WM_SYSCOLORCHANGE As Integer = 21
    ''' <summary>
    ''' Stays Nothing until SetPopupAlignment runs, or if the field isn't found; either way every
    ''' reset does nothing.
    ''' </summary>
    Private Shared DropAlignmentField As FieldInfo

    Public Shared Sub SetPopupAlignment()
        ' Workaround for this bug: https: //connect.microsoft.com/VisualStudio/feedback/details/97944/left-handed-mice-touch-input-settings-set-the-popupmenu-alignment-to-left

        DropAlignmentField = GetType(SystemParameters).GetField("_menuDropAlignment", BindingFlags.NonPublic Or BindingFlags.Static)
        EnsureStandardPopupAlignment()
    End Sub

    Public Shared Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        Select Case msg

            Case Touch.WM_SYSCOLORCHANGE, Touch.WM_THEMECHANGED, Touch.WM_WININICHANGE, Touch.WM_DISPLAYCHANGE, Touch.WM_DEVICECHANGE
                Dim t As System.Threading.Timer = Nothing
                ' A due time of 2 ms and a period of -1 fire the callback once on a pool thread,
                ' and the callback then disposes its own timer.
                t = New System.Threading.Timer(
                                Sub(x)
                                    EnsureStandardPopupAlignment()
                                    If t IsNot Nothing Then t.Dispose()
                                End Sub,
                                      Nothing,
                                     TimeSpan.FromMilliseconds(2), TimeSpan.FromMilliseconds(-1))
        End Select

        ' Leaves handled unchanged, so other handlers still receive the message.
        Return IntPtr.Zero
    End Function

    Private Shared Sub SystemParameters_StaticPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        EnsureStandardPopupAlignment()
    End Sub

    Private Shared Sub EnsureStandardPopupAlignment()
        If SystemParameters.MenuDropAlignment AndAlso DropAlignmentField IsNot Nothing Then
            DropAlignmentField.SetValue(Nothing, False)
        End If
    End Sub

End Class
End Namespace
