' Handles the main form's layout, menu and toolbar commands, record navigation, the statistics
' panel and opening the search panel. Each tab's Resize handler stretches its one control. The
' input-panel handler splits the form height between the tab control and the navigation bar. Menu
' and toolbar handlers mostly fill an overlay panel, then show it with BringToFront and Visible.
' The list's active row drives navigation and the profile repaint. The logbook path is kept in
' step across the form, Logbook and Reg when saving under a new name.
Imports Resco.Controls.DetailView
Imports Resco.Controls.AdvancedList
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.util
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Data.Common
Imports Resco
Imports Obtavan.Logbook
Imports Microsoft.WindowsCE.Forms

Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Windows Form Designer generated code "


#End Region

    Private Sub Tab1_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tab1.Resize
        ' Layout failures are swallowed so a resize during startup or teardown cannot raise an
        ' error out of the event.
        Try
            AdvList1.Left = 0
            AdvList1.Top = 0
            ' Width and height are only adopted up to 480 by 640. A larger client area leaves the
            ' list at its previous size instead of stretching it.
            If Tab1.ClientSize.Width <= 480 Then AdvList1.Width = Tab1.ClientSize.Width
            If Tab1.ClientSize.Height <= 640 Then AdvList1.Height = Tab1.ClientSize.Height
        Catch
        End Try

    End Sub

    Private Sub Tab2_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tab2.Resize
        Try
            DetView1.Left = 0
            DetView1.Top = 0
            If Tab2.ClientSize.Width <= 480 Then DetView1.Width = Tab2.ClientSize.Width
            If Tab2.ClientSize.Height <= 640 Then DetView1.Height = Tab2.ClientSize.Height

            ' The signature pad is 224 by 120 pixels at 96 DPI, scaled by the horizontal DPI for
            ' both sides. At 192 DPI it becomes 448 by 240.
            SigPanel.Width = CInt(224 * formGraphics.DpiX / 96)
            SigPanel.Height = CInt(120 * formGraphics.DpiX / 96)
            SigPanel.Left = 0
            ' Anchors the pad to the bottom edge of the tab, so it has to be recalculated after
            ' the tab's height changes.
            SigPanel.Top = Tab2.ClientSize.Height - SigPanel.Height
        Catch
        End Try
    End Sub

    Private Sub Tab3_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tab3.Resize
        Try
            Comments.Left = 0
            Comments.Top = 0
            Comments.Width = Tab3.ClientSize.Width
            Comments.Height = Tab3.ClientSize.Height

        Catch
        End Try
    End Sub

    Private Sub Tab4_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tab4.Resize
        Try
            Picture1.Left = 0
            Picture1.Top = 0
            Picture1.Width = Tab4.ClientSize.Width
            Picture1.Height = Tab4.ClientSize.Height

        Catch
        End Try
    End Sub

    Private Sub InputPanel1_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanel1.EnabledChanged
        ' Without the soft input panel the whole client height is available. With it, only
        ' VisibleDesktop height is. In both cases a setting of "0" hides the navigation bar by
        ' giving the tab control all the space. Any other value reserves PanelNav.Height. Example:
        ' client height 268 and a 26-pixel bar give a tab height of 242, with the bar at Top 242.
        If InputPanel1.Enabled = False Then
            If Reg.ShowNav = "0" Then
                TabControl1.Height = Me.ClientSize.Height
                PanelNav.Top = TabControl1.Height
            Else
                TabControl1.Height = Me.ClientSize.Height - PanelNav.Height
                PanelNav.Top = TabControl1.Height
            End If
        Else
            If Reg.ShowNavSIP = "0" Then
                TabControl1.Height = InputPanel1.VisibleDesktop.Height
                PanelNav.Top = TabControl1.Height
            Else
                TabControl1.Height = InputPanel1.VisibleDesktop.Height - PanelNav.Height
                PanelNav.Top = TabControl1.Height
            End If
        End If
    End Sub


#Region "Signature"

    Private Sub SigPanel_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigPanel.Resize

        ' Cancel sits top right, New bottom right, and OK to the left of New with an 8-pixel gap.
        ' OK's vertical position is taken from New's height.
        SigCancel.Top = 0
        SigCancel.Left = SigPanel.Width - SigCancel.Width
        SigNew.Top = SigPanel.Height - SigNew.Height
        SigNew.Left = SigPanel.Width - SigNew.Width
        SigOK.Top = SigPanel.Height - SigNew.Height
        SigOK.Left = SigNew.Left - SigOK.Width - 8

    End Sub

#End Region

