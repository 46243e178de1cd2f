' Handles the part of the form that works with the remote dive-log service: logging in and showing
' the profile, importing selected remote rows into the local database, exporting selected local
' dives, and reacting to the two grids. Grid1 holds remote rows and Grid2 holds local dives;
' Import reads only Grid1's selection and Export reads only Grid2's. Both write through the shared
' LogDB object, whose DBTable is replaced by each LoadData call, so every load, edit and
' UpdateData call in a branch must run in that order. Status text and the menus depend on which
' toolbar view button is checked and which tab is selected.
#Region "Imports"
Imports Alrevo.Controls
Imports Alrevo.Extensions
Imports Alrevo.Sync
Imports Alrevo.Controls.UI.Extensions
#End Region ' Imports

Namespace Alrevo
Partial Public Class frmDilogs
    Inherits System.Windows.Forms.Form

#Region "Define"
#End Region ' Define

#Region "Functions"

#Region "Menu"
    ''' <summary>
    ''' Each context-menu item (cmnu) and its toolbar twin (tmnu) always get the same state. Delete
    ''' is enabled only for dives on the server tab, and Apply only for sites. When dives are
    ''' checked but another tab is selected, the first branch does not match; unless sites, users or
    ''' events are also checked, the Else branch disables all twelve items.
    ''' </summary>
    Private Sub ValidateCMenuItems()
        ' Enable or disable context- and toolbarmenu items depending on the current view

        If tbbDives.Checked And TabControl1.SelectedTab Is TabServer Then
            cmnuSearchNear.Enabled = False
            tmnuSearchNear.Enabled = False
            cmnuSearchNearRadius.Enabled = False
            tmnuSearchNearRadius.Enabled = False
            cmnuGoogleMaps.Enabled = False
            tmnuGoogleMaps.Enabled = False
            cmnuUserProfile.Enabled = False
            tmnuUserProfile.Enabled = False
            cmnuDelete.Enabled = True
            tmnuDelete.Enabled = True
            cmnuApply.Enabled = False
            tmnuApply.Enabled = False

        ElseIf tbbSites.Checked Then
            cmnuSearchNear.Enabled = True
            tmnuSearchNear.Enabled = True
            cmnuSearchNearRadius.Enabled = True
            tmnuSearchNearRadius.Enabled = True
            cmnuGoogleMaps.Enabled = True
            tmnuGoogleMaps.Enabled = True
            cmnuUserProfile.Enabled = True
            tmnuUserProfile.Enabled = True
            cmnuDelete.Enabled = False
            tmnuDelete.Enabled = False
            cmnuApply.Enabled = True
            tmnuApply.Enabled = True

        ElseIf tbbUsers.Checked Then
            cmnuSearchNear.Enabled = False
            tmnuSearchNear.Enabled = False
            cmnuSearchNearRadius.Enabled = False
            tmnuSearchNearRadius.Enabled = False
            cmnuGoogleMaps.Enabled = True
            tmnuGoogleMaps.Enabled = True
            cmnuUserProfile.Enabled = True
            tmnuUserProfile.Enabled = True
            cmnuDelete.Enabled = False
            tmnuDelete.Enabled = False
            cmnuApply.Enabled = False
            tmnuApply.Enabled = False

        ElseIf tbbEvents.Checked Then
            cmnuSearchNear.Enabled = False
            tmnuSearchNear.Enabled = False
            cmnuSearchNearRadius.Enabled = False
            tmnuSearchNearRadius.Enabled = False
            cmnuGoogleMaps.Enabled = True
            tmnuGoogleMaps.Enabled = True
            cmnuUserProfile.Enabled = True
            tmnuUserProfile.Enabled = True
            cmnuDelete.Enabled = False
            tmnuDelete.Enabled = False
            cmnuApply.Enabled = False
            tmnuApply.Enabled = False

        Else
            cmnuSearchNear.Enabled = False
            tmnuSearchNear.Enabled = False
            cmnuSearchNearRadius.Enabled = False
            tmnuSearchNearRadius.Enabled = False
            cmnuGoogleMaps.Enabled = False
            tmnuGoogleMaps.Enabled = False
            cmnuUserProfile.Enabled = False
            tmnuUserProfile.Enabled = False
            cmnuDelete.Enabled = False
            tmnuDelete.Enabled = False
            cmnuApply.Enabled = False
            tmnuApply.Enabled = False
        End If
    End Sub
