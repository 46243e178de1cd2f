' Depth-first search of a WPF visual tree that returns the first descendant of type T, or Nothing
' when none exists.
Imports System.Windows
Imports System.Windows.Media

Namespace Alrevo.Tools

Public Class XamlHelper

    Public Shared Function GetVisualChild(Of T As UIElement)(ByVal parent As UIElement) As T

        Dim Visual As T = Nothing
        ' ChildCount is the last index, so a leaf gives -1 and the loop never runs.
        Dim ChildCount As Integer = VisualTreeHelper.GetChildrenCount(DirectCast(parent, DependencyObject)) - 1

        For Index As Integer = 0 To ChildCount

            Dim ChildVisual As UIElement = CType(VisualTreeHelper.GetChild(parent, Index), UIElement)
            Visual = TryCast(ChildVisual, T)
            If Visual Is Nothing Then
                Visual = GetVisualChild(Of T)(ChildVisual)
            End If
            If Visual IsNot Nothing Then Exit For

        Next

        Return Visual

    End Function

End Class

End Namespace
