' Lets the user review and repair the image file paths stored in several database tables. The
' tables are the logbook's picture list and single- or double-path tables such as Country, City,
' Brevets and Personal. Choosing an entry from the data menu sets CurData and the shared
' column-name fields, and loads that table into Grid1 through Common.LogDB. LoadPreview,
' ValidateImages, ApplyChanges and the text-box handlers then all read those same fields. Edits
' stay in DisplayTable, which is a DataTable, until ApplyChanges turns the Modified and Deleted
' rows into SQL UPDATE and DELETE statements. Any step that would discard pending edits (closing,
' switching tables, refreshing) first counts those rows and asks the user.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid
Imports Microsoft.Win32
Namespace Alrevo
Public Class frmPhotoManager
    ''' <summary>
    ''' Set by the Loaded handler and cleared on the first Closing pass, so the save prompt and
    ''' window-size saving run at most once per open.
    ''' </summary>
    Private MeIsOpen As Boolean
    ''' <summary>
    ''' One value per data-menu entry. mnuData_Click maps menu Tags to these values, and LoadData's
    ''' Select Case turns each value into a table, its path columns and its query.
    ''' </summary>
    Private Enum eDataType
        Logbook
        Country
        City
        Place
        Buddy
        Equipment
        Shop
        Trip
        Fish
        Brevets
        Personal
    End Enum
    ''' <summary>
    ''' The table currently shown. Many handlers branch on it, above all on Logbook, whose second
    ''' column holds text rather than a path.
    ''' </summary>
    Private CurData As eDataType
    ''' <summary>
    ''' Set together by LoadData for the current table. PathColName2 is empty for single-path tables
    ''' and is "Description" for Logbook. BlobColName names the column holding a stored image copy,
    ''' or is empty when there is none.
    ''' </summary>
    Private TableName As String, PathColName1 As String, PathColName2 As String, BlobColName As String
    ''' <summary>
    ''' The DataTable bound to Grid1. Its row states (Modified, Deleted) are the only record of
    ''' pending edits until ApplyChanges writes them.
    ''' </summary>
    Private DisplayTable As DataTable
    ''' <summary>
    ''' Returned by Grid1_CustomUnboundColumnData as the Status cell value for rows flagged as not
    ''' linked or not found.
    ''' </summary>
    Private NotLinkedImage As ImageSource = Tools.SystemTools.GetImageFromResource("Controls\Images\LinkBroken.png")
    Private NotFoundImage As ImageSource = Tools.SystemTools.GetImageFromResource("Controls\Images\FileNotFound.png")
    ''' <summary>
    ''' Row indexes flagged as not linked (Logbook only) or not found. They feed the two counter
    ''' labels and the matching Select-menu entries. ValidateImages rebuilds both lists, and the
    ''' unbound-column handler keeps them updated.
    ''' </summary>
    Private NotLinkedList As New List(Of Integer)
    Private NotFoundList As New List(Of Integer)
    ''' <summary>
    ''' True while a Select-menu action changes the selection row by row, so each SelectionChanged
    ''' event skips LoadPreview. The menu handler then calls LoadPreview once at the end.
    ''' </summary>
    Private BulkSelect As Boolean = False

