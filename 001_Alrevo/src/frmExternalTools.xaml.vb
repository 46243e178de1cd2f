' Manages a list of external programs kept in the settings store under one category, with each key
' being a tool's name and each value its file path. On load the window sets its captions from the
' language texts and builds the list from settings. Adding, deleting, renaming and path edits all
' write to settings first and then call LoadTools, which rebuilds every list item from the stored
' entries. The text boxes change the selected item as the user types, but only losing focus writes
' those changes to settings.
Imports System.Windows
Imports System.Windows.Controls
Imports Alrevo
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Alrevo
Public Class frmExternalTools
    Inherits System.Windows.Window

    ''' <summary>
    ''' Settings category holding every tool, as name-to-path string pairs.
    ''' </summary>
    Const Category As String = "Extern"

    Private Sub frmExternalTools_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Translate()
        LoadTools()
    End Sub

    Private Sub Translate()
        With Common.lngDLL
            Title = .LoadText(2132)
            tbbAdd.Text = .LoadText(2130)
            tbbDelete.Text = .LoadText(4556)
            tbbLaunch.Text = .LoadText(4557)
            btnClose.Content = .LoadText(4560)
            grdColumns.Columns.Item(1).Header = .LoadText(2133)
            grdColumns.Columns.Item(2).Header = .LoadText(2134)
        End With
    End Sub

    Private Sub LoadTools()
        LoadTools("")
    End Sub

    ''' <summary>
    ''' Rebuilds the list in sorted key order, so an index in li matches the list index. An empty
    ''' SelectedKey keeps the current selection: by name if that key still exists, otherwise by the
    ''' same index if it is in range, otherwise the first item. For example, with A, B, C and B
    ''' selected, deleting B reloads A and C; "B" is gone and 2 &gt; 1, so index 1 selects C.
    ''' </summary>
    Private Sub LoadTools(SelectedKey As String)
        Dim li As List(Of String) = New List(Of String)(Settings.GetAllStrings(Category))
        li.Sort()
        Dim i As Integer
        Dim tt As ToolItem
        Dim key, value As String
        'List
        Dim oldselected As String
        ' When a key is passed, oldindex is left at its default 0, so an unknown key selects the
        ' first item.
        Dim oldindex As Integer
        If SelectedKey = "" Then
            If lstTools.SelectedItems.Count > 0 Then
                oldselected = CType(lstTools.SelectedItems(0), ToolItem).Name
                oldindex = lstTools.SelectedIndex
            Else
                oldselected = ""
                oldindex = 0
            End If
        Else
            oldselected = SelectedKey
        End If
        lstTools.Items.Clear()
        For i = 0 To li.Count - 1
            key = li.Item(i)
            value = Settings.GetString(Category, key, "")
            ' Name and Text start equal. Text changes while the name box is edited, and Name keeps
            ' the key still stored until the rename is saved.
            tt = New ToolItem With {.Name = key, .Text = key, .Path = value, .Icon = Tools.Graphic.ExtractAssociatedIcon(value, False)}
            lstTools.Items.Add(tt)
        Next
        If lstTools.Items.Count > 0 Then
            If li.Contains(oldselected) Then
                lstTools.SelectedIndex = li.IndexOf(oldselected)
            ElseIf lstTools.Items.Count > oldindex Then
                lstTools.SelectedIndex = oldindex
            Else
                lstTools.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub lstTools_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstTools.SelectionChanged
        If lstTools.SelectedItem IsNot Nothing Then
            ' Setting the boxes raises their TextChanged handlers, which write the same values
            ' back into the selected item.
            txtName.Text = CType(lstTools.SelectedItem, ToolItem).Name
            txtPath.Text = CType(lstTools.SelectedItem, ToolItem).Path
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub tbbAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbAdd.Click
        Dim ofd As New Microsoft.Win32.OpenFileDialog()
        ofd.Filter = Common.lngDLL.LoadText(18543) & " (*.*)|*.*"
        If ofd.ShowDialog Then
            Dim basename As String = Tools.File.FileOnly(ofd.FileName, True)
            Dim newname As String = basename
            Dim i As Integer = 1
            ' Makes the name unique in one pass over the sorted items, bumping a numeric suffix on
            ' each match. For example, with "calc" and "calc2" present, "calc" becomes "calc2" and
            ' then "calc3".
            For Each tt As ToolItem In lstTools.Items
                If tt.Name = newname Then
                    i += 1
                    newname = basename & i.ToString()
                End If
            Next
            Settings.SaveString(Category, newname, ofd.FileName)
            ' Reloads with the new key so the added tool ends up selected.
            LoadTools(newname)
        End If
    End Sub

    Private Sub tbbDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbDelete.Click
        If lstTools.SelectedItem IsNot Nothing Then
            Settings.DeleteSetting(Category, CType(lstTools.SelectedItem, ToolItem).Name)
            LoadTools()
        End If
    End Sub

    Private Sub tbbLaunch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tbbLaunch.Click
        If lstTools.SelectedItem IsNot Nothing Then
            Tools.File.OpenFile(CType(lstTools.SelectedItem, ToolItem).Path)
        End If
    End Sub

    ''' <summary>
    ''' Updates only the item in memory. The rename is saved in txtName_LostFocus.
    ''' </summary>
    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtName.TextChanged
        If lstTools.SelectedItem IsNot Nothing Then
            CType(lstTools.SelectedItem, ToolItem).Text = txtName.Text
        End If
    End Sub

    ''' <summary>
    ''' Commits a rename. If another item already shows the same text, "2" is appended to the box,
    ''' and through TextChanged also to the selected item's Text. The entry under the old key (Name)
    ''' is then deleted, and the path is saved under the new text.
    ''' </summary>
    Private Sub txtName_LostFocus(ByVal sender As Object, e As RoutedEventArgs) Handles txtName.LostFocus
        If lstTools.SelectedItems.Count = 1 Then
            For Each tt As ToolItem In lstTools.Items
                If tt IsNot lstTools.SelectedItem Then
                    If tt.Text = CType(lstTools.SelectedItem, ToolItem).Text Then
                        txtName.Text &= "2"
                    End If
                End If
            Next
            Settings.DeleteSetting(Category, CType(lstTools.SelectedItem, ToolItem).Name)
            Settings.SaveString(Category, CType(lstTools.SelectedItem, ToolItem).Text, CType(lstTools.SelectedItem, ToolItem).Path)
            CType(lstTools.SelectedItem, ToolItem).Name = CType(lstTools.SelectedItem, ToolItem).Text
            LoadTools()
        End If
    End Sub

    ''' <summary>
    ''' Updates only the item in memory. Settings are written on lost focus.
    ''' </summary>
    Private Sub txtPath_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtPath.TextChanged
        If lstTools.SelectedItem IsNot Nothing Then
            CType(lstTools.SelectedItem, ToolItem).Path = txtPath.Text
        End If
    End Sub

    Private Sub txtPath_LostFocus(ByVal sender As Object, e As RoutedEventArgs) Handles txtPath.LostFocus
        If lstTools.SelectedItem IsNot Nothing Then
            ' Saves under the item's current Text, overwriting the value stored for that key.
            Settings.SaveString(Category, CType(lstTools.SelectedItem, ToolItem).Text, CType(lstTools.SelectedItem, ToolItem).Path)
            LoadTools()
        End If
    End Sub

    Private Class ToolItem
        Public Property Icon As ImageSource
        Public Property Text As String
        Public Property Name As String
        Public Property Path As String
    End Class

End Class
End Namespace
