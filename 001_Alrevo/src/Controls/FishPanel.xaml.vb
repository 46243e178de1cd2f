' Shows the fish linked to one dive through FishRel rows and lets the user pick, edit, remove,
' copy and paste those links. LoadData(DiveID) stores the dive ID that every query uses, and the
' private LoadData rebuilds the list from a join of Fish and FishRel. Picking in the details
' dialog and pasting both go through SelectItems, which reconciles FishRel against a list of fish
' IDs, saves and reloads. Removed links have their UUID written to DeletedRecords first.
' LoadData(DiveID) must run before any toolbar action, since m_DiveID is 0 until then.
Namespace Alrevo.Controls
Public Class FishPanel
    ''' <summary>
    ''' Dive ID that every FishRel query filters on; set only by LoadData(DiveID).
    ''' </summary>
    Private m_DiveID As Integer

    Public Property SelectedItem() As Object
        Get
            Return lstFish.SelectedItem
        End Get
        Set(ByVal value As Object)
            lstFish.SelectedItem = value
        End Set
    End Property

    Public Property SelectedIndex() As Integer
        Get
            Return lstFish.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            lstFish.SelectedIndex = value
        End Set
    End Property

    Public Property ItemsSource() As IEnumerable
        Get
            Return lstFish.ItemsSource
        End Get
        Set(ByVal value As IEnumerable)
            lstFish.ItemsSource = value
        End Set
    End Property

    Public ReadOnly Property Items() As ItemCollection
        Get
            Return lstFish.Items
        End Get
    End Property

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sets toolbar tooltips from the text library by numeric text IDs.
    ''' </summary>
    Sub Translate()
        With lngDLL
            tbbSelect.ToolTip = .LoadText(2142)
            tbbEdit.ToolTip = .LoadText(2058)
            tbbDelete.ToolTip = .LoadText(2060)
            tbbCopy.ToolTip = .LoadText(18096)
            tbbPaste.ToolTip = .LoadText(18232)
        End With
    End Sub

    Private Overloads Sub LoadData()
        Dim sSQL As String
        Dim r As DataRow
        Dim f As Logbook.Fish

        ' The list is filled through Items, so it is cleared before each refill.
        lstFish.Items.Clear()
        ' The join returns only fish linked to the current dive, sorted by common name.
        sSQL = String.Format("SELECT Fish.* FROM Fish INNER JOIN FishRel ON Fish.ID = FishRel.FishID WHERE FishRel.LogID={0} ORDER BY Fish.CommonName", m_DiveID)

        LogDB.LoadData(sSQL, "Fish")
        For Each r In LogDB.DBTable.Rows
            f = New Logbook.Fish(CInt(r("ID")), Converter.Format.ToNormalString(r("CommonName")))
            ' A fish with no stored photo gets a built-in placeholder image; otherwise the blob is
            ' decoded.
            If Converter.Format.IsNull(r("Photo")) Then
                f.Photo = Tools.SystemTools.GetImageFromResource("Controls/Images/FishPic32x32.png")
            Else
                f.Photo = Tools.Database.ImageFromBlob(r("Photo"))
            End If
            lstFish.Items.Add(f)
        Next

        ' The reload leaves nothing selected, so button states are refreshed here.
        lstFish_SelectionChanged(Nothing, Nothing)
    End Sub

    Overloads Sub LoadData(DiveID As Integer)
        m_DiveID = DiveID
        LoadData()
    End Sub

    ''' <summary>
    ''' FishIDs is edited in place: IDs already linked are removed from it, leaving only new links
    ''' to insert. With Remove True, linked fish missing from the list are logged and deleted; with
    ''' False, existing links stay. Example: linked {3,5}, FishIDs {5,8}, Remove True gives 3
    ''' deleted, 5 kept, a new row for 8.
    ''' </summary>
    Private Sub SelectItems(ByVal FishIDs As List(Of Integer), ByVal Remove As Boolean)
        Dim ID As Integer
        Dim NewID As Integer
        Dim row As DataRow

        ' LogDB.DBTable holds these rows and is reused below for the inserts and the final
        ' UpdateData.
        LogDB.LoadData("SELECT * FROM FishRel WHERE LogID=" & m_DiveID, "FishRel")
        For Each row In LogDB.DBTable.Rows
            If FishIDs.Contains(CInt(row("FishID"))) Then
                FishIDs.Remove(CInt(row("FishID")))
            Else
                If Remove Then
                    LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), row("UUID"), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                    ' Delete only marks the row; it leaves the database in UpdateData below.
                    row.Delete()
                End If
            End If
        Next

        ' The next ID is fetched once and raised locally, so new rows get consecutive IDs.
        NewID = CInt(LogDB.GetNextID("FishRel"))

        For Each ID In FishIDs
            row = LogDB.DBTable.NewRow
            row("ID") = NewID
            row("LogID") = m_DiveID
            row("FishID") = ID
            row("UUID") = System.Guid.NewGuid()
            row("Updated") = Date.UtcNow
            LogDB.DBTable.Rows.Add(row)
            NewID = NewID + 1
        Next

        ' Deletions and inserts are written in one call, then the list is reloaded.
        LogDB.UpdateData(LogDB.DBTable)
        LoadData()
    End Sub

    Private Sub lstFish_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstFish.MouseDoubleClick
        tbbEdit.PerformClick()
    End Sub

    Private Sub lstFish_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstFish.SelectionChanged
        If lstFish.SelectedItems.Count > 0 Then
            tbbEdit.IsEnabled = True
            tbbDelete.IsEnabled = True
        Else
            tbbEdit.IsEnabled = False
            tbbDelete.IsEnabled = False
        End If

        If lstFish.Items.Count > 0 Then
            tbbCopy.IsEnabled = True
        Else
            tbbCopy.IsEnabled = False
        End If

        Try
            ' Paste is enabled when the clipboard starts with the header tbbCopy_Click writes for
            ' the same log file name; a failed clipboard read disables it.
            If Clipboard.GetText.StartsWith("AlrevoFish:" & Tools.File.FileOnly(LogFile) & ":") Then
                tbbPaste.IsEnabled = True
            Else
                tbbPaste.IsEnabled = False
            End If
        Catch ex As Exception
            'Nothing in the clipboard or it's not text
            tbbPaste.IsEnabled = False
        End Try
    End Sub

    Private Sub lstFish_MouseLeftButtonDown(ByVal sender As Object, e As MouseButtonEventArgs) Handles lstFish.MouseLeftButtonDown
        ' Clearing the selection here also disables Edit and Delete through SelectionChanged.
        lstFish.SelectedItems.Clear()
    End Sub

    Private Sub tbbSelect_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelect.Click
        Dim f As New frmDetails
        f.Owner = Tools.SystemTools.FormIsOpen(GetType(frmLogbook))
        f.DataType = frmDetails.eDataType.Fish
        f.CloseOnly = False
        f.ShowCheckboxes = True
        ' The dialog opens on the selected fish and receives all linked fish IDs as strings.
        If lstFish.SelectedItem IsNot Nothing Then f.StartupID = CType(lstFish.SelectedItem, Logbook.Fish).ID
        If lstFish.Items.Count > 0 Then
            Dim l As New List(Of String)
            For Each a As Logbook.Fish In lstFish.Items
                l.Add(a.ID.ToString)
            Next
            f.StartupIDs = l.ToArray
        End If

        If f.ShowDialog() = True Then
            ' The IDs chosen in the dialog replace the current links, since Remove is True.
            SelectItems(f.GetSelectedIDs, True)
        End If
    End Sub

    Private Sub tbbEdit_Click(sender As Object, e As RoutedEventArgs) Handles tbbEdit.Click
        If lstFish.SelectedItem IsNot Nothing Then
            Dim f As New frmDetails
            f.Owner = Tools.SystemTools.FormIsOpen(GetType(frmLogbook))
            f.DataType = frmDetails.eDataType.Fish
            f.CloseOnly = False
            f.StartupID = CType(lstFish.SelectedItem, Logbook.Fish).ID

            If f.ShowDialog() = True Then
                LoadData()
            End If
        End If
    End Sub

    Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
        Dim i As Logbook.Fish

        If lstFish.SelectedItems.Count > 0 Then
            For Each i In lstFish.SelectedItems
                ' A UUID is logged in DeletedRecords only when exactly one FishRel row matches,
                ' but the DELETE below runs either way.
                LogDB.LoadData("SELECT UUID FROM FishRel WHERE LogID=" & m_DiveID & " AND FishID=" & i.ID, "FishRel")
                If LogDB.DBTable.Rows.Count = 1 Then
                    LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), LogDB.DBTable.Rows(0)("UUID"), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                End If
                LogDB.SQLQuery("DELETE FROM FishRel WHERE LogID=" & m_DiveID & " AND FishID=" & i.ID)
            Next
            LoadData()
        End If
    End Sub

    Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click
        Dim sText As String
        Dim f As Logbook.Fish

        If lstFish.Items.Count > 0 Then
            ' The format is the prefix, the log file name, a colon, then comma-separated IDs, e.g.
            ' "AlrevoFish:Log.sql:3,5"; selected fish are copied, or all when none is selected.
            sText = "AlrevoFish:" & Tools.File.FileOnly(LogFile) & ":"
            If lstFish.SelectedItems.Count > 0 Then
                For Each f In lstFish.SelectedItems
                    sText = sText & f.ID & ","
                Next
            Else
                For Each f In lstFish.Items
                    sText = sText & f.ID & ","
                Next
            End If
            ' TrimEnd drops the comma left after the last ID.
            Clipboard.SetText(sText.TrimEnd(",".ToCharArray))
            tbbPaste.IsEnabled = True
        End If
    End Sub

    Private Sub tbbPaste_Click(sender As Object, e As RoutedEventArgs) Handles tbbPaste.Click
        Dim sText As String
        Dim a() As String
        Dim b As String
        Dim d As New List(Of Integer)

        sText = Clipboard.GetText
        ' Only the "AlrevoFish:" prefix is checked here; the Substring offset uses the current log
        ' file's name length.
        If sText.StartsWith("AlrevoFish:") Then
            ' Skips "AlrevoFish:" (11 characters), the file name and the colon; for a file
            ' named "Log.sql" that is 11 + 7 + 1 = 19 characters.
            a = sText.Substring(11 + Tools.File.FileOnly(LogFile).Length + 1).Split(","c)
            For Each b In a
                ' Pieces that are not numeric are skipped, and Remove False adds links without
                ' removing existing ones.
                If IsNumeric(b) Then d.Add(CInt(b))
            Next
            SelectItems(d, False)
        End If
    End Sub
End Class
End Namespace
