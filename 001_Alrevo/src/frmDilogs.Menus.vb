' Menu, context-menu and toolbar handlers for a form that shows online dive-log data (sites,
' users, events and the user's own dives) in Grid1, with Grid2 on the other tab. Most handlers
' first require a selected row, then read coordinates, an ID or a name from Grid1.CurrentRow. They
' then either hand that value to clsDilogs (search, delete, KML, account) or build a web address
' and open it with Tools.Web.OpenWebsite. The toolbar items do no work of their own and call the
' matching context-menu handlers. The settings and place dialogs copy values between dialog
' controls and clsDilogs or the local LogDB, and PanProfile_Paint draws the profile card.
Imports System.Web
Imports System.Windows.Forms
Imports System.IO.IsolatedStorage
Imports OpenNETCF.Desktop.Communication
Imports System.Xml.Xsl

Imports Alrevo.Common
Imports Alrevo.Converter
Imports Alrevo.Sync
Imports Alrevo.Tools

Namespace Alrevo
Partial Public Class frmDilogs
    Inherits System.Windows.Forms.Form

#Region " Enumerations and Variables "
#End Region

#Region " Controls "
#End Region

#Region " Sites "
    ''' <summary>
    ''' Searches around the coordinates of the current row. The guard checks SelectedRows, but the
    ''' values are read from CurrentRow.
    ''' </summary>
    Private Sub cmnuSearchNear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuSearchNear.Click
        'Parse site row
        If Grid1.SelectedRows.Count = 0 Then Exit Sub

        Try
            ' A cell that is empty or not numeric leaves its coordinate at 0, so the search is
            ' centred on that axis's zero instead of stopping.
            Dim lat, lon As Double

            If IsNumeric(Grid1.CurrentRow.Cells("LocLat").Value) Then lat = CDbl(Grid1.CurrentRow.Cells("LocLat").Value)
            If IsNumeric(Grid1.CurrentRow.Cells("LocLon").Value) Then lon = CDbl(Grid1.CurrentRow.Cells("LocLon").Value)

            'Start searching
            SetupDilogs()
            ' SetupDilogs resets the view before the status text changes, and the progress bar
            ' stays visible after getSitesNear is called. Only this handler's own catch could hide
            ' it again, and that catch is empty.
            ProgressBar1.Visible = True
            lblStatus.Text = "Downloading Sites..."
            clsDilogs.getSitesNear(lat, lon, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks for a radius and then searches around the current row with it. Unlike the plain search,
    ''' an error here is shown in the status label and in a message box.
    ''' </summary>
    Private Sub cmnuSearchNearRadius_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuSearchNearRadius.Click
        'Parse site row
        If Grid1.SelectedRows.Count = 0 Then Exit Sub

        Dim dlgResult As Windows.Forms.DialogResult
        Dim frmTaskD As New frmTaskDialog
        Dim strUnit As String

        ' UnitFeet only chooses the unit word shown in the prompt. The number the user types is
        ' passed to getSitesNear unchanged, with no conversion.
        If UnitFeet = True Then
            strUnit = "mi"
        Else
            strUnit = "km"
        End If

        'Show radius dialog
        frmTaskD.picIcon.Image = My.Resources.resDilogs.Search32x32
        frmTaskD.Text = "Enter radius"
        frmTaskD.lblHeader.Text = "Search by radius"
        ' The Site cell is read with ToString outside any Try, so it must hold a value before the
        ' dialog opens.
        frmTaskD.lblMessage.Text = "Enter the distance in " & strUnit & " around '" & Grid1.CurrentRow.Cells("Site").Value.ToString & "'"

        frmTaskD.ShowDialog()
        dlgResult = frmTaskD.DialogResult

        ' Both sides of this And are always evaluated. Cancelling the dialog or leaving the box
        ' empty skips the search.
        If dlgResult = Windows.Forms.DialogResult.OK And frmTaskD.txtInput.Text <> "" Then
            Try
                Dim lat, lon, dist As Double

                If IsNumeric(Grid1.CurrentRow.Cells("LocLat").Value) Then lat = CDbl(Grid1.CurrentRow.Cells("LocLat").Value)
                If IsNumeric(Grid1.CurrentRow.Cells("LocLon").Value) Then lon = CDbl(Grid1.CurrentRow.Cells("LocLon").Value)
                ' Text that is not numeric leaves dist at 0, and the search still runs with a zero
                ' radius.
                If IsNumeric(frmTaskD.txtInput.Text) Then dist = Double.Parse(frmTaskD.txtInput.Text)

                'Start searching
                SetupDilogs()
                ProgressBar1.Visible = True
                lblStatus.Text = "Downloading Sites..."
                clsDilogs.getSitesNear(lat, lon, dist, False)
            Catch ex As Exception
                ProgressBar1.Visible = False
                lblStatus.Text = ex.Message
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens a map for the current row's coordinates at zoom level 15, using a pin label and
    ''' language that depend on the grid's current mode.
    ''' </summary>
    Private Sub cmnuGoogleMaps_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuGoogleMaps.Click
        'Parse site row
        If Grid1.SelectedRows.Count = 0 Then Exit Sub

        Try
            Dim lat, lon As Double
            Dim site As String

            If IsNumeric(Grid1.CurrentRow.Cells("LocLat").Value) Then lat = CDbl(Grid1.CurrentRow.Cells("LocLat").Value)
            If IsNumeric(Grid1.CurrentRow.Cells("LocLon").Value) Then lon = CDbl(Grid1.CurrentRow.Cells("LocLon").Value)

            ' The checked toolbar toggle decides which column labels the pin: Site for sites,
            ' Username for users, Eventtitle for events. If none is checked, the label is empty.
            If tbbSites.Checked = True Then
                site = CStr(Grid1.CurrentRow.Cells("Site").Value)
            ElseIf tbbUsers.Checked = True Then
                site = CStr(Grid1.CurrentRow.Cells("Username").Value)
            ElseIf tbbEvents.Checked = True Then
                site = CStr(Grid1.CurrentRow.Cells("Eventtitle").Value)
            Else
                site = ""
            End If

            Dim strLang As String = cmbLang.SelectedItem.ToString
            ' Takes the two characters after the first "(" in the language entry, for example
            ' "Deutsch (DE)" gives "DE". If the entry has no "(", IndexOf returns -1, so the first
            ' two characters are taken instead.
            strLang = strLang.Substring(strLang.IndexOf("(") + 1, 2)

            Tools.Web.OpenWebsite(Converter.Geo.GetGoogleMapsURL(lat, lon, 15, site, strLang))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the web page for the current row's ID. The path segment depends on whether users,
    ''' sites or events are shown. With no mode checked, nothing opens.
    ''' </summary>
    Private Sub cmnuUserProfile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuUserProfile.Click
        'Parse site row
        If Grid1.SelectedRows.Count = 0 Then Exit Sub

        Try
            If tbbUsers.Checked = True Then
                Tools.Web.OpenWebsite("http://www.dilogs.com/users/view/" & Grid1.CurrentRow.Cells("ID").Value.ToString)
            ElseIf tbbSites.Checked = True Then
                Tools.Web.OpenWebsite("http://www.dilogs.com/locations/" & Grid1.CurrentRow.Cells("ID").Value.ToString)
            ElseIf tbbEvents.Checked = True Then
                Tools.Web.OpenWebsite("http://www.dilogs.com/events/view/" & Grid1.CurrentRow.Cells("ID").Value.ToString)
            Else
                Exit Sub
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " My Home "
    ''' <summary>
    ''' Deletes dives from the online account. One selected row is deleted directly. Several rows
    ''' are sent as a single bulk request, and a progress dialog tracks it.
    ''' </summary>
    Private Sub cmnuDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuDelete.Click
        Dim strStatus As String

        'Parse site row
        If Grid1.SelectedRows.Count = 0 OrElse Grid1.CurrentRow Is Nothing Then Exit Sub

        ' Only the current row's ID is checked for being numeric. In the bulk branch every
        ' selected row's ID goes through CLng.
        If IsNumeric(Grid1.CurrentRow.Cells("ID").Value) Then
            If Grid1.SelectedRows.Count = 1 Then
                ' In the single-row branch the ID comes from CurrentRow, not from SelectedRows(0).
                ' The two differ when the selection and the current cell are on different rows.
                Dim strID As Long = CLng(Grid1.CurrentRow.Cells("ID").Value)

                If MessageBox.Show("Do you want to delete this dive from dilogs.com?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    clsDilogs.deleteDive(strID)
                End If
            ElseIf Grid1.SelectedRows.Count > 1 Then
                Dim intList As New List(Of Long)

                For Each row As DataGridViewRow In Grid1.SelectedRows
                    intList.Add(CLng(row.Cells("ID").Value))
                Next

                If MessageBox.Show("Do you want to delete " & intList.Count.ToString & " dives from dilogs.com?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    ' The bulk delete is started before the progress dialog is shown. The dialog's
                    ' result then decides the outcome: Cancel asks clsDilogs to cancel, and OK
                    ' reports BulkProcessed.
                    clsDilogs.deleteDive(intList.ToArray)
                    ' The progress form is kept in a form-level field rather than a local
                    ' variable.
                    frmProgress = New frmExportProgress
                    frmProgress.lblStatus.Text = "Connecting to server..."
                    frmProgress.Text = "Deleting"
                    frmProgress.lblHeader.Text = "Deleting Dives..."
                    frmProgress.picIcon.Image = My.Resources.resDilogs.Delete32x32
                    frmProgress.ProgressBar1.Value = 0
                    frmProgress.ShowDialog()

                    If frmProgress.DialogResult = Windows.Forms.DialogResult.Cancel Then
                        'User cancel at export
                        clsDilogs.CancelUpload()
                    ElseIf frmProgress.DialogResult = Windows.Forms.DialogResult.OK Then
                        'Export successful
                        strStatus = clsDilogs.BulkProcessed.ToString & " dives deleted!" & vbNewLine

                        MessageBox.Show(strStatus, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the current row's coordinates into a place chosen from the local log database. The
    ''' place list is filled from table Place, and after confirmation only that place's Lat and Lon
    ''' are overwritten.
    ''' </summary>
    Private Sub cmnuApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmnuApply.Click

        'Parse site row
        If Grid1.SelectedRows.Count = 0 Then Exit Sub

        'Parse place list
        Dim frmL As New frmListDialog
        Dim viList As ListViewItem
        Dim packList As ListView.ListViewItemCollection
        Dim H As Integer
        Dim strLat, strLon As String
        Dim strSQL As String

        strLat = ""
        strLon = ""

        ' Coordinates are turned into formatted coordinate strings before they are stored. A
        ' non-numeric cell leaves the string empty, so that column of the place is cleared.
        If IsNumeric(Grid1.CurrentRow.Cells("LocLat").Value) Then strLat = Converter.Geo.DoubleToWG84(CDbl(Grid1.CurrentRow.Cells("LocLat").Value), Converter.Geo.eCoordinateType.Latitude)
        If IsNumeric(Grid1.CurrentRow.Cells("LocLon").Value) Then strLon = Converter.Geo.DoubleToWG84(CDbl(Grid1.CurrentRow.Cells("LocLon").Value), Converter.Geo.eCoordinateType.Longitude)

        frmL.Text = lngDLL.LoadText(21139)
        frmL.lblInfo.Text = lngDLL.LoadText(21140)

        frmL.ListView1.View = View.Details
        frmL.ListView1.FullRowSelect = True
        frmL.ListView1.MultiSelect = False

        frmL.ListView1.Columns.Clear()
        frmL.ListView1.Items.Clear()
        frmL.ListView1.Columns.Add(lngDLL.LoadText(9006), 149)
        frmL.ListView1.Columns.Add(lngDLL.LoadText(4521, True), 90)
        frmL.ListView1.Columns.Add(lngDLL.LoadText(4520, True), 90)

        ' This collection wraps frmL.ListView1, so each Add below puts the item straight into the
        ' visible list.
        packList = New ListView.ListViewItemCollection(frmL.ListView1)

        'Read items into list
        strSQL = "SELECT ID, Place, Lat, Lon FROM Place ORDER BY Place"
        ' LoadData fills LogDB.DBTable under the name "Diveplace". The loop reads its rows in the
        ' order set by ORDER BY Place.
        LogDB.LoadData(strSQL, "Diveplace")

        For H = 0 To (LogDB.DBTable.Rows.Count - 1) Step 1
            viList = New ListViewItem

            viList.Text = Converter.Format.ToNormalString(LogDB.DBTable.Rows(H).Item("Place"))
            ' The place's database ID is kept in Tag, and the UPDATE's WHERE clause uses it after
            ' selection. The displayed name is not used for matching.
            viList.Tag = LogDB.DBTable.Rows(H).Item("ID")
            viList.SubItems.Add(Converter.Format.ToNormalString(LogDB.DBTable.Rows(H).Item("Lat")))
            viList.SubItems.Add(Converter.Format.ToNormalString(LogDB.DBTable.Rows(H).Item("Lon")))
            packList.Add(viList)
        Next

        'Show place list
        If frmL.ShowDialog = DialogResult.OK And frmL.ListView1.SelectedItems.Count = 1 Then
            strSQL = "UPDATE Place SET Lat='" & SQL.ToSQLString(strLat) & "', Lon='" & SQL.ToSQLString(strLon) & "' WHERE ID="
            strSQL = strSQL & frmL.ListView1.SelectedItems(0).Tag.ToString

            ' SQLQuery returning -1 is treated as failure. Any other value counts as success.
            If LogDB.SQLQuery(strSQL) = -1 Then
                MessageBox.Show("Error updating dive place.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If
    End Sub
#End Region

#Region " Right Side Menu "
    ''' <summary>
    ''' The selection commands act on Grid1 while the server tab is active and on Grid2 in every
    ''' other case.
    ''' </summary>
    Private Sub mnuSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click
        If TabControl1.SelectedTab Is TabServer Then
            For Each Item As DataGridViewRow In Grid1.Rows
                Item.Selected = True
            Next
        Else
            For Each Item As DataGridViewRow In Grid2.Rows
                Item.Selected = True
            Next
        End If
    End Sub

    Private Sub mnuSelectNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectNone.Click
        If TabControl1.SelectedTab Is TabServer Then
            For Each Item As DataGridViewRow In Grid1.Rows
                Item.Selected = False
            Next
        Else
            For Each Item As DataGridViewRow In Grid2.Rows
                Item.Selected = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Flips each row's selection individually, so with 10 rows of which 3 are selected, the other
    ''' 7 end up selected.
    ''' </summary>
    Private Sub mnuSelectInv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectInv.Click
        If TabControl1.SelectedTab Is TabServer Then
            For Each Item As DataGridViewRow In Grid1.Rows
                If Item.Selected Then
                    Item.Selected = False
                Else
                    Item.Selected = True
                End If
            Next
        Else
            For Each Item As DataGridViewRow In Grid2.Rows
                If Item.Selected Then
                    Item.Selected = False
                Else
                    Item.Selected = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows clsDilogs's settings in the dialog and writes them back only when it closes with OK.
    ''' The cache span is stored as a TimeSpan but edited as a combo index.
    ''' </summary>
    Private Sub mnuSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSettings.Click
        Dim frmSetting As New frmDilogsSettings

        frmSetting.Text = "Settings (API " & clsDilogs.ApiVersion & ")"

        'Show current settings
        frmSetting.chkCache.Checked = clsDilogs.EnableCache
        ' Each preset span maps to an index (1 h to 0, 12 h to 1, 1 day to 2, 7 days to 3, 30 days
        ' to 4). Any other span shows as one day. The save mapping below must keep the same order.
        Select Case clsDilogs.CacheSpan
            Case New TimeSpan(1, 0, 0)
                frmSetting.cmbCachespan.SelectedIndex = 0
            Case New TimeSpan(12, 0, 0)
                frmSetting.cmbCachespan.SelectedIndex = 1
            Case New TimeSpan(1, 0, 0, 0)
                frmSetting.cmbCachespan.SelectedIndex = 2
            Case New TimeSpan(7, 0, 0, 0)
                frmSetting.cmbCachespan.SelectedIndex = 3
            Case New TimeSpan(30, 0, 0, 0)
                frmSetting.cmbCachespan.SelectedIndex = 4
            Case Else
                frmSetting.cmbCachespan.SelectedIndex = 2
        End Select

        frmSetting.txtSep.Text = clsDilogs.LocSeperator

        'Proxy
        frmSetting.txtProxyHost.Text = clsDilogs.ProxyHost
        ' A port equal to Nothing leaves the text box blank rather than showing a value.
        If clsDilogs.ProxyPort <> Nothing Then frmSetting.txtProxyPort.Text = clsDilogs.ProxyPort.ToString

        frmSetting.ShowDialog()

        'Save new values
        If frmSetting.DialogResult = Windows.Forms.DialogResult.OK Then
            clsDilogs.EnableCache = frmSetting.chkCache.Checked
            Select Case frmSetting.cmbCachespan.SelectedIndex
                Case 0
                    clsDilogs.CacheSpan = New TimeSpan(1, 0, 0)
                Case 1
                    clsDilogs.CacheSpan = New TimeSpan(12, 0, 0)
                Case 2
                    clsDilogs.CacheSpan = New TimeSpan(1, 0, 0, 0)
                Case 3
                    clsDilogs.CacheSpan = New TimeSpan(7, 0, 0, 0)
                Case 4
                    clsDilogs.CacheSpan = New TimeSpan(30, 0, 0, 0)
                ' An unexpected index, including -1 for no selection, stores one day, which
                ' matches the display default above.
                Case Else
                    clsDilogs.CacheSpan = New TimeSpan(1, 0, 0, 0)
            End Select

            clsDilogs.LocSeperator = frmSetting.txtSep.Text

            'Proxy
            clsDilogs.ProxyHost = frmSetting.txtProxyHost.Text
            ' Text that is not numeric, including an empty box, resets the port to Nothing. The
            ' load code above then shows that as a blank box.
            If IsNumeric(frmSetting.txtProxyPort.Text) Then
                clsDilogs.ProxyPort = CInt(frmSetting.txtProxyPort.Text)
            Else
                clsDilogs.ProxyPort = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the service's start page in the browser through the shared helper.
    ''' </summary>
    Private Sub mnuDLHome_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDLHome.Click
        Tools.Web.OpenWebsite("http://www.dilogs.com/")
    End Sub

    Private Sub mnuDLLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDLLogin.Click
        Tools.Web.OpenWebsite("http://www.dilogs.com/users/login/")
    End Sub

    ''' <summary>
    ''' Builds a language-specific events address. The "??" placeholder is replaced with the
    ''' lower-cased code, so "(DE)" gives "de".
    ''' </summary>
    Private Sub mnuDLEvents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDLEvents.Click
        Dim strURL, strLang As String

        strLang = cmbLang.SelectedItem.ToString
        strLang = strLang.Substring(strLang.IndexOf("(") + 1, 2)

        strURL = "http://www.dilogs.com/??/events/"
        strURL = strURL.Replace("??", strLang.ToLower)
        Tools.Web.OpenWebsite(strURL)
    End Sub

    ''' <summary>
    ''' Same language handling as the events link, applied to the maps page.
    ''' </summary>
    Private Sub mnuDLMaps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDLMaps.Click
        Dim strURL, strLang As String

        strLang = cmbLang.SelectedItem.ToString
        strLang = strLang.Substring(strLang.IndexOf("(") + 1, 2)

        strURL = "http://www.dilogs.com/??/maps/"
        strURL = strURL.Replace("??", strLang.ToLower)
        Tools.Web.OpenWebsite(strURL)
    End Sub

#Region " Import_Export "
    ''' <summary>
    ''' Uses the KML file cached in AppDataPath when it exists and opens it with the file type's
    ''' default program. Otherwise it calls getKML to write the file to that same path, and this
    ''' branch does not open the new file.
    ''' </summary>
    Private Sub mnuKMLOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuKMLOpen.Click
        Dim Dest As String = AppDataPath & "Dilogs.kml"
        If IO.File.Exists(Dest) = True Then
            Process.Start(Dest)
        Else
            clsDilogs.getKML(AppDataPath & "Dilogs.kml")
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick the target of the KML download. Cancelling the save dialog skips getKML.
    ''' </summary>
    Private Sub mnuKMLSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuKMLSave.Click
        SaveFileDialog1.FileName = "Dilogs.kml"
        SaveFileDialog1.Filter = "Google Earth (*.kml)|*.kml"

        If SaveFileDialog1.ShowDialog = DialogResult.OK Then
            clsDilogs.getKML(SaveFileDialog1.FileName)
        End If
    End Sub

#End Region

#Region " Settings "
    Private Sub mnuDLCreateUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDLCreateUser.Click
        CreateUser()
    End Sub

    ''' <summary>
    ''' Deletes the logged-in account after a warning. Button2 is the default, so pressing Enter
    ''' picks Cancel.
    ''' </summary>
    Private Sub mnuDLDeleteUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDLDeleteUser.Click
        Dim user As String

        user = "Do you really want to delete your user account '" & clsDilogs.Username & "'?" & vbNewLine & vbNewLine
        user = user & "All your dives in your Dilogs account will be deleted and you can't access the Dilogs features anymore!"

        If MessageBox.Show(user, Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, Windows.Forms.MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.OK Then
            clsDilogs.deleteUser()
        End If
    End Sub

#End Region
#End Region

#Region " Toolbar "
    ''' <summary>
    ''' Each toolbar item reuses the matching context-menu handler with a Nothing sender. Those
    ''' handlers ignore sender, so both paths act on the same current row.
    ''' </summary>
    Private Sub tmnuSearchNear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmnuSearchNear.Click
        cmnuSearchNear_Click(Nothing, EventArgs.Empty)
    End Sub

    Private Sub tmnuSearchNearRadius_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmnuSearchNearRadius.Click
        cmnuSearchNearRadius_Click(Nothing, EventArgs.Empty)
    End Sub

    Private Sub tmnuGoogleMaps_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmnuGoogleMaps.Click
        cmnuGoogleMaps_Click(Nothing, EventArgs.Empty)
    End Sub

    Private Sub tmnuUserProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmnuUserProfile.Click
        cmnuUserProfile_Click(Nothing, EventArgs.Empty)
    End Sub

    Private Sub tmnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmnuDelete.Click
        cmnuDelete_Click(Nothing, EventArgs.Empty)
    End Sub

    Private Sub tmnuApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmnuApply.Click
        cmnuApply_Click(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Filters Grid1 by a case-insensitive substring of Username. An empty search box matches every
    ''' row and shows them all.
    ''' </summary>
    Private Sub txtSearchUser_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchUser.TextChanged
        For Each Item As DataGridViewRow In Grid1.Rows
            ' A row that raises an exception, such as one whose Username is Nothing, keeps its
            ' previous visibility and does not stop the loop.
            Try
                If Not Item.Cells("Username").Value.ToString.ToLower.Contains(txtSearchUser.Text.ToLower) Then
                    Item.Visible = False
                    Continue For
                Else
                    Item.Visible = True
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Draws the profile card: a white band as tall as the profile image, a vertical white-to-grey
    ''' gradient below it, a border, then the centred name, the stats text and the centred image.
    ''' </summary>
    Private Sub PanProfile_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanProfile.Paint
        ' If no image is loaded yet, a blank 90x90 bitmap is used, so the layout maths below
        ' always has a height and width.
        If ProfileImage Is Nothing Then ProfileImage = New Bitmap(90, 90)

        Dim LinearBrush As Drawing2D.LinearGradientBrush
        Dim SolidBrush As SolidBrush
        Dim FontBrush As SolidBrush
        Dim StartColor As Color = Color.FromArgb(&HFF, &HFF, &HFF, &HFF)
        Dim EndColor As Color = Color.FromArgb(&HFF, &HED, &HED, &HED)
        Dim BorderColor As Color = Color.FromArgb(&HFF, &HC3, &HC3, &HC3)

        Dim FontTitle As Drawing.Font
        Dim FontStats As Drawing.Font

        With e.Graphics
            Dim ProfileBorder As New Pen(BorderColor)
            Dim racOutline As Rectangle = New Rectangle(0, 0, PanProfile.Width - 1, PanProfile.Height - 1)
            Dim racTop As Rectangle = New Rectangle(0, 0, PanProfile.Width - 1, ProfileImage.Height)
            ' The gradient area starts where the image band ends and covers the rest of the panel
            ' inside the one-pixel border.
            Dim racMain As Rectangle = New Rectangle(0, ProfileImage.Height, PanProfile.Width - 1, PanProfile.Height - 1 - ProfileImage.Height)

            LinearBrush = New Drawing2D.LinearGradientBrush(racMain, StartColor, EndColor, Drawing2D.LinearGradientMode.Vertical)

            SolidBrush = New SolidBrush(Drawing.Color.FromArgb(&HFF, &H53, &H82, &HC5))
            FontBrush = New SolidBrush(Drawing.Color.White)

            Dim strUsername As String
            ' The username is drawn only once strProfile has text, so the card title stays empty
            ' until profile data is present.
            If strProfile = "" Then
                strUsername = ""
            Else
                strUsername = clsDilogs.Username
            End If

            ' Names longer than 15 characters drop from 12 pt to 10 pt so they fit the card width.
            If strUsername.Length > 15 Then
                FontTitle = New Drawing.Font(Drawing.SystemFonts.MessageBoxFont.FontFamily, 10, Drawing.FontStyle.Regular)
            Else
                FontTitle = New Drawing.Font(Drawing.SystemFonts.MessageBoxFont.FontFamily, 12, Drawing.FontStyle.Regular)
            End If
            FontStats = New Drawing.Font(Drawing.SystemFonts.MessageBoxFont.FontFamily, 8, Drawing.FontStyle.Regular)

            ' Centres the name horizontally, for example panel width 200 gives outline width 199,
            ' so a 60-wide name starts at 99.5 - 30 = 69.5.
            Dim xUsermane As Single = (racOutline.Width / 2) - (.MeasureString(strUsername, FontTitle).Width / 2)

            .SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
            .FillRectangle(FontBrush, racTop)
            .FillRectangle(LinearBrush, racMain)
            .DrawRectangle(ProfileBorder, racOutline)

            .DrawString(strUsername, FontTitle, SolidBrush, xUsermane, 15 + ProfileImage.Height)
            .DrawString(strProfile, FontStats, SolidBrush, 5, 50 + ProfileImage.Height)
            ' The image is centred the same way. With width 199 and a 90-wide image, CInt(99.5 -
            ' 45) = CInt(54.5) = 54, because CInt rounds halves to even.
            .DrawImage(ProfileImage, CInt((racOutline.Width / 2) - (ProfileImage.Width / 2)), 10)

            ' The pens, brushes and fonts are created on every paint, so they are disposed here to
            ' avoid leaking GDI handles on each redraw.
            ProfileBorder.Dispose()
            LinearBrush.Dispose()
            SolidBrush.Dispose()
            FontBrush.Dispose()
            FontTitle.Dispose()
            FontStats.Dispose()
        End With
    End Sub

    Private Sub PanUserInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PanUserInfo.Click
        ' The panel's Tag supplies the user ID appended to the profile address, so it must be set
        ' before the panel can be clicked.
        Tools.Web.OpenWebsite("http://www.dilogs.com/users/view/" & PanUserInfo.Tag.ToString)
    End Sub
#End Region

End Class
End Namespace
