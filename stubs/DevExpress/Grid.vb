' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Grid: the grid control is a WPF DataGrid whose
' columns are made from the fields of its ItemsSource; its table view holds the view settings.
Imports System.Windows.Markup

Namespace DevExpress.Xpf.Grid

    Public Enum AutoGenerateColumnsMode
        None
        AddNew
        RemoveOld
        KeepOld
    End Enum

    Public Enum MultiSelectMode
        None
        Row
        Cell
    End Enum

    Public Enum GridViewNavigationStyle
        Row
        Cell
        None
    End Enum

    Public Class TableView
        Inherits FrameworkContentElement

        Public Property ShowGroupPanel As Boolean = True
        Public Property AutoWidth As Boolean
        Public Property NavigationStyle As GridViewNavigationStyle = GridViewNavigationStyle.Cell
        Public Property ShowIndicator As Boolean = True
    End Class

    Public Class GridControl
        Inherits ContentControl

        Private ReadOnly DataGrid As New DataGrid With {.AutoGenerateColumns = False}

        Public Sub New()
            Content = DataGrid
        End Sub

        Public Property AutoGenerateColumns As AutoGenerateColumnsMode = AutoGenerateColumnsMode.AddNew
        Public Property SelectionMode As MultiSelectMode
        Public Property View As TableView
    End Class

End Namespace