#Region "Init & DeInit"

    ''' <summary>
    ''' Applies the application-wide DevExpress theme to the grid. Any failure is swallowed, so the
    ''' window still opens with the default look.
    ''' </summary>
    Private Sub frmPhotoManager_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        Try
            DevExpress.Xpf.Core.ThemeManager.SetTheme(Grid1, Common.DevExpressTheme)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Translate runs before SetupGrid and LoadData, so the menu headers already exist when
    ''' LoadData reads column header texts. Logbook is the table shown first.
    ''' </summary>
    Private Sub frmPhotoManager_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' On older or unthemed systems the bottom panel and sidebar fall back to system control
        ' colors.
        If Not Tools.SystemTools.RunsOnVista OrElse Not Tools.SystemTools.AppIsThemed Then ModifyForXP()
        MeIsOpen = True
        Tools.SystemTools.GetWindowSize(Me, WindowState.Normal, New Size(800, 600), Tools.SystemTools.GetCenterParent(Common.MainForm, Me))
        Translate()
        ' Pumps pending messages so the window can draw before the grid loads, which may take a
        ' while.
        Forms.Application.DoEvents()
        SetupGrid()
        LoadData(eDataType.Logbook)
    End Sub

    ''' <summary>
    ''' F5 goes through the Refresh button, so it gets the same unsaved-changes warning as a click.
    ''' </summary>
    Private Sub frmPhotoManager_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.F5 Then tbbRefresh.PerformClick()
    End Sub

    ''' <summary>
    ''' Closing with unsaved grid edits offers to write them to the database first. The window size
    ''' is saved either way.
    ''' </summary>
    Private Sub frmPhotoManager_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If MeIsOpen Then
            MeIsOpen = False
            ' Commits the cell being edited so that edit shows up in the row-state counts below.
            GridView1.CommitEditing()
            Dim x As Integer, y As Integer
            Try
                ' UBound of an empty Select result is -1, so adding 1 gives the row count, for
                ' example 0 when nothing was modified.
                x = UBound(DisplayTable.Select("", "", DataViewRowState.ModifiedCurrent)) + 1
                y = UBound(DisplayTable.Select("", "", DataViewRowState.Deleted)) + 1
            Catch ex As System.Exception
                ' If the counting throws, both counts become 0 and the window closes without
                ' asking.
                x = 0 : y = 0 : Exit Try
            End Try
            ' Choosing No drops the pending edits. ApplyChanges(False) skips reloading the grid
            ' because the window is closing.
            If (x > 0 Or y > 0) AndAlso MessageBox.Show(Common.lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then ApplyChanges(False)
            Tools.SystemTools.SetWindowSize(Me)
            Common.MainForm.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Swaps the panel backgrounds and borders for system brushes, used only when the Loaded
    ''' handler finds an older OS or no visual theme.
    ''' </summary>
    Private Sub ModifyForXP()
        panBottom.Background = SystemColors.ControlBrush
        panBottom.BorderBrush = SystemColors.ControlDarkBrush
        panSidebar.Background = SystemColors.ControlBrush
        panSidebar.BorderBrush = SystemColors.ControlDarkBrush
    End Sub

#End Region

#Region "UI"

    ''' <summary>
    ''' Loads every caption and tooltip from the language library. Items are addressed by position,
    ''' so reordering the toolbar menus in XAML changes which header each item gets.
    ''' </summary>
    Private Sub Translate()
        With Common.lngDLL
            Me.Title = .LoadText(21000) & " - " & .LoadText(2114)

            tbbData.Text = .LoadText(3009)
            tbbZebra.ToolTip = .LoadText(3007)
            tbbSidebar.ToolTip = .LoadText(3014)
            tbbFirst.ToolTip = .LoadText(3010)
            tbbPrevious.ToolTip = .LoadText(3011)
            tbbNext.ToolTip = .LoadText(3012)
            tbbLast.ToolTip = .LoadText(3013)
            tbbRefresh.Text = .LoadText(5203)
            tbbRefresh.ToolTip = Tools.SystemTools.GetShortcutString(.LoadText(5203), Forms.Shortcut.F5)
            tbbApply.Text = .LoadText(3017)
            tbbSelect.Text = .LoadText(2142)
            tbbOpenWith.Text = .LoadText(4557)
            tbbDelete.Text = .LoadText(4556)
            tbbDelete.ToolTip = .LoadText(4556)
            tbbConvertPath.Text = .LoadText(21019)
            tbbConvertPath.ToolTip = .LoadText(21020)
            ' Eleven data-menu headers, one per eDataType member. Which table each item loads is
            ' decided by its Tag in mnuData_Click, not by this position.
            CType(tbbData.Items(0), System.Windows.Controls.MenuItem).Header = .LoadText(2114)
            CType(tbbData.Items(1), System.Windows.Controls.MenuItem).Header = .LoadText(2123)
            CType(tbbData.Items(2), System.Windows.Controls.MenuItem).Header = .LoadText(2124)
            CType(tbbData.Items(3), System.Windows.Controls.MenuItem).Header = .LoadText(2125)
            CType(tbbData.Items(4), System.Windows.Controls.MenuItem).Header = .LoadText(2126)
            CType(tbbData.Items(5), System.Windows.Controls.MenuItem).Header = .LoadText(2066)
            CType(tbbData.Items(6), System.Windows.Controls.MenuItem).Header = .LoadText(4586)
            CType(tbbData.Items(7), System.Windows.Controls.MenuItem).Header = .LoadText(4587)
            CType(tbbData.Items(8), System.Windows.Controls.MenuItem).Header = .LoadText(4594)
            CType(tbbData.Items(9), System.Windows.Controls.MenuItem).Header = .LoadText(13033)
            CType(tbbData.Items(10), System.Windows.Controls.MenuItem).Header = .LoadText(13000)
            ' Indexes 3 and 6 of the Select menu get no header here. The remaining indexes cover
            ' select all, none, inverse, not linked, not found and by path.
            CType(tbbSelect.Items(0), System.Windows.Controls.MenuItem).Header = .LoadText(20026)
            CType(tbbSelect.Items(1), System.Windows.Controls.MenuItem).Header = .LoadText(20027)
            CType(tbbSelect.Items(2), System.Windows.Controls.MenuItem).Header = .LoadText(20028)
            CType(tbbSelect.Items(4), System.Windows.Controls.MenuItem).Header = .LoadText(21001)
            CType(tbbSelect.Items(5), System.Windows.Controls.MenuItem).Header = .LoadText(21002)
            CType(tbbSelect.Items(7), System.Windows.Controls.MenuItem).Header = .LoadText(21003)
            CType(tbbOpenWith.Items(0), System.Windows.Controls.MenuItem).Header = .LoadText(21012)
            CType(tbbOpenWith.Items(1), System.Windows.Controls.MenuItem).Header = .LoadText(21004)
            CType(tbbOpenWith.Items(2), System.Windows.Controls.MenuItem).Header = .LoadText(21005)

            lblPath.Text = .LoadText(2134) & ":"
            lblDescription.Text = .LoadText(13254)

            btnOpen1.ToolTip = .LoadText(7096)
            btnOpen2.ToolTip = .LoadText(7096)

            ' The counters start at zero. Grid1_CustomUnboundColumnData updates them as Status
            ' cells are computed.
            lblNotLinked.Text = .LoadText(21015, "0")
            lblNotFound.Text = .LoadText(21016, "0")
            lblNotFound2.Text = .LoadText(18090, True)
        End With
    End Sub

#End Region

#Region "Data"

    ''' <summary>
    ''' Turns off column moving, filtering, grouping and column menus, so the column layout set in
    ''' LoadData stays as it is.
    ''' </summary>
    Private Sub SetupGrid()
        ' Disable some features
        GridView1.AllowBandMoving = False
        GridView1.AllowColumnFiltering = False
        GridView1.AllowColumnMoving = False
        GridView1.AllowFilterEditor = False
        GridView1.AllowFixedColumnMenu = False
        GridView1.AllowGrouping = False
        GridView1.IsColumnMenuEnabled = False
    End Sub

    ''' <summary>
    ''' Rebinds Grid1 to a fresh query for CurData, then sets the shared fields, column widths,
    ''' headers and editability for that table. Each case sets TableName, PathColName1, PathColName2
    ''' and BlobColName before anything reads them. Only the path columns (and Logbook's
    ''' Description) stay editable, so ApplyChanges only has those columns to write back.
    ''' </summary>
    Private Sub LoadData()
        Dim sSQL As String
        Select Case CurData
            ' The picture list is left-joined to Logbook, so a picture whose LogID matches no dive
            ' keeps an empty Number. ValidateImages uses that empty Number to flag the row as not
            ' linked.
            Case eDataType.Logbook
                TableName = "Pictures"
                PathColName1 = "Path"
                ' For Logbook the second column is a free-text description, not a path. Code that
                ' treats PathColName2 as a path therefore excludes Logbook explicitly.
                PathColName2 = "Description"
                BlobColName = ""
                sSQL = "SELECT Logbook.Number, Pictures.ID, Pictures.LogID, Pictures.Path, Pictures.Description, Logbook.Divedate, Logbook.Country, Logbook.City, Logbook.Place "
                sSQL &= "FROM Pictures LEFT JOIN Logbook ON Pictures.LogID = Logbook.ID "
                sSQL &= "ORDER BY Logbook.Number, Pictures.ID"
                ' Common.LogDB.LoadData fills Common.LogDB.DBTable, which is taken as DisplayTable
                ' right after, so this call must come before the assignment.
                Common.LogDB.LoadData(sSQL, "Photos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                ' ID and LogID stay in the table but are hidden and read-only. ApplyChanges needs
                ' ID for its WHERE clauses.
                Grid1.Columns("LogID").Visible = False
                Grid1.Columns("LogID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Number").Width = 50
                Grid1.Columns("Number").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Number").Header = Common.lngDLL.LoadText(13273)
                Grid1.Columns("Path").Width = 317
                Grid1.Columns("Path").Header = Common.lngDLL.LoadText(2134)
                Grid1.Columns("Description").Width = 200
                Grid1.Columns("Description").Header = Common.lngDLL.LoadText(13254, True)
                Grid1.Columns("Divedate").Width = 80
                Grid1.Columns("Divedate").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Divedate").Header = Common.lngDLL.LoadText(18008, True)
                Grid1.Columns("Country").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Country").Header = Common.lngDLL.LoadText(18012, True)
                Grid1.Columns("City").AllowEditing = DefaultBoolean.False
                Grid1.Columns("City").Header = Common.lngDLL.LoadText(18013, True)
                Grid1.Columns("Place").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Place").Header = Common.lngDLL.LoadText(18014, True)

            ' The single-path tables (Country through Fish) list only rows whose path column is
            ' not empty. BlobColName names the stored image that LoadPreview shows when the file
            ' is missing.
            Case eDataType.Country
                TableName = "Country"
                PathColName1 = "FlagPath"
                PathColName2 = ""
                BlobColName = "FlagPic"
                Common.LogDB.LoadData("SELECT ID, Country, FlagPath, FlagPic FROM Country WHERE FlagPath <> '' ORDER BY Country", "CountryPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Country").Width = 180
                Grid1.Columns("Country").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Country").Header = Common.lngDLL.LoadText(18012, True)
                Grid1.Columns("FlagPath").Width = 400
                Grid1.Columns("FlagPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.City
                TableName = "City"
                PathColName1 = "MapPath"
                PathColName2 = ""
                BlobColName = "Map"
                Common.LogDB.LoadData("SELECT ID, City, MapPath, Map FROM City WHERE MapPath <> '' ORDER BY City", "CityPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("City").Width = 180
                Grid1.Columns("City").AllowEditing = DefaultBoolean.False
                Grid1.Columns("City").Header = Common.lngDLL.LoadText(18013, True)
                Grid1.Columns("MapPath").Width = 400
                Grid1.Columns("MapPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.Place
                TableName = "Place"
                PathColName1 = "MapPath"
                PathColName2 = ""
                BlobColName = "Map"
                Common.LogDB.LoadData("SELECT ID, Place, MapPath, Map FROM Place WHERE MapPath <> '' ORDER BY Place", "PlacePhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Place").Width = 180
                Grid1.Columns("Place").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Place").Header = Common.lngDLL.LoadText(18014, True)
                Grid1.Columns("MapPath").Width = 400
                Grid1.Columns("MapPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.Buddy
                TableName = "Buddy"
                PathColName1 = "PhotoPath"
                PathColName2 = ""
                BlobColName = "Photo"
                ' The first and last names are joined in SQL into one read-only Name column.
                Common.LogDB.LoadData("SELECT ID, FirstName & ' ' & LastName AS Name, PhotoPath, Photo FROM Buddy WHERE PhotoPath <> '' ORDER BY FirstName, LastName", "BuddyPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Name").Width = 150
                Grid1.Columns("Name").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Name").Header = Common.lngDLL.LoadText(18015, True)
                Grid1.Columns("PhotoPath").Width = 400
                Grid1.Columns("PhotoPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.Equipment
                TableName = "Equipment"
                PathColName1 = "PhotoPath"
                PathColName2 = ""
                BlobColName = "Photo"
                Common.LogDB.LoadData("SELECT ID, Object, PhotoPath, Photo FROM Equipment WHERE PhotoPath <> '' ORDER BY Object", "EquipmentPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Object").Width = 180
                Grid1.Columns("Object").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Object").Header = Common.lngDLL.LoadText(4546, True)
                Grid1.Columns("PhotoPath").Width = 400
                Grid1.Columns("PhotoPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.Shop
                TableName = "Shop"
                PathColName1 = "PhotoPath"
                PathColName2 = ""
                BlobColName = "Photo"
                Common.LogDB.LoadData("SELECT ID, ShopName, PhotoPath, Photo FROM Shop WHERE PhotoPath <> '' ORDER BY ShopName", "ShopPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("ShopName").Width = 180
                Grid1.Columns("ShopName").AllowEditing = DefaultBoolean.False
                Grid1.Columns("ShopName").Header = Common.lngDLL.LoadText(4585)
                Grid1.Columns("PhotoPath").Width = 400
                Grid1.Columns("PhotoPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.Trip
                TableName = "Trip"
                PathColName1 = "PhotoPath"
                PathColName2 = ""
                BlobColName = "Photo"
                Common.LogDB.LoadData("SELECT ID, TripName, PhotoPath, Photo FROM Trip WHERE PhotoPath <> '' ORDER BY TripName", "TripPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("TripName").Width = 180
                Grid1.Columns("TripName").AllowEditing = DefaultBoolean.False
                Grid1.Columns("TripName").Header = Common.lngDLL.LoadText(18257, True)
                Grid1.Columns("PhotoPath").Width = 400
                Grid1.Columns("PhotoPath").Header = Common.lngDLL.LoadText(2134)

            Case eDataType.Fish
                TableName = "Fish"
                PathColName1 = "PhotoPath"
                PathColName2 = ""
                BlobColName = "Photo"
                Common.LogDB.LoadData("SELECT ID, CommonName, PhotoPath, Photo FROM Fish WHERE PhotoPath <> '' ORDER BY CommonName", "FishPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("CommonName").Width = 180
                Grid1.Columns("CommonName").AllowEditing = DefaultBoolean.False
                Grid1.Columns("CommonName").Header = Common.lngDLL.LoadText(4595)
                Grid1.Columns("PhotoPath").Width = 400
                Grid1.Columns("PhotoPath").Header = Common.lngDLL.LoadText(2134)

            ' Brevets has two scan paths and lists a row when either path is set. Only Scan1 is
            ' used as the blob fallback, so a missing Scan2 file has no stored preview.
            Case eDataType.Brevets
                TableName = "Brevets"
                PathColName1 = "Scan1Path"
                PathColName2 = "Scan2Path"
                BlobColName = "Scan1"
                Common.LogDB.LoadData("SELECT ID, Brevet, Scan1Path, Scan1, Scan2Path, Scan2 FROM Brevets WHERE Scan1Path <> '' OR Scan2Path <> '' ORDER BY Brevet", "BrevetPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Brevet").Width = 150
                Grid1.Columns("Brevet").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Brevet").Header = Common.lngDLL.LoadText(13040, True)
                Grid1.Columns("Scan1Path").Width = 250
                Grid1.Columns("Scan1Path").Header = Common.lngDLL.LoadText(13017, True)
                Grid1.Columns("Scan2Path").Width = 250
                Grid1.Columns("Scan2Path").Header = Common.lngDLL.LoadText(13018, True)

            ' Personal has two path columns and no WHERE clause, so every row is listed even when
            ' both paths are empty.
            Case eDataType.Personal
                TableName = "Personal"
                PathColName1 = "PhotoPath"
                PathColName2 = "MediCheckPath"
                BlobColName = "Photo"
                Common.LogDB.LoadData("SELECT ID, FirstName & ' ' & LastName AS Name, PhotoPath, Photo, MediCheckPath, MediCheck FROM Personal", "PersonalPhotos")
                DisplayTable = Common.LogDB.DBTable
                Grid1.ItemsSource = DisplayTable

                Grid1.Columns("ID").Visible = False
                Grid1.Columns("ID").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Name").Width = 150
                Grid1.Columns("Name").AllowEditing = DefaultBoolean.False
                Grid1.Columns("Name").Header = Common.lngDLL.LoadText(2064)
                Grid1.Columns("PhotoPath").Width = 250
                Grid1.Columns("PhotoPath").Header = Common.lngDLL.LoadText(13032)
                Grid1.Columns("MediCheckPath").Width = 250
                Grid1.Columns("MediCheckPath").Header = Common.lngDLL.LoadText(13044)
        End Select

        ' Adds an unbound, read-only Status column at the far left. Its cell template comes from
        ' the window resource "StatusColumn", and its values come from
        ' Grid1_CustomUnboundColumnData.
        Dim Col As New GridColumn
        Col.Width = 30
        Col.VisibleIndex = 0
        Col.Header = ""
        Col.FieldName = "Status"
        Col.CellTemplate = Resources("StatusColumn")
        Col.UnboundType = DevExpress.Data.UnboundColumnType.Object
        Col.AllowEditing = DefaultBoolean.False
        Grid1.Columns.Add(Col)

        ' Rebuilds the not-linked and not-found lists for the newly bound rows.
        ValidateImages()
    End Sub

    ''' <summary>
    ''' Records the chosen table in CurData and reloads. The parameterless LoadData reads CurData,
    ''' so Refresh and ApplyChanges reload the same table.
    ''' </summary>
    Private Sub LoadData(ByVal DataType As eDataType)
        CurData = DataType
        LoadData()
    End Sub

    ''' <summary>
    ''' Updates the side panel from the current selection, then loads a preview image. With one row,
    ''' the two text boxes show that row's full values. With several rows, they show the folder of
    ''' the focused row's path, so typing there moves all selected files to one folder (see
    ''' txtPath_TextChanged). With no selection, the fields are cleared and the browse buttons
    ''' disabled.
    ''' </summary>
    Private Sub LoadPreview()
        If Not Grid1.SelectedItems Is Nothing Then
            ' The status text gets both the selected count and the visible row count, for example
            ' 3 and 120.
            lblStatus.Text = Common.lngDLL.LoadText(21006, Grid1.SelectedItems.Count, Grid1.VisibleRowCount)
            If Grid1.SelectedItems.Count = 0 Then
                txtPath.Text = ""
                txtDescription.Text = ""
                btnOpen1.IsEnabled = False
                btnOpen2.IsEnabled = False
            ElseIf Grid1.SelectedItems.Count = 1 Then
                txtPath.Text = Grid1.GetFocusedRowCellValue(PathColName1).ToString
                btnOpen1.IsEnabled = True
                btnOpen2.IsEnabled = True
                ' For the three two-column tables, the second box shows the second column as is.
                ' For the rest it stays empty.
                If CurData = eDataType.Logbook OrElse CurData = eDataType.Brevets OrElse CurData = eDataType.Personal Then
                    txtDescription.Text = Grid1.GetFocusedRowCellValue(PathColName2).ToString
                Else
                    txtDescription.Text = ""
                End If
            Else
                ' Path.GetDirectoryName turns "C:\Dives\a.jpg" into "C:\Dives". An empty path is
                ' kept empty rather than passed to GetDirectoryName.
                txtPath.Text = If(Grid1.GetFocusedRowCellValue(PathColName1).ToString = "", "", Path.GetDirectoryName(Grid1.GetFocusedRowCellValue(PathColName1).ToString))
                btnOpen1.IsEnabled = False
                btnOpen2.IsEnabled = False
                ' Logbook is left out here because its description is not a path. With several
                ' Logbook rows selected, the box starts empty and any typed text becomes the
                ' description of all of them.
                If CurData = eDataType.Brevets OrElse CurData = eDataType.Personal Then
                    txtDescription.Text = If(Grid1.GetFocusedRowCellValue(PathColName2).ToString = "", "", Path.GetDirectoryName(Grid1.GetFocusedRowCellValue(PathColName2).ToString))
                Else
                    txtDescription.Text = ""
                End If
            End If

            ' The preview is built from whatever txtPath now holds, after resolving it to an
            ' absolute path. The size argument 1000 is passed to GetImageSource.
            Dim sPath As String = Logbook.Photo.GetAbsolutePath(txtPath.Text)
            Dim myImage As New Logbook.Photo With {.Path = sPath}
            Dim Source As Imaging.BitmapSource = myImage.GetImageSource(1000)
            ' If the file loaded, it is shown at full opacity and the not-found label is hidden.
            ' Its path goes into Tag, which the click handler needs to open the viewer.
            If Not Source Is Nothing Then
                picPreview.Source = Source
                picPreview.Tag = sPath
                picPreview.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                picPreview.Opacity = 1
                brdPreview.Visibility = Visibility.Visible
                lblNotFound2.Visibility = Visibility.Collapsed
                ' Exif details are read only for local files that are photos. Online photos and
                ' other media leave the Exif text empty.
                If Not myImage.IsOnlinePhoto AndAlso myImage.IsPhoto(True) Then
                    Using ex As New Tools.Exif(sPath)
                        lblExif.Text = ex.ToString
                    End Using
                Else
                    lblExif.Text = ""
                End If
            Else
                ' If the file could not be loaded, the image copy stored in the table's blob
                ' column is shown instead, faded to 0.2 opacity with the not-found label visible.
                ' Tables without a blob column (Logbook) fall through to an empty preview.
                If BlobColName <> "" AndAlso Not Tools.Database.ImageFromBlob(Grid1.GetFocusedRowCellValue(BlobColName)) Is Nothing Then
                    picPreview.Source = Tools.Database.ImageFromBlob(Grid1.GetFocusedRowCellValue(BlobColName))
                    picPreview.Tag = sPath
                    picPreview.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                    picPreview.Opacity = 0.2
                    brdPreview.Visibility = Visibility.Visible
                    lblNotFound2.Visibility = Visibility.Visible
                    lblExif.Text = ""
                Else
                    picPreview.Source = Nothing
                    picPreview.Tag = Nothing
                    picPreview.Cursor = Nothing
                    picPreview.Opacity = 1
                    brdPreview.Visibility = Visibility.Collapsed
                    lblNotFound2.Visibility = Visibility.Collapsed
                    lblExif.Text = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans every visible row and records which rows are not linked (Logbook rows with an empty
    ''' dive number) and which are not found (a referenced file is missing). It stores visible
    ''' indexes, while the unbound-column handler later adds and removes list-source indexes in the
    ''' same lists.
    ''' </summary>
    Private Sub ValidateImages()
        Dim sPath As String, sPath2 As String = ""
        NotLinkedList.Clear()
        NotFoundList.Clear()
        ' Row handles are obtained by visible index, so only rows currently shown by the grid are
        ' checked.
        For RowIndex As Integer = 0 To Grid1.VisibleRowCount - 1
            ' Despite its name, sPath holds the dive Number. It is only tested when CurData is
            ' Logbook.
            sPath = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByVisibleIndex(RowIndex), "Number"))
            Dim sPath1 As String = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByVisibleIndex(RowIndex), PathColName1))
            ' The second column is checked as a file only for non-Logbook tables that have one,
            ' which means Brevets and Personal.
            If PathColName2 <> "" AndAlso CurData <> eDataType.Logbook Then sPath2 = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByVisibleIndex(RowIndex), PathColName2))

            If CurData = eDataType.Logbook AndAlso sPath = "" Then
                NotLinkedList.Add(RowIndex)
            End If
            ' AndAlso binds tighter than OrElse. A row is not found when the first file is
            ' missing, or when a second path is set and that file is missing. Example: Scan1Path
            ' exists and Scan2Path is empty, so the row is fine. Scan2Path set to a missing file
            ' flags the row.
            If Not Logbook.Photo.Exists(Logbook.Photo.GetAbsolutePath(sPath1)) OrElse sPath2 <> "" AndAlso Not Logbook.Photo.Exists(Logbook.Photo.GetAbsolutePath(sPath2)) Then
                NotFoundList.Add(RowIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the pending grid edits to the database after a quick backup. Logbook rows get UPDATE
    ''' or DELETE against Pictures, with string values escaped by Converter.SQL.ToSQLString and the
    ''' Updated column set to the current UTC time. For other tables only modified rows are written,
    ''' and blob columns are never changed. When RefreshData is True, the grid is reloaded
    ''' afterwards, which resets all row states.
    ''' </summary>
    Private Sub ApplyChanges(ByVal RefreshData As Boolean)
        ' The backup is taken before any SQL runs, so a copy exists from before this batch of
        ' writes.
        Tools.Backup.QuickBackup()
        If CurData = eDataType.Logbook Then
            ' Each row's state is checked one by one. Rows in states other than Modified and
            ' Deleted (such as Unchanged) are skipped.
            For Each R As DataRow In DisplayTable.Rows
                If R.RowState = DataRowState.Modified Then
                    Dim sSQL As String = String.Format("UPDATE Pictures SET Path='{0}', Description='{1}', Updated='{2}' WHERE ID={3}", _
                                                       Converter.SQL.ToSQLString(Converter.Format.ToNormalString(R("Path"))), _
                                                       Converter.SQL.ToSQLString(Converter.Format.ToNormalString(R("Description"))), _
                                                       Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"),
                                                       R("ID"))
                    Common.LogDB.SQLQuery(sSQL)
                ElseIf R.RowState = DataRowState.Deleted Then
                    ' Field values of a deleted DataRow cannot be read, so the row is restored
                    ' first to get its ID for the DELETE statement.
                    R.RejectChanges()
                    Common.LogDB.SQLQuery("DELETE FROM Pictures WHERE ID=" & R("ID"))
                End If
            Next
        Else
            ' Deleted rows are ignored here. tbbDelete_Click only deletes rows in the Logbook
            ' view, so other tables should have none.
            For Each R As DataRow In DisplayTable.Rows
                If R.RowState = DataRowState.Modified Then
                    Dim sSQL As String
                    ' mnuData_Click enables txtDescription only for Logbook, Brevets and Personal.
                    ' Here it signals that PathColName2 is a real column to update as well.
                    If txtDescription.IsEnabled Then
                        sSQL = String.Format("UPDATE {0} SET {1}='{2}', {3}='{4}', Updated='{5}' WHERE ID={6}", TableName, PathColName1, _
                                             Converter.SQL.ToSQLString(Converter.Format.ToNormalString(R(PathColName1))), PathColName2, _
                                             Converter.SQL.ToSQLString(Converter.Format.ToNormalString(R(PathColName2))), _
                                             Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), R("ID"))
                    Else
                        sSQL = String.Format("UPDATE {0} SET {1}='{2}', Updated='{3}' WHERE ID={4}", TableName, PathColName1, _
                                             Converter.SQL.ToSQLString(Converter.Format.ToNormalString(R(PathColName1))), _
                                             Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), R("ID"))
                    End If
                    Common.LogDB.SQLQuery(sSQL)
                End If
            Next
        End If
        ' ApplyChanges(False) from Closing and from switching tables skips this, because those
        ' callers close the window or load another table next.
        If RefreshData Then LoadData()
    End Sub

    ''' <summary>
    ''' Supplies the Status cell for each row and keeps the not-linked and not-found lists and their
    ''' counter labels in step as cells are computed. The row is identified by its list-source
    ''' index, the same index the Select-menu entries later turn back into row handles.
    ''' </summary>
    Private Sub Grid1_CustomUnboundColumnData(ByVal sender As Object, ByVal e As GridColumnDataEventArgs) Handles Grid1.CustomUnboundColumnData
        If e.IsGetData Then
            ' As in ValidateImages, sPath is the dive Number, read from the list-source row.
            Dim sPath As String = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByListIndex(e.ListSourceRowIndex), "Number"))
            Dim sPath1 As String = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByListIndex(e.ListSourceRowIndex), PathColName1))
            Dim sPath2 As String = ""
            If PathColName2 <> "" AndAlso CurData <> eDataType.Logbook Then sPath2 = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByListIndex(e.ListSourceRowIndex), PathColName2))

            ' A row that becomes linked again is removed from the list, so the counter drops
            ' without a full revalidation.
            If CurData = eDataType.Logbook AndAlso sPath = "" Then
                e.Value = NotLinkedImage
                If Not NotLinkedList.Contains(e.ListSourceRowIndex) Then NotLinkedList.Add(e.ListSourceRowIndex)
            ElseIf NotLinkedList.Contains(e.ListSourceRowIndex) Then
                NotLinkedList.Remove(e.ListSourceRowIndex)
            End If
            ' Same missing-file test as ValidateImages. It runs after the not-linked check, so a
            ' row that is both unlinked and missing its file shows the not-found icon but is
            ' counted in both lists.
            If Not Logbook.Photo.Exists(Logbook.Photo.GetAbsolutePath(sPath1)) OrElse sPath2 <> "" AndAlso Not Logbook.Photo.Exists(Logbook.Photo.GetAbsolutePath(sPath2)) Then
                e.Value = NotFoundImage
                If Not NotFoundList.Contains(e.ListSourceRowIndex) Then NotFoundList.Add(e.ListSourceRowIndex)
            ElseIf NotFoundList.Contains(e.ListSourceRowIndex) Then
                NotFoundList.Remove(e.ListSourceRowIndex)
            End If

            ' The labels are refreshed on every cell request, so they always match the list sizes.
            lblNotLinked.Text = Common.lngDLL.LoadText(21015, NotLinkedList.Count.ToString)
            lblNotFound.Text = Common.lngDLL.LoadText(21016, NotFoundList.Count.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Skipped during Select-menu bulk changes, where LoadPreview runs once at the end instead of
    ''' once per row.
    ''' </summary>
    Private Sub Grid1_SelectionChanged(ByVal sender As Object, ByVal e As GridSelectionChangedEventArgs) Handles Grid1.SelectionChanged
        If Not BulkSelect Then LoadPreview()
    End Sub

    ''' <summary>
    ''' Editing a cell directly in the grid refreshes the side panel so the text boxes and preview
    ''' match the new value.
    ''' </summary>
    Private Sub GridView1_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles GridView1.CellValueChanged
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Copies typing in the path box into the selected rows.
    ''' </summary>
    Private Sub txtPath_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtPath.TextChanged
        ' Only user typing is copied. LoadPreview also sets txtPath.Text, and without this check
        ' each selection change would write the displayed text back into the rows.
        If txtPath.IsKeyboardFocused Then
            Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
            ' With one row, the box holds the full path and replaces the cell, and the preview
            ' follows the new path.
            If rows.Count = 1 Then
                CType(Grid1.GetRow(rows(0)), DataRowView).Item(PathColName1) = txtPath.Text
                LoadPreview()
            Else
                ' With several rows, the box holds a folder. Each non-empty path keeps its file
                ' name under the new folder, for example "D:\Dives" with "C:\Old\a.jpg" gives
                ' "D:\Dives\a.jpg". Rows with an empty path are left alone.
                For RowIndex As Integer = 0 To rows.Count - 1
                    Dim myPath As String = CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName1).ToString
                    If myPath <> "" Then
                        myPath = txtPath.Text & "\" & Path.GetFileName(myPath)
                        CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName1) = myPath
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same handling as txtPath_TextChanged, but for the second column. It does nothing for tables
    ''' without one.
    ''' </summary>
    Private Sub txtDescription_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtDescription.TextChanged
        If txtDescription.IsKeyboardFocused AndAlso PathColName2 <> "" Then
            Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
            If rows.Count = 1 Then
                CType(Grid1.GetRow(rows(0)), DataRowView).Item(PathColName2) = txtDescription.Text
                LoadPreview()
            Else
                For RowIndex As Integer = 0 To rows.Count - 1
                    ' For several Logbook rows, the text is a description, so every selected row
                    ' gets the same text, without folder handling.
                    If CurData = eDataType.Logbook Then
                        CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName2) = txtDescription.Text
                    Else
                        Dim myPath As String = CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName2).ToString
                        If myPath <> "" Then
                            myPath = txtDescription.Text & "\" & Path.GetFileName(myPath)
                            CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName2) = myPath
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a new file for the first path column of the single selected row.
    ''' LoadPreview enables this button only when exactly one row is selected.
    ''' </summary>
    Private Sub btnOpen1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOpen1.Click
        Dim dlg As New OpenFileDialog
        Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
        Dim RelPath As String = Logbook.Photo.GetAbsolutePath(Grid1.GetFocusedRowCellValue(PathColName1).ToString)
        dlg.Filter = Tools.Graphic.GetMediaExtensions(True)
        ' The dialog opens in the folder of the current file, preselecting its name after
        ' resolving a relative path.
        dlg.InitialDirectory = Tools.File.PathOnly(RelPath)
        dlg.FileName = Tools.File.FileOnly(RelPath)
        If dlg.ShowDialog = True Then
            ' The dialog's absolute file name is stored. tbbConvertPath_Click can later turn it
            ' into a relative path.
            CType(Grid1.GetRow(rows(0)), DataRowView).Item(PathColName1) = dlg.FileName
            LoadPreview()
        End If
    End Sub

    ''' <summary>
    ''' Same as btnOpen1_Click for the second path column. mnuData_Click shows this button only for
    ''' Brevets and Personal.
    ''' </summary>
    Private Sub btnOpen2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOpen2.Click
        Dim dlg As New OpenFileDialog
        Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
        Dim RelPath As String = Logbook.Photo.GetAbsolutePath(Grid1.GetFocusedRowCellValue(PathColName2).ToString)
        dlg.Filter = Tools.Graphic.GetMediaExtensions(True)
        dlg.InitialDirectory = Tools.File.PathOnly(RelPath)
        dlg.FileName = Tools.File.FileOnly(RelPath)
        If dlg.ShowDialog = True Then
            CType(Grid1.GetRow(rows(0)), DataRowView).Item(PathColName2) = dlg.FileName
            LoadPreview()
        End If
    End Sub

    ''' <summary>
    ''' Switches the grid to another table. Loading replaces DisplayTable, so pending edits are
    ''' offered for saving first. The chosen menu item is checked, the window title changed, and the
    ''' side panel set up for the table before LoadData runs.
    ''' </summary>
    Private Sub mnuData_Click(sender As Object, e As RoutedEventArgs) Handles tbbData.MenuItemClick
        ' The check and save prompt are the same as in the Closing handler, so unsaved cell edits
        ' are counted as well.
        GridView1.CommitEditing()
        Dim x As Integer, y As Integer
        Try
            x = UBound(DisplayTable.Select("", "", DataViewRowState.ModifiedCurrent)) + 1
            y = UBound(DisplayTable.Select("", "", DataViewRowState.Deleted)) + 1
        Catch ex As System.Exception
            x = 0 : y = 0 : Exit Try
        End Try
        If (x > 0 Or y > 0) AndAlso MessageBox.Show(Common.lngDLL.LoadText(18109), Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then ApplyChanges(False)

        ' Every data-menu item is cast to MenuItem here, so that menu may only contain MenuItems.
        For Each menuitm As System.Windows.Controls.MenuItem In tbbData.Items
            menuitm.IsChecked = False
        Next
        Dim menuItem As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
        menuItem.IsChecked = True
        Title = Common.lngDLL.LoadText(21000) & " - " & menuItem.Header
        ' Each Tag sets whether rows can be deleted (only Logbook), whether the second box is
        ' editable (Logbook, Brevets, Personal), the two labels, and whether the second browse
        ' button shows. ApplyChanges later relies on that txtDescription.IsEnabled value.
        Select Case menuItem.Tag
            Case "mnuLogbook"
                tbbDelete.IsEnabled = True
                txtDescription.IsEnabled = True
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Logbook)
            Case "mnuCountry"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Country)
            Case "mnuCity"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.City)
            Case "mnuPlace"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Place)
            Case "mnuBuddy"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Buddy)
            Case "mnuEquipment"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Equipment)
            Case "mnuShop"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Shop)
            Case "mnuTrip"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Trip)
            Case "mnuFish"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = False
                lblPath.Text = Common.lngDLL.LoadText(2134) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13254)
                btnOpen2.Visibility = Visibility.Collapsed
                LoadData(eDataType.Fish)
            ' Brevets relabels the two boxes as the two scan paths and enables the second browse
            ' button. For Logbook the second box stays a description with no browse button.
            Case "mnuBrevets"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = True
                lblPath.Text = Common.lngDLL.LoadText(13017)
                lblDescription.Text = Common.lngDLL.LoadText(13018)
                btnOpen2.Visibility = Visibility.Visible
                LoadData(eDataType.Brevets)
            Case "mnuPersonal"
                tbbDelete.IsEnabled = False
                txtDescription.IsEnabled = True
                lblPath.Text = Common.lngDLL.LoadText(13032) & ":"
                lblDescription.Text = Common.lngDLL.LoadText(13044) & ":"
                btnOpen2.Visibility = Visibility.Visible
                LoadData(eDataType.Personal)
        End Select
    End Sub

    ''' <summary>
    ''' Alternate-row shading is switched by the toolbar toggle state.
    ''' </summary>
    Private Sub tbbZebra_Click(sender As Object, e As RoutedEventArgs) Handles tbbZebra.Click
        If tbbZebra.IsChecked Then
            GridView1.AlternateRowBackground = Brushes.WhiteSmoke
        Else
            GridView1.AlternateRowBackground = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the sidebar column. Its width is kept in panSidebar.Tag while hidden, so it
    ''' comes back at the same size.
    ''' </summary>
    Private Sub tbbSidebar_Click(sender As Object, e As RoutedEventArgs) Handles tbbSidebar.Click
        If tbbSidebar.IsChecked Then
            ' The first time the sidebar is shown with no saved width, it gets 250.
            If panSidebar.Tag Is Nothing Then panSidebar.Tag = 250
            panSidebar.Visibility = Visibility.Visible
            grdMain.ColumnDefinitions(1).Width = New GridLength(CDbl(panSidebar.Tag))
            panGrid.Margin = New Thickness(8, 8, 0, 0)
            panBottom.Margin = New Thickness(8, 8, 0, 4)
        Else
            panSidebar.Visibility = Visibility.Collapsed
            ' The current width is saved before the column collapses to 0, and the grid and bottom
            ' panel gain a right margin in its place.
            panSidebar.Tag = grdMain.ColumnDefinitions(1).Width.Value
            grdMain.ColumnDefinitions(1).Width = New GridLength(0)
            panGrid.Margin = New Thickness(8, 8, 8, 0)
            panBottom.Margin = New Thickness(8, 8, 8, 4)
        End If
    End Sub

    ''' <summary>
    ''' The four navigation buttons clear the selection, move the focused row, then select that
    ''' focused row, so the selection and side panel follow the focus.
    ''' </summary>
    Private Sub tbbFirst_Click(sender As Object, e As RoutedEventArgs) Handles tbbFirst.Click
        Grid1.SelectedItems.Clear()
        GridView1.MoveFirstRow()
        Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
    End Sub

    Private Sub tbbPrevious_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrevious.Click
        Grid1.SelectedItems.Clear()
        GridView1.MovePrevRow()
        Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
    End Sub

    Private Sub tbbNext_Click(sender As Object, e As RoutedEventArgs) Handles tbbNext.Click
        Grid1.SelectedItems.Clear()
        GridView1.MoveNextRow()
        Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
    End Sub

    Private Sub tbbLast_Click(sender As Object, e As RoutedEventArgs) Handles tbbLast.Click
        Grid1.SelectedItems.Clear()
        GridView1.MoveLastRow()
        Grid1.SelectedItem = Grid1.GetRow(GridView1.FocusedRowHandle)
    End Sub

    ''' <summary>
    ''' Reloads the current table. If rows are modified or deleted, the warning defaults to No, and
    ''' No cancels the reload. Yes discards the edits.
    ''' </summary>
    Private Sub tbbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbbRefresh.Click
        Dim x As Integer = UBound(DisplayTable.Select("", "", DataViewRowState.ModifiedCurrent)) + 1
        Dim y As Integer = UBound(DisplayTable.Select("", "", DataViewRowState.Deleted)) + 1
        ' Unlike the other prompts, this one does not commit the cell being edited first, so an
        ' edit still in progress is not counted.
        If (x > 0 Or y > 0) AndAlso MessageBox.Show(Common.lngDLL.LoadText(21007), Title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
        LoadData()
    End Sub

    ''' <summary>
    ''' Marks the selected Logbook picture rows as deleted in the grid. They are removed from the
    ''' database only when ApplyChanges runs. Other tables cannot delete rows.
    ''' </summary>
    Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
        Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
        If CurData = eDataType.Logbook Then
            ' Deleting from the last selected handle backwards, so deleting one row does not shift
            ' the handles of rows still to be deleted.
            For RowIndex As Integer = rows.Count - 1 To 0 Step -1
                GridView1.DeleteRow(rows(RowIndex))
            Next
        Else
            ' Delete not possible
        End If
    End Sub

    ''' <summary>
    ''' Changes the grid selection in bulk. BulkSelect suppresses the per-row preview updates, and
    ''' one LoadPreview runs after the change.
    ''' </summary>
    Private Sub tbbSelect_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbSelect.MenuItemClick
        Dim menuItem As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)

        BulkSelect = True
        Select Case menuItem.Tag
            Case "mnuSelectAll"
                Grid1.SelectAll()
            Case "mnuSelectNone"
                Grid1.SelectedItems.Clear()
            ' Inverts the selection row by row, converting positions 0 to VisibleRowCount - 1 into
            ' row handles as list indexes.
            Case "mnuSelectInv"
                For RowIndex As Integer = 0 To Grid1.VisibleRowCount - 1
                    Dim row = Grid1.GetRow(Grid1.GetRowHandleByListIndex(RowIndex))
                    If Grid1.SelectedItems.Contains(row) Then
                        Grid1.SelectedItems.Remove(row)
                    Else
                        Grid1.SelectedItems.Add(row)
                    End If
                Next
            ' Selects exactly the rows recorded in NotLinkedList or NotFoundList. The stored
            ' indexes are treated as list indexes when turned back into rows.
            Case "mnuSelectNotLinked"
                Grid1.SelectedItems.Clear()
                For Each RowIndex In NotLinkedList
                    Grid1.SelectedItems.Add(Grid1.GetRow(Grid1.GetRowHandleByListIndex(RowIndex)))
                Next
            Case "mnuSelectNotFound"
                Grid1.SelectedItems.Clear()
                For Each RowIndex In NotFoundList
                    Grid1.SelectedItems.Add(Grid1.GetRow(Grid1.GetRowHandleByListIndex(RowIndex)))
                Next
            ' Asks for a path fragment, pre-filled with the current path box, and selects every
            ' row whose first path contains it.
            Case "mnuSelectPath"
                Dim dlg As New frmTaskDialog
                dlg.Title = Common.lngDLL.LoadText(21017)
                dlg.lblHeader.Text = Common.lngDLL.LoadText(21003)
                dlg.lblMessage.Text = Common.lngDLL.LoadText(21018, "C:\My Pictures\")
                dlg.txtInput.Text = txtPath.Text
                dlg.Owner = Me
                Dim result As Boolean? = dlg.ShowDialog
                ' The inner check also needs a non-Nothing result and non-empty text. In practice
                ' only a confirmed dialog with input changes the selection.
                If result Is Nothing OrElse result = True Then
                    If dlg.txtInput.Text <> "" AndAlso result IsNot Nothing Then
                        Grid1.SelectedItems.Clear()
                        For RowIndex As Integer = 0 To Grid1.VisibleRowCount - 1
                            Dim myPath As String = Converter.Format.ToNormalString(Grid1.GetCellValue(Grid1.GetRowHandleByListIndex(RowIndex), PathColName1))
                            ' The comparison ignores case and matches substrings, so "pictures"
                            ' matches "C:\My Pictures\a.jpg". Earlier selections are cleared
                            ' first.
                            If myPath.ToLower.Contains(dlg.txtInput.Text.ToLower) Then
                                Grid1.SelectedItems.Add(Grid1.GetRow(Grid1.GetRowHandleByListIndex(RowIndex)))
                            End If
                        Next
                    End If
                End If
        End Select
        ' With bulk mode off again, the current item is moved to the selected row so LoadPreview
        ' reads the right row, and the side panel is refreshed once.
        BulkSelect = False
        Grid1.CurrentItem = Grid1.SelectedItem
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Opens the focused row's first path in the built-in viewer, the default program, or its
    ''' folder. It does nothing when no row is selected.
    ''' </summary>
    Private Sub tbbOpenWith_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbOpenWith.MenuItemClick
        If Not Grid1.SelectedItem Is Nothing Then
            Dim sPath = Logbook.Photo.GetAbsolutePath(Grid1.GetFocusedRowCellValue(PathColName1).ToString)
            Select Case CType(sender, System.Windows.Controls.MenuItem).Tag.ToString
                Case "mnuOpenImgViewer"
                    ' The viewer entry reuses the preview click handler, which opens whatever
                    ' picPreview currently shows rather than sPath.
                    picPreview_MouseLeftButtonUp(Nothing, Nothing)
                Case "mnuOpenDefault"
                    ' Online photos open in the web browser. Local paths go to the file's default
                    ' program.
                    If Logbook.Photo.IsOnlinePhoto(sPath) Then
                        Tools.Web.OpenWebsite(sPath)
                    Else
                        Tools.File.OpenFile(sPath)
                    End If
                Case "mnuOpenFolder"
                    Tools.File.OpenFolder(sPath)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Switches each selected row's path or paths between relative and absolute. Relative paths
    ''' become absolute, and absolute paths become relative, through the Logbook.Photo helpers.
    ''' </summary>
    Private Sub tbbConvertPath_Click(sender As Object, e As RoutedEventArgs) Handles tbbConvertPath.Click
        Dim rows As New List(Of Integer)(Grid1.GetSelectedRowHandles)
        For RowIndex As Integer = 0 To rows.Count - 1
            Dim myPath As String = CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName1).ToString
            ' Running the button twice on the same rows converts the paths back to their first
            ' form.
            If Logbook.Photo.IsRelativePath(myPath) Then
                myPath = Logbook.Photo.GetAbsolutePath(myPath)
            Else
                myPath = Logbook.Photo.GetRelativePath(myPath)
            End If
            CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName1) = myPath

            ' The second column is converted only when it is a path, so Logbook descriptions are
            ' not touched.
            If CurData <> eDataType.Logbook AndAlso PathColName2 <> "" Then
                myPath = CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName2).ToString
                If Logbook.Photo.IsRelativePath(myPath) Then
                    myPath = Logbook.Photo.GetAbsolutePath(myPath)
                Else
                    myPath = Logbook.Photo.GetRelativePath(myPath)
                End If
                CType(Grid1.GetRow(rows(RowIndex)), DataRowView).Item(PathColName2) = myPath
            End If
        Next
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Saves pending grid edits after confirmation. If there are none, it only shows a message.
    ''' Otherwise the prompt lists the modified and deleted counts, and a confirmed save reloads the
    ''' grid.
    ''' </summary>
    Private Sub tbbApply_Click(sender As Object, e As RoutedEventArgs) Handles tbbApply.Click
        GridView1.CommitEditing()
        Dim x As Integer = UBound(DisplayTable.Select("", "", DataViewRowState.ModifiedCurrent)) + 1
        Dim y As Integer = UBound(DisplayTable.Select("", "", DataViewRowState.Deleted)) + 1
        ' Both counts use the same Select-plus-UBound method as the Closing handler. Zero modified
        ' and zero deleted rows means there is nothing to write.
        If x = 0 And y = 0 Then
            MessageBox.Show(Common.lngDLL.LoadText(21008), Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim sMsg As String = Common.lngDLL.LoadText(21009) & vbNewLine & vbNewLine
        sMsg &= Common.lngDLL.LoadText(21010) & ": " & x.ToString & vbNewLine
        sMsg &= Common.lngDLL.LoadText(21011) & ": " & y.ToString
        ' ApplyChanges(True) reloads the table afterwards, which clears the row states and
        ' recomputes the status icons.
        If MessageBox.Show(sMsg, Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then ApplyChanges(True)
    End Sub

    ''' <summary>
    ''' Opens a separate, non-modal image viewer with the previewed image and its path.
    ''' </summary>
    Private Sub picPreview_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picPreview.MouseLeftButtonUp
        ' LoadPreview sets both Source and Tag when it shows an image, either the file or the
        ' stored blob copy, and clears both when it shows nothing.
        If Not picPreview.Source Is Nothing AndAlso Not picPreview.Tag Is Nothing Then
            Dim myImgV As New frmImageViewer
            myImgV.SetCurrentImage(New Logbook.Photo(picPreview.Tag.ToString, picPreview.Source))
            myImgV.Show()
        End If
    End Sub

#End Region


End Class
End Namespace