#End Region ' Menu

#Region "dilogs"

#Region "Profile"

#Region "Private"

    ''' <summary>
    ''' Both fields must be non-empty, otherwise the click does nothing. The old profile is cleared
    ''' before SetupDilogs and the fetch, so stale values are not shown if the new login fails.
    ''' </summary>
    Private Sub btnLogin_Click(sender As System.Object, e As System.EventArgs) Handles btnLogin.Click
        ' Set username and password and retrieve user profile

        If Not txtUsername.Text = "" And Not txtPassword.Text = "" Then
            clsDilogs.ClearProfile()
            SetupDilogs()
            clsDilogs.getUserProfile(False)
            ' The avatar is requested at 90 pixels scaled by the screen DPI factor, so a factor of
            ' 1.5 asks for 135 pixels. The Using block disposes the temporary Graphics once the
            ' factor has been read.
            Using g As System.Drawing.Graphics = Me.CreateGraphics()
                clsDilogs.getProfileAvatar(CInt(90 * Tools.Graphic.GetDPIFactor(g).Width), False)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only the setup is redone here; a profile that is already loaded is not fetched again in the
    ''' new language.
    ''' </summary>
    Private Sub cmbLang_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbLang.SelectedIndexChanged
        ' Renew the language of Dilogs classes to fill statusmessages in right language

        SetupDilogs()
    End Sub

    ''' <summary>
    ''' Goes through the login handler, so the empty-field check also applies to a refresh.
    ''' </summary>
    Private Sub picRefresh_Click(sender As System.Object, e As System.EventArgs) Handles picRefresh.Click
        ' Renew the user profile

        btnLogin.PerformClick()
    End Sub

    ''' <summary>
    ''' The profile page is opened only when ProfileUserID is not its default value, which happens
    ''' after a successful profile fetch.
    ''' </summary>
    Private Sub picProfile_Click(sender As System.Object, e As System.EventArgs) Handles picProfile.Click
        ' Open the DL profile

        If Not clsDilogs.ProfileUserID = Nothing Then
            Tools.Web.OpenWebsite("http://www.dilogs.com/users/view/" & clsDilogs.ProfileUserID.ToString)
        End If
    End Sub

    Private Sub picLogin_Click(sender As System.Object, e As System.EventArgs) Handles picLogin.Click
        ' Close the profileimage

        PanProfile.Visible = False
    End Sub

#End Region ' Private

#End Region ' Profile

#Region "Import / Export"

#Region "Import"
    ''' <summary>
    ''' Copies every selected Grid1 row into the local table named by TargetTable and then shows one
    ''' summary message. With Merge set, a logbook row whose LocID already exists locally is updated
    ''' in place instead of added; Buddy and Place rows are always added.
    ''' </summary>
    Private Sub Import(ByVal TargetTable As String, Optional ByVal Merge As Boolean = False)
        ' Import dives / buddys / places into local database from remote database

        Dim Number As Integer = 0
        Dim ImportRow As DataRow
        Dim strReturn As String = ""
        Dim ImportCount As Integer = 0
        Dim Tmp() As String
        Dim strSurface As String
        Dim MergeCount As Integer = 0
        Dim MergeRow As Boolean

        ' For an Integer count, Nothing means 0, so this stops the import when no row is selected.
        If Grid1.SelectedRows.Count = Nothing Then
            MessageBox.Show(lngDLL.LoadText(21128), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Select Case TargetTable

            Case "Logbook"
                ' Get last number in logbooktable

                LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "ImportTable")

                If LogDB.DBTable.Rows.Count > 0 Then
                    ' An empty logbook leaves Number at 0, so the first imported dive becomes
                    ' number 1.
                    Number = LogDB.DBTable.Rows(LogDB.DBTable.Rows.Count - 1)("Number")
                End If

                ' Import rows

                For Each RemoteRow As DataGridViewRow In Grid1.Rows
                    If RemoteRow.Selected = True Then
                        ' Create new row or get existing

                        MergeRow = Merge

                        If MergeRow Then
                            ' Find looks up the primary key of the loaded table, so that key must
                            ' be LocID-compatible. A miss turns the merge into a normal insert for
                            ' this row only.
                            ImportRow = LogDB.DBTable.Rows.Find(RemoteRow.Cells("LocID").Value)
                            If ImportRow Is Nothing Then
                                ImportRow = LogDB.DBTable.NewRow
                                MergeRow = False
                            End If
                        Else
                            ImportRow = LogDB.DBTable.NewRow
                        End If

                        ' Only inserted rows use up a number. If the last local number is 57 and
                        ' three inserted rows are mixed with merged ones, the inserts get 58, 59
                        ' and 60.
                        If Not MergeRow Then Number = Number + 1

                        ' Fill rowinfo

                        If Not MergeRow Then
                            ImportRow("Number") = Number
                            ImportRow("ProfileInt") = RemoteRow.Cells("ProfileInt").Value

                            ImportRow("Profile") = RemoteRow.Cells("Profile1").Value
                            ImportRow("Profile2") = RemoteRow.Cells("Profile2").Value
                            ImportRow("Place") = RemoteRow.Cells("Site").Value

                            ' The location is split on the service's separator. With one part it
                            ' becomes the city; with two parts the first is the country and the
                            ' second the city; with three or more parts neither field is set.
                            Tmp = RemoteRow.Cells("Location").Value.ToString.Split(CChar(clsDilogs.LocSeperator))

                            Select Case UBound(Tmp)
                                Case 0
                                    ImportRow("City") = Tmp(0).Trim
                                Case 1
                                    ImportRow("Country") = Tmp(0).Trim
                                    ImportRow("City") = Tmp(1).Trim
                            End Select
                        End If

                        ' Date and time come from the same remote timestamp and are stored as
                        ' short date and short time strings in the current culture's format.
                        ImportRow("Divedate") = CDate(RemoteRow.Cells("DiveDateTime").Value).ToShortDateString
                        ImportRow("Entrytime") = CDate(RemoteRow.Cells("DiveDateTime").Value).ToShortTimeString
                        ImportRow("Depth") = RemoteRow.Cells("MaxDepth").Value
                        ImportRow("Divetime") = RemoteRow.Cells("Divetime").Value
                        ImportRow("Airtemp") = RemoteRow.Cells("Airtemp").Value
                        ImportRow("Watertemp") = RemoteRow.Cells("Watertemp").Value
                        ImportRow("Altitude") = RemoteRow.Cells("Altitude").Value
                        ImportRow("Tanksize") = RemoteRow.Cells("Tanksize").Value

                        strSurface = CStr(RemoteRow.Cells("PresS").Value)

                        ImportRow("PresS") = RemoteRow.Cells("PresS").Value
                        ImportRow("PresE") = RemoteRow.Cells("PresE").Value
                        ImportRow("Weight") = RemoteRow.Cells("Weight").Value
                        ImportRow("Comments") = RemoteRow.Cells("Comments").Value

                        ' Remote codes 2 and 3 both become local 2; any code other than 1, 2 or 3
                        ' becomes 0.
                        Select Case RemoteRow.Cells("Water").Value
                            Case 1
                                ImportRow("Water") = 1
                            Case 2, 3 ' Beach / Ship
                                ImportRow("Water") = 2
                            Case Else
                                ImportRow("Water") = 0
                        End Select

                        ' Remote entry codes 1 and 2 are swapped for the local scale, and every
                        ' other value becomes 0.
                        Select Case RemoteRow.Cells("Entry").Value
                            Case 1
                                ImportRow("Entry") = 2
                            Case 2
                                ImportRow("Entry") = 1
                            Case Else
                                ImportRow("Entry") = 0
                        End Select

                        ' Weather codes 1 to 9 become fixed English words, and anything else
                        ' becomes an empty string. Current and surface below follow the same
                        ' pattern with codes 1 to 4.
                        Select Case RemoteRow.Cells("Weather").Value
                            Case 1
                                ImportRow("Weather") = "Clear"
                            Case 2
                                ImportRow("Weather") = "Partially cloudy"
                            Case 3
                                ImportRow("Weather") = "Cloudy"
                            Case 4
                                ImportRow("Weather") = "Drizzle"
                            Case 5
                                ImportRow("Weather") = "Rainy"
                            Case 6
                                ImportRow("Weather") = "Stormy"
                            Case 7
                                ImportRow("Weather") = "Storm"
                            Case 8
                                ImportRow("Weather") = "Snow"
                            Case 9
                                ImportRow("Weather") = "Misty"
                            Case Else
                                ImportRow("Weather") = ""
                        End Select

                        Select Case RemoteRow.Cells("Current").Value
                            Case 1
                                ImportRow("UWCurrent") = "None"
                            Case 2
                                ImportRow("UWCurrent") = "Calm"
                            Case 3
                                ImportRow("UWCurrent") = "Moderate"
                            Case 4
                                ImportRow("UWCurrent") = "Strong"
                            Case Else
                                ImportRow("UWCurrent") = ""
                        End Select

                        Select Case RemoteRow.Cells("Surface").Value
                            Case 1
                                ImportRow("Surface") = "None"
                            Case 2
                                ImportRow("Surface") = "Calm"
                            Case 3
                                ImportRow("Surface") = "Moderate"
                            Case 4
                                ImportRow("Surface") = "Strong"
                            Case Else
                                ImportRow("Surface") = ""
                        End Select

                        ' Merge row existing

                        If MergeRow Then
                            If clsDilogs.ProfileImperial = True Then
                                LogDB.DBTable = Calculations.Units.DataTableToMetric(LogDB.DBTable, DataRowState.Added)
                                LogDB.DBTable = Calculations.Units.DataTableToMetric(LogDB.DBTable, DataRowState.Modified)
                            End If
                            LogDB.UpdateData(LogDB.DBDataSet, "ImportTable", LogDB.DBDataAdapterOle)
                            MergeCount = MergeCount + 1

                        Else
                            ' New rows are only added to the table here; they are saved in one
                            ' batch after the loop.
                            LogDB.DBTable.Rows.Add(ImportRow)
                            ImportCount = ImportCount + 1
                        End If
                    End If
                Next

                ' Convert to metric if system uses imperial units

                If clsDilogs.ProfileImperial = True Then
                    ' Only rows still in the Added state are converted here, so merged rows that
                    ' were already saved are not converted twice.
                    LogDB.DBTable = Calculations.Units.DataTableToMetric(LogDB.DBTable, DataRowState.Added)
                End If

                ' Update database

                LogDB.UpdateData(LogDB.DBDataSet, "ImportTable", LogDB.DBDataAdapterOle)

                ' Report import/merge

                strReturn = lngDLL.LoadText(20009) & vbNewLine
                ' Text 21127 receives the merge count first and the insert count second.
                strReturn = strReturn & lngDLL.LoadText(21127, MergeCount.ToString, ImportCount.ToString)

                ' Reload local grid

                LoadLocalDives()

            Case "Buddy"
                ' Import rows

                LogDB.LoadData("SELECT * FROM Buddy", "ImportTable")

                For Each RemoteRow As DataGridViewRow In Grid1.Rows
                    If RemoteRow.Selected = True Then
                        ImportRow = LogDB.DBTable.NewRow

                        ' The remote username becomes the buddy's first name, and the country code
                        ' is turned into a country name.
                        ImportRow("FirstName") = RemoteRow.Cells("Username").Value
                        ImportRow("City") = RemoteRow.Cells("GeoDivision").Value
                        ImportRow("State") = RemoteRow.Cells("GeoSubdivision").Value
                        ImportRow("Country") = Tools.DataCollections.GetCountryName(RemoteRow.Cells("GeoCountryCode").Value.ToString)

                        LogDB.DBTable.Rows.Add(ImportRow)
                    End If

                Next

                ' Update database

                LogDB.UpdateData(LogDB.DBDataSet, "ImportTable", LogDB.DBDataAdapterOle)

                ' Report import

                strReturn = lngDLL.LoadText(20009)

            Case "Place"
                ' Import rows

                LogDB.LoadData("SELECT * FROM Place", "ImportTable")

                For Each RemoteRow As DataGridViewRow In Grid1.Rows
                    If RemoteRow.Selected = True Then
                        ImportRow = LogDB.DBTable.NewRow

                        ImportRow("Place") = RemoteRow.Cells("Site").Value
                        ' The remote coordinates are decimal numbers; they are converted to the
                        ' local WGS84 text form, with separate handling for latitude and
                        ' longitude.
                        ImportRow("Lat") = Converter.Geo.DoubleToWG84(CDbl(RemoteRow.Cells("LocLat").Value), Converter.Geo.eCoordinateType.Latitude)
                        ImportRow("Lon") = Converter.Geo.DoubleToWG84(CDbl(RemoteRow.Cells("LocLon").Value), Converter.Geo.eCoordinateType.Longitude)

                        LogDB.DBTable.Rows.Add(ImportRow)
                    End If
                Next

                ' Update database

                LogDB.UpdateData(LogDB.DBDataSet, "ImportTable", LogDB.DBDataAdapterOle)

                ' Report import

                strReturn = lngDLL.LoadText(20009)
        End Select

        MessageBox.Show(strReturn, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
#End Region ' Import

#Region "Export"
    ''' <summary>
    ''' Uploads the Grid2 selection after the user confirms. Only the "Logbook" source is handled;
    ''' any other value returns after the selection check without doing anything.
    ''' </summary>
    Private Sub Export(ByVal SourceTable As String)
        Dim Row As Integer
        Dim MBAnswer As DialogResult
        Dim strReturn As String

        If Grid2.SelectedRows.Count = Nothing Then
            MessageBox.Show(lngDLL.LoadText(21128), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Select Case SourceTable

            Case "Logbook"
                ' The prompt shows how many rows will be sent.
                MBAnswer = MessageBox.Show(lngDLL.LoadText(21129, Grid2.SelectedRows.Count.ToString, "dilogs.com"), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If Not MBAnswer = DialogResult.Yes Then Exit Sub

                ' Prepare table to upload - remove rows not selected by user

                LogDB.LoadData("SELECT Logbook.*, Place.Lat, Place.Lon FROM Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID ORDER BY Number DESC", "Logbook")
                ' The service object shares this table, so the deletions below change what it will
                ' upload.
                clsDilogs.DiveTable = LogDB.DBTable

                For Row = 0 To LocalDiveTable.Rows.Count - 1
                    If Not Grid2.Rows(Row).Selected Then
                        ' Delete marks the row as deleted instead of removing it, so the row
                        ' indexes stay stable while the loop runs.
                        clsDilogs.DiveTable.Rows(Row).Delete()
                    End If
                Next

                ' Show exportstatus

                frmProgress = New frmExportProgress

                frmProgress.lblStatus.Text = lngDLL.LoadText(12032)
                frmProgress.Text = lngDLL.LoadText(12033)
                frmProgress.lblHeader.Text = lngDLL.LoadText(12037)
                frmProgress.picIcon.Image = My.Resources.resDilogs.Export32x32
                frmProgress.ProgressBar1.Value = 0

                ' Post dives to Dilogs and show report. Cancel if user pressed cancel on export progress

                clsDilogs.postDive()
                frmProgress.ShowDialog()

                If frmProgress.DialogResult = Windows.Forms.DialogResult.Cancel Then
                    ' On cancel the upload is stopped and no report is shown.
                    clsDilogs.CancelUpload()
                    frmProgress.Dispose()
                    Exit Sub

                ElseIf frmProgress.DialogResult = Windows.Forms.DialogResult.OK Then
                    strReturn = lngDLL.LoadText(12038) & vbNewLine
                    ' The report gives the number of updated dives first and the number of added
                    ' dives second.
                    strReturn = strReturn & lngDLL.LoadText(21127, clsDilogs.PostUpdate.ToString, clsDilogs.PostAdd.ToString)

                    MessageBox.Show(strReturn, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                frmProgress.Dispose()
        End Select
    End Sub
#End Region ' Export

#End Region ' Import / Export

#End Region ' dilogs

#Region "Grid"

#Region "Selection"
    ''' <summary>
    ''' Refreshes the status line and the detail area for the current Grid1 row. Each branch wraps
    ''' its reads in Try blocks, so a missing current row or column just blanks the details.
    ''' </summary>
    Private Sub Grid1_SelectionChanged(sender As Object, e As System.EventArgs) Handles Grid1.SelectionChanged
        'Load description for current selection

        lblStatus.Text = lngDLL.LoadText(21006, Grid1.SelectedRows.Count, Grid1.Rows.Count)

        If tbbDives.Checked Then
            ' Load comment if row exists

            Try
                txtDesc.Text = Grid1.CurrentRow.Cells("Comments").Value
            Catch ex As Exception
                txtDesc.Text = ""
            End Try

        ElseIf tbbUsers.Checked Then
            ' Load avatarimage if row exists and get userinformation

            Try
                ' The previous avatar is dropped first, so a failed or missing ID never shows the
                ' image of another user.
                UserImage = Nothing

                If IsNothing(Grid1.CurrentRow.Cells("ID").Value) Then
                    PanUserInfo.Tag = ""
                Else
                    clsDilogs.getAvatar(Grid1.CurrentRow.Cells("ID").Value, 0, True, "getAvatar")
                    ' The panel's Tag holds the ID of the shown user, or "" when there is none.
                    PanUserInfo.Tag = Grid1.CurrentRow.Cells("ID").Value
                End If

            Catch ex As Exception
                UserImage = Nothing
                PanUserInfo.Tag = ""
            End Try

            ' Get user information

            Try
                If IsNothing(Grid1.CurrentRow.Cells("Username").Value) Then
                    strUserInfo1 = ""
                Else
                    strUserInfo1 = Grid1.CurrentRow.Cells("Username").Value
                End If

                ' The country code is turned into a display name for the second info line.
                strUserInfo2 = Tools.DataCollections.GetCountryName(Grid1.CurrentRow.Cells("GeoCountrycode").Value)

            Catch ex As Exception
                strUserInfo1 = ""
                strUserInfo2 = ""
            End Try

            ' Refresh information-panel

            PanUserInfo.Refresh()

        ElseIf tbbEvents.Checked Then
            ' Load description if row exists

            Try
                txtDesc.Text = Grid1.CurrentRow.Cells("Description").Value
                ' Line feeds from the service become CR LF so a multiline TextBox shows the line
                ' breaks.
                txtDesc.Text = txtDesc.Text.Replace(vbLf, vbCrLf)

            Catch ex As Exception
                txtDesc.Text = ""
            End Try
        End If
    End Sub
#End Region ' Selection

#Region "MouseHandling"
    ''' <summary>
    ''' Header cells have index -1, and empty or DBNull values can fail the comparison; the Catch
    ''' ignores these cases and leaves the cursor as it is.
    ''' </summary>
    Private Sub Grid1_CellMouseMove(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles Grid1.CellMouseMove
        ' Change cursor in specific cells

        Try
            If Grid1.Columns(e.ColumnIndex).Name = "URL" And Grid1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value <> "" Then
                Me.Cursor = Cursors.Hand
            End If
        Catch ex As Exception
            ' No action
        End Try
    End Sub

    Private Sub Grid1_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid1.CellContentClick
        ' Open links on leftclick in specific cells

        Try
            ' AndAlso skips the value test for cells that are not in the URL column.
            If Grid1.Columns(e.ColumnIndex).Name = "URL" AndAlso Grid1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value <> "" Then
                Dim strUrl As String = CStr(Grid1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)

                ' Only http and https addresses are passed to Process.Start, so other schemes or
                ' local paths in the cell are never launched.
                If strUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse strUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                    Process.Start(strUrl)
                End If
            End If

        Catch ex As Exception
            ' No action
        End Try
    End Sub

    ''' <summary>
    ''' The cursor is reset only when leaving a URL cell, which undoes what the mouse-move handler
    ''' sets.
    ''' </summary>
    Private Sub Grid1_CellMouseLeave(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid1.CellMouseLeave
        'Change cursor to default

        Try
            If Grid1.Columns(e.ColumnIndex).Name = "URL" Then
                Me.Cursor = Cursors.Default
            End If

        Catch ex As Exception
            ' No action
        End Try
    End Sub
#End Region ' MouseHandling

#Region "Format"
    ''' <summary>
    ''' The RankingImg column shows an image chosen from the row's Ranking value: 1, 2 or 3 pick an
    ''' image, and any other value shows none.
    ''' </summary>
    Private Sub Grid1_CellFormatting(sender As Object, e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles Grid1.CellFormatting
        'Set image for columnimage

        Try
            If Grid1.Columns(e.ColumnIndex).Name = "RankingImg" Then
                Select Case Grid1.Rows(e.RowIndex).Cells("Ranking").Value
                    Case 1
                        e.Value = My.Resources.resDilogs.Ranking1
                    Case 2
                        e.Value = My.Resources.resDilogs.Ranking2
                    Case 3
                        e.Value = My.Resources.resDilogs.Ranking3
                    Case Else
                        e.Value = Nothing
                End Select
            End If

        Catch ex As Exception
            ' No action
        End Try
    End Sub
#End Region ' Format

#Region "ContextMenue"
    ''' <summary>
    ''' A right-click moves the current cell to the clicked cell, so the context menu acts on that
    ''' row. Clicks on headers have index -1 and fail quietly.
    ''' </summary>
    Private Sub Grid1_CellMouseDown(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles Grid1.CellMouseDown
        ' Change selected then show contextmenu

        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Grid1.CurrentCell = Grid1.Rows(e.RowIndex).Cells(e.ColumnIndex)
            End If
        Catch ex As Exception
            ' no action
        End Try
    End Sub
#End Region ' ContextMenue

#Region "DataError"
    ''' <summary>
    ''' Handling this event keeps the grid from showing its default data-error dialog.
    ''' </summary>
    Private Sub Grid1_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles Grid1.DataError
        ' Build databaseerror message

        Dim strErr As String

        strErr = "DataError: " & e.Exception.ToString & vbNewLine
        strErr = strErr & "Row: " & e.RowIndex & vbNewLine
        strErr = strErr & "Column: " & e.ColumnIndex
    End Sub
#End Region ' DataError

#End Region ' Grid

#Region "Grid2"

#Region "Selection"
    ''' <summary>
    ''' The total row count is combined with strContent before it is passed to the status text.
    ''' </summary>
    Private Sub Grid2_SelectionChanged(sender As Object, e As System.EventArgs) Handles Grid2.SelectionChanged
        'Set statuslabel

        lblStatus.Text = lngDLL.LoadText(21006, Grid2.SelectedRows.Count, Grid2.Rows.Count & " " & strContent)
    End Sub

    ''' <summary>
    ''' Calls the matching selection handler, so the status line always describes the grid on the
    ''' visible tab; tabs other than 0 and 1 leave it unchanged.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Update statusbar after tabchange

        If TabControl1.SelectedIndex = 0 Then
            Grid1_SelectionChanged(TabControl1, EventArgs.Empty)
        ElseIf TabControl1.SelectedIndex = 1 Then
            Grid2_SelectionChanged(TabControl1, EventArgs.Empty)
        End If
    End Sub
#End Region ' Selection

#End Region ' Grid2

#End Region ' Functions

#Region " Windows Form Designer generated code "


#End Region

End Class
End Namespace
