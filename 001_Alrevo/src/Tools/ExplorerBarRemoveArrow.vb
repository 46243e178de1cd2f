' A creation filter for the Infragistics explorer bar that removes the navigation overflow
' quick-customize button from the element tree, so the button is never shown.
Imports Infragistics.Win.UltraWinExplorerBar

Namespace Alrevo.Tools
''' <summary>
''' http://www.infragistics.com/community/forums/t/81203.aspx
''' </summary>
Public Class ExplorerBarRemoveArrow
    Implements Infragistics.Win.IUIElementCreationFilter

    Public Function BeforeCreateChildElements(ByVal parent As Infragistics.Win.UIElement) As Boolean _
                Implements Infragistics.Win.IUIElementCreationFilter.BeforeCreateChildElements
        ' VB's And is not short-circuit, so both tests run every time. The Nothing check stops the
        ' Remove call when the element has no parent.
        If TypeOf (parent) Is NavigationOverflowQuickCustomizeButtonUIElement And Not parent.Parent Is Nothing Then
            parent.Parent.ChildElements.Remove(parent)
        End If

        ' Returning False lets the default creation of child elements go on for every element.
        Return False
    End Function

    ' This method adds nothing to the parent.
    Public Sub AfterCreateChildElements(ByVal parent As Infragistics.Win.UIElement) _
                Implements Infragistics.Win.IUIElementCreationFilter.AfterCreateChildElements


    End Sub
End Class

End Namespace
