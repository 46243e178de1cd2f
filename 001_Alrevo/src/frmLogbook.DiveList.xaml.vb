' Builds and fills the logbook window's dive list. SetupDiveList reads column labels, widths, sort
' order and the field list from the Logbook\DiveList settings, then either sizes the three
' designed columns or replaces every column after the first with one per stored label.
' LoadDiveList queries the dives, using a given SQL string or the ListColumns and ListDesc values
' that SetupDiveList sets, and then restores or picks a selection.
Imports System.Windows.Controls
Imports System.Windows
Imports Alrevo.Common
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack
Imports Alrevo.Enumerations
Imports Alrevo.Logbook
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Bars

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

#Region "Fields"

    ''' <summary>
    ''' Reset to False by LoadDiveList on every reload.
    ''' </summary>
    Private NewDiveAdded As Boolean


#End Region 'Fields

#Region "Methods"

    Private Sub SetupDiveList()
        Dim labels As String = Settings.GetString("Logbook\DiveList", "Labels", "")
        Dim widths As String = Settings.GetString("Logbook\DiveList", "Columns", "")
        Dim UserColumns() As String = Nothing
        Dim UserWidths() As String = Nothing
        Dim i As Integer
        Dim width As Double
        Try
            ListDesc = Converter.Format.ToBoolean(Settings.GetString("Logbook\DiveList", "SortDesc", "0"))
            ListColumns = Settings.GetString("Logbook\DiveList", "Fields", "Divedate,Place")
            If labels <> "" Then UserColumns = labels.Split(","c)
            If widths <> "" Then UserWidths = widths.Split(","c)
            ' With no stored labels, the designed columns keep their bindings; only headers and
            ' widths change.
            If UserColumns Is Nothing Then
                grdDives.Columns(0).Header = lngDLL.LoadText(18184)
                grdDives.Columns(1).Header = lngDLL.LoadText(18185)
                grdDives.Columns(2).Header = lngDLL.LoadText(18014, True)
                If UserWidths Is Nothing Then
                    widths = Settings.GetString("Logbook\DiveList", "Columns", "50,83,100")
                    UserWidths = widths.Split(","c)
                End If
                For i = 0 To grdDives.Columns.Count - 1
                    ' A width is used only if it is numeric and strictly between 10 and 1000;
                    ' otherwise the column gets 80.
                    If i < UserWidths.Length AndAlso IsNumeric(UserWidths(i)) AndAlso CDbl(UserWidths(i)) < 1000 AndAlso CDbl(UserWidths(i)) > 10 Then
                        grdDives.Columns(i).Width = CDbl(UserWidths(i))
                    Else
                        grdDives.Columns(i).Width = 80
                    End If
                Next
            Else
                ' UserWidths needs one entry for the fixed first column plus one per label. ReDim
                ' to UserColumns.Length gives Length+1 slots. For example, labels "Place,Depth"
                ' with widths "50,80" become 50,80,80.
                If UserWidths Is Nothing OrElse UserWidths.Length <= UserColumns.Length Then
                    ReDim UserWidths(UserColumns.Length)
                    UserWidths(0) = CStr(50)
                    For i = 1 To UserWidths.Length - 1
                        UserWidths(i) = CStr(80)
                    Next
                End If
                ' Removes from the end down to index 1, so column 0 stays and the indexes still to
                ' be removed stay valid.
                For i = grdDives.Columns.Count - 1 To 1 Step -1
                    grdDives.Columns.RemoveAt(i)
                Next
                grdDives.Columns(0).Header = lngDLL.LoadText(18184)
                If UserWidths.Length > 0 AndAlso IsNumeric(UserWidths(0)) AndAlso CDbl(UserWidths(0)) < 1000 AndAlso CDbl(UserWidths(0)) > 10 Then
                    grdDives.Columns(0).Width = CDbl(UserWidths(0))
                Else
                    grdDives.Columns(0).Width = 80
                End If
                If UserColumns.Length > 0 Then
                    For i = 0 To UserColumns.Length - 1
                        ' Label i takes width i+1 because width 0 belongs to column 0. The
                        ' Length-1 bound keeps i+1 inside the array.
                        If i < UserWidths.Length - 1 AndAlso IsNumeric(UserWidths(i + 1)) AndAlso CDbl(UserWidths(i + 1)) < 1000 AndAlso CDbl(UserWidths(i + 1)) > 10 Then
                            width = CDbl(UserWidths(i + 1))
                        Else
                            width = 80
                        End If
                        ' Each added column binds to row index i+1, so label order must match the
                        ' order of the row's fields.
                        grdDives.Columns.Add(New GridViewColumn() With {.Header = UserColumns(i), .Width = width, .DisplayMemberBinding = New System.Windows.Data.Binding("[" & CStr(i + 1) & "]")})
                    Next
                End If
            End If
        Catch ex As Exception
            ' On any failure, falls back to the three-column layout, with the added columns bound
            ' to row indexes 1 and 2.
            For i = grdDives.Columns.Count - 1 To 1 Step -1
                grdDives.Columns.RemoveAt(i)
            Next
            grdDives.Columns(0).Header = lngDLL.LoadText(18184)
            grdDives.Columns(0).Width = 60
            grdDives.Columns.Add(New GridViewColumn() With {.Header = lngDLL.LoadText(18185), .Width = 83, .DisplayMemberBinding = New System.Windows.Data.Binding("[1]")})
            grdDives.Columns.Add(New GridViewColumn() With {.Header = lngDLL.LoadText(18014, True), .Width = 100, .DisplayMemberBinding = New System.Windows.Data.Binding("[2]")})
        End Try
    End Sub

    Private Sub LoadDiveList()
        LoadDiveList("")
    End Sub

    Private Sub LoadDiveList(SQLstr As String)
        Dim DiveID As Integer
        ' The first selected item's Tag is kept as the dive ID so the same dive can be selected
        ' again after the reload. -1 marks no selection.
        If lstDives.SelectedItems.Count > 0 Then
            DiveID = CInt(lstDives.SelectedItems(0).Tag)
        Else
            DiveID = -1
        End If
        ' Called before ItemsSource is replaced, so pending edits are handled while the old list
        ' is still shown.
        PromptToSave()
        If SQLstr <> "" Then
            lstDives.ItemsSource = Logbook.Collections.GetDiveList(SQLstr)
        Else
            lstDives.ItemsSource = Logbook.Collections.GetDiveList(ListColumns, ListDesc)
        End If
        NewDiveAdded = False
        If lstDives.Items.Count > 0 Then
            LayoutCtrl.IsEnabled = True
            ' With nothing selected before, the newest dive is chosen. It is first when sorted
            ' descending and last otherwise.
            If DiveID = -1 Then
                'By default select latest
                If ListDesc Then
                    NavigateFirst()
                Else
                    NavigateLast()
                End If
            Else
                NavigateToID(DiveID)
            End If
        Else
            ' An empty list disables the layout control, so no dive can be edited.
            LayoutCtrl.IsEnabled = False
        End If
        LoadJumplist()
    End Sub

    Private Sub LoadDive()
        ' Forwards -1L to the Long overload.
        LoadDive(-1L)
    End Sub

#End Region 'Methods

End Class
End Namespace