#Region "Menu"
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        Application.Exit()
    End Sub
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        ShowStats()
    End Sub
    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        ShowSearch()
    End Sub
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        ' Reloads the full logbook ordered by Number, then greys out this item.
        TGListe("SELECT * FROM Logbook ORDER BY Number", -1)
        MenuItem6.Enabled = False
    End Sub
    Private Sub MenuItem21_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem21.Click
        ' A fully registered state shows the stored registration values read-only and hides the
        ' register button. Otherwise editable prompt texts are shown.
        If CheckCode.Status = RegCode.SoftState.Full Then
            TextInfo1.Text = CheckCode.RegName
            TextInfo2.Text = CheckCode.b
            TextInfo1.Enabled = False
            TextInfo2.Enabled = False
            ButtonInfo1.Visible = False
        Else
            TextInfo1.Text = lngDLL.LoadText(1603)
            TextInfo2.Text = lngDLL.LoadText(1604)
            TextInfo1.Enabled = True
            TextInfo2.Enabled = True
            ButtonInfo1.Visible = True
        End If
        PanelInfo.BringToFront()
        PanelInfo.Visible = True
    End Sub

    Private Sub MenuItem15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem15.Click
        ' The file browser always starts at \My Documents\, whatever folder was browsed last.
        Pfad = "\My Documents\"
        PfadTxt.Text = Pfad
        ShowAllDirs(Pfad)
        PanelOpen.BringToFront()
        PanelOpen.Visible = True
    End Sub

    Private Sub MenuItem14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem14.Click
        ' Creates an empty logbook by copying the template from the application folder,
        ' overwriting any existing target. The logbook currently open is not touched.
        Dim logBookFile As String = Obtavan.Main.AppPath + "\Logbook.tpl"
        SaveFileDialog1.Filter = "*.sdf|*.sdf"
        SaveFileDialog1.FileName = "NewLogbook"

        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                File.Copy(logBookFile, SaveFileDialog1.FileName, True)
            Catch e2 As FileNotFoundException
                MessageBox.Show("Templatefile not found.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Catch e1 As Exception
                MessageBox.Show(e1.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Finally
            End Try
        End If
    End Sub

    Private Sub MenuItem16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem16.Click
        SaveFileDialog1.Filter = "*.sdf|*.sdf"
        SaveFileDialog1.FileName = "NewLogbook"

        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                ' The database is closed before copying so the open file can be copied.
                Logbook.CloseDB()
                File.Copy(LogFile, SaveFileDialog1.FileName, True)
                ' The new path is adopted only after the copy succeeds and is written to the form,
                ' Logbook and Reg. If the copy throws, LogFile still names the original file, and
                ' the Catch branches reopen that one.
                LogFile = SaveFileDialog1.FileName
                Logbook.LogFile = LogFile
                Reg.LogFile = LogFile
                Logbook.OpenDB()
                TGListe("SELECT * FROM Logbook ORDER BY Number", -1)
            Catch e2 As FileNotFoundException
                MessageBox.Show("Templatefile not found.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Logbook.OpenDB()
            Catch e1 As Exception
                MessageBox.Show(e1.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                Logbook.OpenDB()
            Finally
            End Try
        End If
    End Sub

    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        ' Nothing happens when no row is selected. Deleting also asks for confirmation, with No as
        ' the default button.
        If AdvList1.ActiveRowIndex = -1 Then Exit Sub
        If MsgBox(lngDLL.LoadText(1036), MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2, Me.Text) = MsgBoxResult.Yes Then
            Dim strSQL As String
            strSQL = "DELETE FROM Logbook WHERE ID="
            ' Column 0 of the active row holds the ID. Val reads the leading number and CLng
            ' rounds it to a whole value, so "42" gives 42 and non-numeric text gives 0.
            strSQL &= CStr(CLng(Val(AdvList1.DataRows(AdvList1.ActiveRowIndex).StringData(0))))
            Logbook.ExecuteSQL(strSQL)

            ' The list is rebuilt after the delete so the removed dive disappears.
            TGListe("SELECT * FROM Logbook ORDER BY Number", -1)
        End If

    End Sub

    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        Speichern(False)
    End Sub
    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        Speichern(True)
    End Sub

    Private Sub MenuItem17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem17.Click
        ' Each setting is read in its own Try so one unreadable value falls back to its own
        ' default without affecting the others. RapiEnabled falls back to index 2, UnitFeet to 0,
        ' and both navigation checkboxes to checked. An out-of-range index also lands in the
        ' Catch.
        Try
            ComboOptions1.SelectedIndex = Reg.RapiEnabled
        Catch
            ComboOptions1.SelectedIndex = 2
        End Try
        Try
            ComboOptions2.SelectedIndex = CInt(Reg.UnitFeet)
        Catch
            ComboOptions2.SelectedIndex = 0
        End Try
        Try
            ' Only the exact string "0" unchecks the box. Any other value counts as on, matching
            ' the layout handler above.
            If Reg.ShowNav = "0" Then
                chkOptions1.Checked = False
            Else
                chkOptions1.Checked = True
            End If
        Catch
            chkOptions1.Checked = True
        End Try
        Try
            If Reg.ShowNavSIP = "0" Then
                chkOptions2.Checked = False
            Else
                chkOptions2.Checked = True
            End If
        Catch
            chkOptions2.Checked = True
        End Try
        PanelOptions.BringToFront()
        PanelOptions.Visible = True
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        ' The two language items are kept mutually exclusive by checking one and unchecking the
        ' other before Translate relabels the form.
        Cursor.Current = Cursors.WaitCursor
        MenuItem10.Checked = True
        MenuItem12.Checked = False
        lngDLL.Language = LanguageRes.Lang.English
        Translate()
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub MenuItem12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem12.Click
        Cursor.Current = Cursors.WaitCursor
        MenuItem10.Checked = False
        MenuItem12.Checked = True
        lngDLL.Language = LanguageRes.Lang.German
        Translate()
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub MenuItem20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem20.Click
        ' The units database is chosen by the current language. For any other language,
        ' UnitCalc.LogFile keeps whatever path it had before.
        If lngDLL.Language = LanguageRes.Lang.English Then
            UnitCalc.LogFile = Obtavan.Main.AppPath & "\UnitsEng.sdf"
        ElseIf lngDLL.Language = LanguageRes.Lang.German Then
            UnitCalc.LogFile = Obtavan.Main.AppPath & "\UnitsGer.sdf"
        End If
        ' AlrevoDB is cleared before OpenDB is called. The panel is filled and shown only if
        ' OpenDB reports success.
        UnitCalc.AlrevoDB = False
        If UnitCalc.OpenDB Then
            Einheiten()
            PanelUnits.BringToFront()
            PanelUnits.Visible = True
        Else
            MsgBox("Error loading Units DB")
        End If
    End Sub

    Private Sub MenuItem24_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem24.Click
        ' The lists are filled only when empty, so reopening the panel does not add duplicates.
        ' The first gets 1.2 to 1.7 in steps of 0.1 as Single values. The second gets the integers
        ' 30 to 40.
        If txtNitrox1.Items.Count = 0 Then
            For Value As Integer = 12 To 17
                txtNitrox1.Items.Add(CSng(Value / 10))
            Next
        End If
        If txtNitrox2.Items.Count = 0 Then
            For Value As Integer = 30 To 40
                txtNitrox2.Items.Add(Value)
            Next
        End If

        ' Unit labels follow Units.UnitFeet each time the panel opens.
        If Units.UnitFeet = True Then
            Label39.Text = "ft"
            Label40.Text = "ft"
            Label43.Text = "ft"
        Else
            Label39.Text = "m"
            Label40.Text = "m"
            Label43.Text = "m"
        End If
        PanelNitrox.BringToFront()
        PanelNitrox.Visible = True
    End Sub
#End Region

#Region "ToolBar"
    Private Sub ToolBar1_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        ' Buttons are told apart by their Tag string, so every button needs a Tag set. Tags not
        ' listed here are ignored.
        Select Case e.Button.Tag.ToString
            Case "btnSave"
                Speichern(False)
            Case "btnSearch"
                ShowSearch()
            Case "btnStats"
                ShowStats()
        End Select
    End Sub
#End Region

#Region "NavigationsKomponenten"
    Private Sub AdvList1_RowSelect(ByVal sender As System.Object, ByVal e As Resco.Controls.AdvancedList.RowEventArgs) Handles AdvList1.RowSelect
        ' Column 0 of the selected row is parsed as the ID passed to LoadTGDaten. Long.Parse
        ' throws if that cell is not a whole number.
        LoadTGDaten(Long.Parse(AdvList1.DataRows.Item(AdvList1.ActiveRowIndex).StringData(0)))
    End Sub


    Private Sub DetView1_ItemValidating(ByVal sender As System.Object, ByVal e As Resco.Controls.DetailView.ValidatingEventArgs) Handles DetView1.ItemValidating
    End Sub
    Private Sub DetView1_ItemClick(ByVal sender As System.Object, ByVal e As Resco.Controls.DetailView.ItemEventArgs) Handles DetView1.ItemClick
        Dim sigLink As ItemLink
        ' Only the item named "Signature" reacts. The pad is cleared first so a dive without a
        ' stored signature shows an empty pad rather than the previous one.
        If e.item.Name = "Signature" Then
            sigLink = CType(e.item, ItemLink)
            Signature.Clear()
            If Not IsNothing(DetView1.Items.Item("Signature").Value) Then
                If DetView1.Items.Item("Signature").Value.ToString <> "" Then
                    ' A non-empty stored value is handed to the pad and drawn before the panel
                    ' becomes visible.
                    Signature.SigData = DetView1.Items.Item("Signature").Value.ToString
                    Signature.DrawSignature()
                End If
            End If
            SigPanel.Visible = True
        End If
    End Sub

    Private Sub Picture1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Picture1.Paint
        ' The profile is drawn only when there is profile data and a nonzero interval. Otherwise
        ' the picture is left blank.
        If Not Profil.Gesamtprofil = "" And Not Profil.Interval = 0 Then
            Profil.Zeichnen(e)
        End If
    End Sub

    Private Sub btnNav1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav1.Click
        ' First, previous, next and last guard against an empty list and the list ends. Each one
        ' refreshes the picture so the profile is repainted for the new row.
        If AdvList1.DataRows.Count > 0 Then
            AdvList1.ActiveRowIndex = 0
            AdvList1.EnsureVisible(0)
            Picture1.Refresh()
        End If
    End Sub

    Private Sub btnNav2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav2.Click
        If AdvList1.DataRows.Count > 0 And AdvList1.ActiveRowIndex > 0 Then
            AdvList1.ActiveRowIndex -= 1
            AdvList1.EnsureVisible(AdvList1.ActiveRowIndex)
            Picture1.Refresh()
        End If
    End Sub

    Private Sub btnNav3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav3.Click
        If AdvList1.DataRows.Count > 0 And AdvList1.ActiveRowIndex < AdvList1.DataRows.Count - 1 Then
            AdvList1.ActiveRowIndex += 1
            AdvList1.EnsureVisible(AdvList1.ActiveRowIndex)
            Picture1.Refresh()
        End If
    End Sub

    Private Sub btnNav4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav4.Click
        If AdvList1.DataRows.Count > 0 Then
            AdvList1.ActiveRowIndex = AdvList1.DataRows.Count - 1
            AdvList1.EnsureVisible(AdvList1.DataRows.Count - 1)
            Picture1.Refresh()
        End If
    End Sub

#End Region

#Region "Statistik"
    Private Sub ShowStats()
        Dim objStats As Statistics

        Cursor.Current = Cursors.WaitCursor
        ' A fresh Statistics object is built on every call. Logbook must be assigned before
        ' GenStatistics, which fills all the values read below.
        objStats = New Statistics

        ' Depth units follow Units.UnitFeet. The rate label appends a localized text to "ft/" or
        ' "m/".
        If Units.UnitFeet = True Then
            Label13.Text = "ft"
            Label14.Text = "ft"
            Label15.Text = "ft/" & lngDLL.LoadText(1509)
        Else
            Label13.Text = "m"
            Label14.Text = "m"
            Label15.Text = "m/" & lngDLL.LoadText(1509)
        End If

        objStats.Logbook = Logbook
        objStats.GenStatistics()

        ' The total dive time is divided by 60 and rounded to one decimal, so 1234 becomes 20.6.
        Stat1.Text = CStr(Math.Round(objStats.DiveTimeAll / 60, 1))
        Stat2.Text = CStr(Math.Round(objStats.DiveTimeAvg, 1))
        Stat3.Text = CStr(objStats.DiveTimeMax)
        ' These four labels are clickable and show dive numbers. Their handlers below jump to the
        ' matching list row.
        StatCmd1.Text = CStr(objStats(Statistics.AtReturn.NR))
        StatCmd2.Text = CStr(objStats.DiveTimeMinAt(Statistics.AtReturn.NR))
        StatCmd3.Text = CStr(objStats.DepthMaxAt(Statistics.AtReturn.NR))
        StatCmd4.Text = CStr(objStats.DepthMinAt(Statistics.AtReturn.NR))

        Stat4.Text = CStr(objStats.DiveTimeMin)
        Stat5.Text = CStr(objStats.DepthMax)
        Stat6.Text = CStr(objStats.DepthMin)
        Stat7.Text = CStr(Math.Round(objStats.DepthAvg, 1))

        ' Each range line pairs a count with its percentage. A count of 3 and 25 percent show as
        ' "3    =    25 %".
        Stats2.Items("Depth1").Text = CStr(objStats.DepthRange1(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.DepthRange1(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth2").Text = CStr(objStats.DepthRange2(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.DepthRange2(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth3").Text = CStr(objStats.DepthRange3(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.DepthRange3(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth4").Text = CStr(objStats.DepthRange4(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.DepthRange4(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth5").Text = CStr(objStats.DepthRange5(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.DepthRange5(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth6").Text = CStr(objStats.DepthRange6(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.DepthRange6(Statistics.RangeReturn.Percent)) & " %"

        Stats2.Items("Water1").Text = CStr(objStats.WaterType(Statistics.WaterReturn.SaltCount)) & "    =    " & CStr(objStats.WaterType(Statistics.WaterReturn.SaltPercent)) & " %"
        Stats2.Items("Water2").Text = CStr(objStats.WaterType(Statistics.WaterReturn.FreshCount)) & "    =    " & CStr(objStats.WaterType(Statistics.WaterReturn.FreshPercent)) & " %"
        Stats2.Items("Water3").Text = CStr(objStats.WaterType(Statistics.WaterReturn.BrakCount)) & "    =    " & CStr(objStats.WaterType(Statistics.WaterReturn.BrakPercent)) & " %"

        Stats2.Items("Entry1").Text = CStr(objStats.EntryType(Statistics.EntryReturn.UferCount)) & "    =    " & CStr(objStats.EntryType(Statistics.EntryReturn.UferPercent)) & " %"
        Stats2.Items("Entry2").Text = CStr(objStats.EntryType(Statistics.EntryReturn.BootCount)) & "    =    " & CStr(objStats.EntryType(Statistics.EntryReturn.BootPercent)) & " %"

        Stats2.Items("Rep").Text = CStr(objStats.Repdive(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.Repdive(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Deco").Text = CStr(objStats.Decodive(Statistics.RangeReturn.Count)) & "    =    " & CStr(objStats.Decodive(Statistics.RangeReturn.Percent)) & " %"


        ' The panel is shown only after every field is filled, and the wait cursor is reset
        ' afterwards.
        PanelStats.BringToFront()
        PanelStats.Visible = True
        Cursor.Current = Cursors.Default
        objStats = Nothing

    End Sub
    Private Sub ButtonStats1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStats1.Click
        ' Shows or hides the detailed statistics and swaps the button caption to match.
        If Stats2.Visible = False Then
            Stats2.Visible = True
            ButtonStats1.Text = lngDLL.LoadText(1507)
        Else
            Stats2.Visible = False
            ButtonStats1.Text = lngDLL.LoadText(1508)
        End If
    End Sub

    Private Sub ButtonStats2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStats2.Click
        PanelStats.Visible = False
    End Sub

    Private Sub StatCmd1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatCmd1.Click
        ' Long.Parse throws if the label text is not a whole number.
        AdvList1GoTo(Long.Parse(StatCmd1.Text))
    End Sub

    Private Sub StatCmd2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatCmd2.Click
        AdvList1GoTo(Long.Parse(StatCmd2.Text))
    End Sub

    Private Sub StatCmd3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatCmd3.Click
        AdvList1GoTo(Long.Parse(StatCmd3.Text))
    End Sub

    Private Sub StatCmd4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatCmd4.Click
        AdvList1GoTo(Long.Parse(StatCmd4.Text))
    End Sub


    ''' <summary>
    ''' Scans rows in order and compares column 2 as text with the number. The first match becomes
    ''' active, is scrolled into view, and closes the statistics panel. With no match the list and
    ''' panel stay as they were.
    ''' </summary>
    Private Sub AdvList1GoTo(ByVal DiveID As Long)
        Dim i As Integer

        For i = 0 To AdvList1.DataRows.Count - 1
            If AdvList1.DataRows(i)(2).ToString = DiveID.ToString Then

                AdvList1.ActiveRowIndex = i
                AdvList1.EnsureVisible(i, True)
                PanelStats.Visible = False
                Exit For
            End If
        Next

    End Sub
#End Region

#Region "Search"
    Private Sub ShowSearch()
        ' The result labels are reset and the second search button disabled on each opening. Each
        ' combo defaults to its first entry only if nothing is selected, so a previous choice is
        ' kept.
        LabelSearch1.Text = lngDLL.LoadText(1031)
        LabelSearch2.Text = ""
        LabelSearch3.Text = ""
        ButtonSearch2.Enabled = False
        If Suchfeld.SelectedIndex = -1 Then Suchfeld.SelectedIndex = 0
        If Suchart.SelectedIndex = -1 Then Suchart.SelectedIndex = 0
        PanelSearch.BringToFront()
        PanelSearch.Visible = True
    End Sub
#End Region

End Class
End Namespace
