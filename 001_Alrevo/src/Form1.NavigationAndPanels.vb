' Event handlers and helpers for the main form's overlay panels: nitrox entry, toolbar, dive list
' and navigation, signature pad, profile drawing, statistics, search, registration, logbook file
' browser and options. Most flows raise a panel with BringToFront, make it visible and hide it
' again from its own buttons. Several pieces of state are shared between handlers: LogDB holds the
' open logbook, AdvList1's active row is the current dive, and Pfad is the browser path. The
' search flow runs in a fixed order: ShowSearch resets the panel, ButtonSearch1 builds and tests a
' query and leaves it in LabelSearch2, and ButtonSearch2 reloads the dive list with that text.
Option Explicit On
Imports System.IO
Imports Microsoft.WindowsCE.Forms
Imports Resco.Controls.OutlookControls
Imports Resco.Controls.CommonControls
Imports Resco.Controls.AdvancedList
Imports Resco.Controls.DetailView

Imports Alrevo

Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region " Neuen Eintrag "


    ''' <summary>
    ''' Fills the two nitrox combo boxes on first use only; the Count checks stop repeated clicks
    ''' from adding duplicate entries. It then sets the depth unit labels and shows the nitrox
    ''' panel.
    ''' </summary>
    Private Sub MenuItem24_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem24.Click
        ' Nitrox
        If txtNitrox1.Items.Count = 0 Then
            ' Counting in integers and dividing by 10 gives exactly six entries, 1.2, 1.3 … 1.7
            ' (12/10 through 17/10), with no drift from repeated decimal addition.
            Dim I As Integer = 12
            While I <= 17
                txtNitrox1.Items.Add(CSng(I / 10))
                I = I + 1
            End While
        End If

        If txtNitrox2.Items.Count = 0 Then
            ' Adds the integers 30 through 40 inclusive, eleven entries.
            Dim N As Integer = 30
            While N <= 40
                txtNitrox2.Items.Add(N)
                N = N + 1
            End While
        End If

        ' Fußmaß
        If Units.UnitFeet Then
            ' Unit suffixes follow the current Units.UnitFeet setting each time the panel opens,
            ' so a change made in Options shows here on the next open.
            Label39.Text = "ft"
            Label40.Text = "ft"
            Label43.Text = "ft"
        Else
            Label39.Text = "m"
            Label40.Text = "m"
            Label43.Text = "m"
        End If

        ' Panel darstellen
        PanelNitrox.BringToFront()
        ' The panel was raised in z-order above the other overlay panels just before, so it
        ' appears on top once visible.
        PanelNitrox.Visible = True
    End Sub

#End Region

#Region " Symbolleiste "

    ''' <summary>
    ''' Dispatches on each button's Tag string rather than its index, so buttons can be reordered
    ''' freely; a tag matching none of the three cases does nothing.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick

        Select Case e.Button.Tag.ToString
            Case "btnSave"
                SaveDiveData(False)
            Case "btnSearch"
                ShowSearch()
            Case "btnStats"
                ShowStats()
        End Select

    End Sub

#End Region

#Region " AdvancedList "

    Private Sub AdvList1_RowSelect(ByVal sender As System.Object, ByVal e As Resco.Controls.AdvancedList.RowEventArgs) Handles AdvList1.RowSelect
        ' Column 0 of the selected row's string data must hold a numeric dive key; Long.Parse
        ' raises an exception for any other text.
        LoadDiveData(Long.Parse(AdvList1.DataRows(AdvList1.ActiveRowIndex).StringData(0)))
    End Sub

#End Region

#Region " DetailView "

    Private Sub DetView1_ItemValidating(ByVal sender As System.Object, ByVal e As Resco.Controls.DetailView.ValidatingEventArgs) Handles DetView1.ItemValidating

    End Sub

    ''' <summary>
    ''' Only the "Signature" item reacts. The pad is cleared first, so a dive with no stored
    ''' signature opens blank rather than showing the previous dive's drawing.
    ''' </summary>
    Private Sub DetView1_ItemClick(ByVal sender As System.Object, ByVal e As Resco.Controls.DetailView.ItemEventArgs) Handles DetView1.ItemClick

        If e.item.Name = "Signature" Then
            Dim ilink As ItemLink = CType(e.item, ItemLink)
            Signature.Clear()
            ' Nothing is checked before ToString is called, and an empty string skips SigData and
            ' DrawSignature, so only a non-empty stored value is redrawn.
            If Not IsNothing(DetView1.Items("Signature").Value) Then
                If DetView1.Items("Signature").Value.ToString <> "" Then
                    Signature.SigData = DetView1.Items("Signature").Value.ToString
                    Signature.DrawSignature()
                End If
            End If
            ' SigOK_Click later writes the edited data back into this same item.
            SigPanel.Visible = True
        End If

    End Sub

#End Region

#Region " Profil "

    Private Sub Picture1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Picture1.Paint

        ' Drawing happens only when a profile string exists and Interval is non-zero; otherwise
        ' the picture stays blank. VB's And evaluates both sides.
        If Not Profil.Gesamtprofil = "" And Not Profil.Interval = 0 Then
            Profil.Zeichnen(e)
        End If

    End Sub

#End Region

#Region " Navigierung "

    ''' <summary>
    ''' The four navigation buttons go to first, previous, next and last. Each checks the row count,
    ''' moves ActiveRowIndex, scrolls the row into view and refreshes Picture1 so the profile
    ''' repaints.
    ''' </summary>
    Private Sub btnNav1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav1.Click

        If AdvList1.DataRows.Count > 0 Then
            AdvList1.ActiveRowIndex = 0
            AdvList1.EnsureVisible(0)
            Picture1.Refresh()
        End If

    End Sub

    Private Sub btnNav2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav2.Click

        ' Previous stops at row 0; both conditions are evaluated because And does not
        ' short-circuit.
        If AdvList1.DataRows.Count > 0 And AdvList1.ActiveRowIndex > 0 Then
            AdvList1.ActiveRowIndex = AdvList1.ActiveRowIndex - 1
            AdvList1.EnsureVisible(AdvList1.ActiveRowIndex)
            Picture1.Refresh()
        End If

    End Sub

    Private Sub btnNav3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav3.Click

        ' Next stops at the last index. With 5 rows the last index is 4, and 4 < 5 - 1 is false,
        ' so nothing moves.
        If AdvList1.DataRows.Count > 0 And AdvList1.ActiveRowIndex < AdvList1.DataRows.Count - 1 Then
            AdvList1.ActiveRowIndex = AdvList1.ActiveRowIndex + 1
            AdvList1.EnsureVisible(AdvList1.ActiveRowIndex)
            Picture1.Refresh()
        End If

    End Sub

    Private Sub btnNav4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNav4.Click

        If AdvList1.DataRows.Count > 0 Then
            ' The last row's index is Count - 1.
            AdvList1.ActiveRowIndex = AdvList1.DataRows.Count - 1
            AdvList1.EnsureVisible(AdvList1.DataRows.Count - 1)
            Picture1.Refresh()
        End If

    End Sub

#End Region

#Region " Statistiken "


    ''' <summary>
    ''' Builds a fresh Statistics over the open logbook, fills the statistics panel labels and shows
    ''' the panel under a wait cursor.
    ''' </summary>
    Private Sub ShowStats()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim Stats As Statistics = New Statistics

        If Units.UnitFeet Then
            Label13.Text = "ft"
            Label14.Text = "ft"
            Label15.Text = "ft/" & lngDLL.LoadText(1509)
        Else
            Label13.Text = "m"
            Label14.Text = "m"
            Label15.Text = "m/" & lngDLL.LoadText(1509)
        End If
        ' Logbook is assigned before GenStatistics runs, and every value below is read only after
        ' that call.
        Stats.Logbook = LogDB
        Stats.GenStatistics()

        ' The total is divided by 60 and rounded to one decimal, e.g. 1234 / 60 = 20.566… shown as
        ' "20.6".
        Stat1.Text = CStr(Math.Round(Stats.DiveTimeAll / 60, 1))
        Stat2.Text = CStr(Math.Round(CDbl(Stats.DiveTimeAvg), 1))
        Stat3.Text = CStr(Stats.DiveTimeMax)
        ' These four buttons show the value returned for NR. Their click handlers parse that text
        ' as a Long and pass it to AdvList1GoTo, so it must stay numeric.
        StatCmd1.Text = CStr(Stats.DiveTimeMaxAt(Statistics.AtReturn.NR))
        StatCmd2.Text = CStr(Stats.DiveTimeMinAt(Statistics.AtReturn.NR))
        StatCmd3.Text = CStr(Stats.DepthMaxAt(Statistics.AtReturn.NR))
        StatCmd4.Text = CStr(Stats.DepthMinAt(Statistics.AtReturn.NR))
        Stat4.Text = CStr(Stats.DiveTimeMin)
        Stat5.Text = CStr(Stats.DepthMax)
        Stat6.Text = CStr(Stats.DepthMin)
        Stat7.Text = CStr(Math.Round(CDbl(Stats.DepthAvg), 1))

        ' Each range line has the form "count    =    percent %", e.g. a count of 12 and a percent
        ' of 40 give "12    =    40 %".
        Stats2.Items("Depth1").Text = CStr(Stats.DepthRange1(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.DepthRange1(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth2").Text = CStr(Stats.DepthRange2(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.DepthRange2(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth3").Text = CStr(Stats.DepthRange3(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.DepthRange3(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth4").Text = CStr(Stats.DepthRange4(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.DepthRange4(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth5").Text = CStr(Stats.DepthRange5(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.DepthRange5(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Depth6").Text = CStr(Stats.DepthRange6(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.DepthRange6(Statistics.RangeReturn.Percent)) & " %"

        Stats2.Items("Water1").Text = CStr(Stats.WaterType(Statistics.WaterReturn.SaltCount)) & "    =    " & CStr(Stats.WaterType(Statistics.WaterReturn.SaltPercent)) & " %"
        Stats2.Items("Water2").Text = CStr(Stats.WaterType(Statistics.WaterReturn.FreshCount)) & "    =    " & CStr(Stats.WaterType(Statistics.WaterReturn.FreshPercent)) & " %"
        Stats2.Items("Water3").Text = CStr(Stats.WaterType(Statistics.WaterReturn.BrakCount)) & "    =    " & CStr(Stats.WaterType(Statistics.WaterReturn.BrakPercent)) & " %"

        Stats2.Items("Entry1").Text = CStr(Stats.EntryType(Statistics.EntryReturn.UferCount)) & "    =    " & CStr(Stats.EntryType(Statistics.EntryReturn.UferPercent)) & " %"
        Stats2.Items("Entry2").Text = CStr(Stats.EntryType(Statistics.EntryReturn.BootCount)) & "    =    " & CStr(Stats.EntryType(Statistics.EntryReturn.BootPercent)) & " %"

        Stats2.Items("Rep").Text = CStr(Stats.Repdive(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.Repdive(Statistics.RangeReturn.Percent)) & " %"
        Stats2.Items("Deco").Text = CStr(Stats.Decodive(Statistics.RangeReturn.Count)) & "    =    " & CStr(Stats.Decodive(Statistics.RangeReturn.Percent)) & " %"

        ' Panel Statistics:
        PanelStats.BringToFront()
        ' The wait cursor is reset only after the panel is shown, and the Statistics reference is
        ' dropped since every value has been copied into labels.
        PanelStats.Visible = True
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Stats = Nothing
    End Sub

    ''' <summary>
    ''' Toggles the detailed list Stats2 and swaps the button caption between two localized texts,
    ''' so the caption reflects the current state.
    ''' </summary>
    Private Sub ButtonStats1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStats1.Click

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

        ' The text was set by ShowStats; parsing it as a Long lets the list jump to that dive.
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
    ''' Linear search for the first row whose column 2 text equals the ID. The comparison is on
    ''' strings, so a cell holding "007" would not match 7. With no match, neither the selection nor
    ''' the statistics panel changes.
    ''' </summary>
    Private Sub AdvList1GoTo(ByVal DiveID As Long)

        ' Set the focus on list item in advancedlist
        For I As Integer = 0 To AdvList1.DataRows.Count - 1
            If AdvList1.DataRows(I)(2).ToString = DiveID.ToString Then
                AdvList1.ActiveRowIndex = I
                AdvList1.EnsureVisible(I, True)
                PanelStats.Visible = False
                Exit For
            End If
        Next

    End Sub

#End Region

#Region " Suchen "

    Private Sub ShowSearch()

        ' Resets the result labels and disables ButtonSearch2, which becomes enabled only after a
        ' search returns rows.
        LabelSearch1.Text = lngDLL.LoadText(1031)
        LabelSearch2.Text = ""
        LabelSearch3.Text = ""
        ButtonSearch2.Enabled = False

        ' Defaults both combos to their first entry so ButtonSearch1 never starts with index -1.
        If Suchfeld.SelectedIndex = -1 Then Suchfeld.SelectedIndex = 0
        If Suchart.SelectedIndex = -1 Then Suchart.SelectedIndex = 0

        ' Panel SEARCH darstellen:
        PanelSearch.BringToFront()
        PanelSearch.Visible = True
    End Sub

    ''' <summary>
    ''' Maps the chosen field to a column name and the chosen search type to an SQL condition, runs
    ''' the query against LogDB and reports the hit count.
    ''' </summary>
    Private Sub ButtonSearch1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSearch1.Click
        Dim suchstr As String = Suchstring.Text

        ' Suchfeld
        Select Case Suchfeld.SelectedIndex
            Case 0
                LabelSearch3.Text = "Country"
            Case 1
                LabelSearch3.Text = "City"
            Case 2
                LabelSearch3.Text = "Place"
            Case 3
                LabelSearch3.Text = "Buddy"
            Case 4
                LabelSearch3.Text = "Comments"
            Case 5
                LabelSearch3.Text = "Divetime"
            Case 6
                LabelSearch3.Text = "Depth"
        End Select

        ' Suchart Unicode
        Dim M As String = "'"
        ' Types 0–2 are contains, starts-with and ends-with LIKE; 3 and 4 are equal and not equal;
        ' 5–7 negate 0–2; 8–11 are >, >=, < and <=. Field 1, type 1 and the text "Ber" give
        ' "SELECT * from Logbook WHERE City LIKE 'Ber%' ORDER BY Number" when SQLExpr returns
        ' "Ber" unchanged.
        Dim X As String = "SELECT * from Logbook WHERE " & LabelSearch3.Text & " "
        If Suchart.SelectedIndex = 0 Then
            X = X & "LIKE " & M & "%" & Main.SQLExpr(suchstr) & "%" & M
        ElseIf Suchart.SelectedIndex = 1 Then
            X = X & "LIKE " & M & Main.SQLExpr(suchstr) & "%" & M
        ElseIf Suchart.SelectedIndex = 2 Then
            X = X & "LIKE " & M & "%" & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 3 Then
            X = X & "= " & M & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 4 Then
            X = X & "<> " & M & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 5 Then
            X = X & "NOT LIKE " & M & "%" & Main.SQLExpr(suchstr) & "%" & M
        ElseIf Suchart.SelectedIndex = 6 Then
            X = X & "NOT LIKE " & M & Main.SQLExpr(suchstr) & "%" & M
        ElseIf Suchart.SelectedIndex = 7 Then
            X = X & "NOT LIKE " & M & "%" & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 8 Then
            X = X & "> " & M & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 9 Then
            X = X & ">= " & M & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 10 Then
            X = X & "< " & M & Main.SQLExpr(suchstr) & M
        ElseIf Suchart.SelectedIndex = 11 Then
            X = X & "<= " & M & Main.SQLExpr(suchstr) & M
        End If
        X = X & " ORDER BY Number"

        ' The query is run once here only to count hits for the label; the dive list itself is not
        ' reloaded until ButtonSearch2.
        LogDB.LoadData(X, "Logbook")
        LabelSearch1.Text = lngDLL.LoadText(1031) & " - " & LogDB.DBTable.Rows.Count & " " & lngDLL.LoadText(1417)
        ' LabelSearch2 carries the query text over to ButtonSearch2_Click. It is cleared on zero
        ' hits so an empty result cannot be loaded.
        If LogDB.DBTable.Rows.Count > 0 Then
            ButtonSearch2.Enabled = True
            LabelSearch2.Text = X
        Else
            ButtonSearch2.Enabled = False
            LabelSearch2.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Disables the soft input panel, reloads the dive list with the stored query, closes both
    ''' overlays, enables MenuItem6 and shows Tab1.
    ''' </summary>
    Private Sub ButtonSearch2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSearch2.Click

        InputPanel1.Enabled = False
        LoadDiveList(LabelSearch2.Text, -1)
        PanelStats.Visible = False
        PanelSearch.Visible = False
        MenuItem6.Enabled = True
        Tab1.Show()

    End Sub

    Private Sub ButtonSearch3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSearch3.Click

        PanelSearch.Visible = False

    End Sub

    ''' <summary>
    ''' Keeps LabelSearch3 showing the column name that matches the selected field index.
    ''' </summary>
    Private Sub Suchfeld_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Suchfeld.SelectedIndexChanged
        ' Suchfeld
        Select Case Suchfeld.SelectedIndex
            Case 0
                LabelSearch3.Text = "Country"
            Case 1
                LabelSearch3.Text = "City"
            Case 2
                LabelSearch3.Text = "Place"
            Case 3
                LabelSearch3.Text = "Buddy"
            Case 4
                LabelSearch3.Text = "Comments"
            Case 5
                LabelSearch3.Text = "Divetime"
            Case 6
                LabelSearch3.Text = "Depth"
        End Select
    End Sub

    Private Sub Suchstring_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Suchstring.GotFocus
        ' Turns on the soft input panel whenever the search text box takes focus.
        InputPanel1.Enabled = True
    End Sub

#End Region

#Region " Info "

    ''' <summary>
    ''' Trims spaces, but not other whitespace, from both fields and validates them through
    ''' CheckCode. Only a Full status stores the name and key in Reg, locks the fields and hides the
    ''' button.
    ''' </summary>
    Private Sub ButtonInfo1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInfo1.Click

        TextInfo1.Text = TextInfo1.Text.Trim(" "c)
        TextInfo2.Text = TextInfo2.Text.Trim(" "c)
        CheckCode.RegName = TextInfo1.Text
        CheckCode.RegKey = TextInfo2.Text
        CheckCode.CheckCode()
        If CheckCode.Status = RegCode.SoftState.Full Then
            Reg.RegName = TextInfo1.Text
            Reg.RegCode = TextInfo2.Text
            TextInfo1.Enabled = False
            TextInfo2.Enabled = False
            ButtonInfo1.Visible = False
            MsgBox(lngDLL.LoadText(1605), MsgBoxStyle.Information, lngDLL.ProgTitle)
        Else
            MsgBox(lngDLL.LoadText(1606), MsgBoxStyle.Exclamation, lngDLL.ProgTitle)
        End If

    End Sub

    Private Sub ButtonInfo2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInfo2.Click

        PanelInfo.Visible = False

    End Sub

    ''' <summary>
    ''' The two text boxes use their localized texts as gray placeholders. GotFocus removes a
    ''' placeholder and restores the normal text color; LostFocus puts it back when the box is left
    ''' empty.
    ''' </summary>
    Private Sub TextInfo1_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextInfo1.GotFocus

        If TextInfo1.Text = lngDLL.LoadText(1603) Then
            TextInfo1.Text = ""
            TextInfo1.ForeColor = System.Drawing.SystemColors.WindowText
        End If

    End Sub

    Private Sub TextInfo2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextInfo2.GotFocus

        If TextInfo2.Text = lngDLL.LoadText(1604) Then
            TextInfo2.Text = ""
            TextInfo2.ForeColor = System.Drawing.SystemColors.WindowText
        End If

    End Sub

    Private Sub TextInfo1_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextInfo1.LostFocus

        If TextInfo1.Text = "" Then
            TextInfo1.ForeColor = Drawing.Color.DarkGray
            TextInfo1.Text = lngDLL.LoadText(1603)
        End If

    End Sub

    Private Sub TextInfo2_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextInfo2.LostFocus

        If TextInfo2.Text = "" Then
            TextInfo2.ForeColor = Drawing.Color.DarkGray
            TextInfo2.Text = lngDLL.LoadText(1604)
        End If

    End Sub

#End Region

#Region " Open "


    Private Sub ButtonOpen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOpen1.Click

        ' Cancelling clears only the displayed path; Pfad keeps its value for the next browse.
        PfadTxt.Text = ""
        PanelOpen.Visible = False

    End Sub


    ''' <summary>
    ''' Lists the contents of DPath: a ".." entry when DPath is non-empty, then subdirectories, then
    ''' *.sql files. Column 3 of each item holds a type tag, U, D or F, that
    ''' ListViewOpen_SelectedIndexChanged dispatches on.
    ''' </summary>
    Private Sub ShowAllDirs(ByVal DPath As String)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim FileDate As Date, FileSize As Long
        Dim DirFile As String
        ListViewOpen.Items.Clear()
        Dim LitUp As ListViewItem
        If DPath <> "" Then
            LitUp = New ListViewItem("..")
            LitUp.ImageIndex = 1
            LitUp.SubItems.Add("")
            LitUp.SubItems.Add("")
            LitUp.SubItems.Add("U")
            ListViewOpen.Items.Add(LitUp)
        End If
        For Each DirFile In System.IO.Directory.GetDirectories(DPath)
            ' The display name is the text after the last backslash, e.g. "\Logs\Sea" shows "Sea".
            ' With no backslash InStrRev returns 0 and the whole string is kept.
            Dim Lit As New ListViewItem(Mid$(DirFile, InStrRev(DirFile, "\", -1, CompareMethod.Binary) + 1))
            Lit.ImageIndex = 0
            Lit.SubItems.Add("")
            Lit.SubItems.Add("")
            Lit.SubItems.Add("D")
            ListViewOpen.Items.Add(Lit)
        Next DirFile
        For Each DirFile In System.IO.Directory.GetFiles(DPath, "*.sql")
            Dim Lit As New ListViewItem(Mid$(DirFile, InStrRev(DirFile, "\", -1, CompareMethod.Binary) + 1))
            Lit.ImageIndex = 2
            FileDate = System.IO.File.GetLastWriteTime(DirFile)
            ' The size is read by opening the file; if that fails the size becomes 0 and the
            ' column shows "---".
            Try
                Dim oStr As Stream = System.IO.File.OpenRead(DirFile)
                FileSize = oStr.Length
                oStr.Close()
            Catch
                FileSize = 0
            End Try
            If FileSize > 0 Then
                ' Bytes are converted to megabytes with two decimals, e.g. 1572864 / 1024 / 1024 =
                ' 1.5, shown as "1.5 MB".
                Lit.SubItems.Add(CStr(Math.Round(FileSize / 1024 / 1024, 2)) & " MB")
            Else
                Lit.SubItems.Add("---")
            End If
            Lit.SubItems.Add(FormatDateTime(FileDate, DateFormat.ShortDate))
            Lit.SubItems.Add("F")
            ListViewOpen.Items.Add(Lit)
        Next DirFile
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Acts on the first selected item according to its type tag. Directory paths in Pfad always
    ''' end with a backslash, and the up and directory branches keep it that way.
    ''' </summary>
    Private Sub ListViewOpen_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewOpen.SelectedIndexChanged


        If Me.ListViewOpen.SelectedIndices.Count > 0 Then
            Me.ListViewOpen.Items(Me.ListViewOpen.SelectedIndices(0)).Selected = True
            Me.ListViewOpen.Refresh()
            If Me.ListViewOpen.Items(Me.ListViewOpen.SelectedIndices(0)).SubItems(3).Text = "U" Then
                ' Because Pfad ends in "\", the split ends with an empty element, so UBound - 1 is
                ' the current directory and is dropped. "\A\B\" splits to "", "A", "B", ""; only
                ' "A" passes, giving "\A\". From "\A\" the result is "\".
                Dim RUp() As String = Split(Pfad, "\", -1, CompareMethod.Binary)
                Pfad = ""
                Dim i As Integer
                For i = 0 To UBound(RUp)
                    If RUp(i) <> "" And i < UBound(RUp) - 1 Then
                        Pfad = Pfad & "\" & RUp(i)
                    End If
                Next i
                Pfad = Pfad & "\"
                PfadTxt.Text = Pfad
                ShowAllDirs(Pfad)
            ElseIf Me.ListViewOpen.Items(Me.ListViewOpen.SelectedIndices(0)).SubItems(3).Text = "D" Then
                ' Descending appends the folder name and a trailing backslash.
                Pfad = Pfad & Me.ListViewOpen.Items(Me.ListViewOpen.SelectedIndices(0)).Text & "\"
                PfadTxt.Text = Pfad
                ShowAllDirs(Pfad)
            ElseIf Me.ListViewOpen.Items(Me.ListViewOpen.SelectedIndices(0)).SubItems(3).Text = "F" Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                ' After this Pfad holds the file path rather than a directory.
                Pfad = Pfad & ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).Text
                PfadTxt.Text = Pfad
                PanelOpen.Visible = False
                If Pfad <> "" Then
                    LogFile = Pfad
                    ' The list is cleared and any open logbook closed before the new file is
                    ' assigned, so rows from the old logbook are not shown against the new one.
                    AdvList1.DataRows.Clear()
                    If LogDB.IsOpen Then LogDB.CloseDB()
                    LogDB.DBFile = LogFile
                    ClearFields()
                    ' On success the file is remembered in Reg and the menu and toolbar buttons
                    ' are enabled before the list loads; on failure they are disabled and the
                    ' stored path is cleared.
                    If LogDB.OpenDB Then
                        Reg.LogFile = LogFile
                        MenuItem3.Enabled = True
                        ToolBarButton1.Enabled = True
                        ToolBarButton2.Enabled = True
                        ToolBarButton3.Enabled = True
                        DemoMsg = False
                        LoadDiveList("", -1)
                        AutoComplete()
                    Else
                        Reg.LogFile = ""
                        MenuItem3.Enabled = False
                        ToolBarButton1.Enabled = False
                        ToolBarButton2.Enabled = False
                        ToolBarButton3.Enabled = False
                    End If
                End If
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        End If

    End Sub

#End Region

#Region " Options "


    ''' <summary>
    ''' Copies the option combos into Reg. The single ComboOptions2 index goes to all five unit
    ''' settings, so every unit switches together.
    ''' </summary>
    Private Sub ButtonOptions1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOptions1.Click

        Reg.RapiEnabled = ComboOptions1.SelectedIndex
        Reg.UnitCuft = ComboOptions2.SelectedIndex
        Reg.UnitFahrenh = ComboOptions2.SelectedIndex
        Reg.UnitFeet = ComboOptions2.SelectedIndex
        Reg.UnitLbs = ComboOptions2.SelectedIndex
        Reg.UnitPsi = ComboOptions2.SelectedIndex
        If chkOptions1.Checked = True Then Reg.ShowNav = "1" Else Reg.ShowNav = "0"
        If chkOptions2.Checked = True Then Reg.ShowNavSIP = "1" Else Reg.ShowNavSIP = "0"

        ' Units are refreshed before the list reloads so the new units apply. Any exception from
        ' the reload is discarded, so the layout still updates and the panel still closes.
        Units.RefreshSettings()
        Try
            LoadDiveList("", -1)
        Catch ex As Exception
        End Try


        ' The tab control fills the client area, or the visible desktop while the input panel is
        ' on, less the navigation bar's height when that bar is shown. PanelNav sits directly
        ' below it; e.g. height 268 with a 24-pixel bar gives a tab height of 244 and PanelNav.Top
        ' 244.
        If Not InputPanel1.Enabled Then
            If Reg.ShowNav = "0" Then
                TabControl1.Height = Me.ClientSize.Height
                PanelNav.Top = TabControl1.Height
            Else
                TabControl1.Height = Me.ClientSize.Height - PanelNav.Height
                PanelNav.Top = TabControl1.Height
            End If
        Else
            If Reg.ShowNavSIP = "0" Then
                TabControl1.Height = InputPanel1.VisibleDesktop.Height - 0
                PanelNav.Top = TabControl1.Height
            Else
                TabControl1.Height = InputPanel1.VisibleDesktop.Height - PanelNav.Height
                PanelNav.Top = TabControl1.Height
            End If
        End If

        PanelOptions.Visible = False
    End Sub

    ''' <summary>
    ''' Closing without writing to Reg discards any changes made in the option controls.
    ''' </summary>
    Private Sub ButtonOptions2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOptions2.Click
        ' Cancel

        PanelOptions.Visible = False

    End Sub

#End Region

#Region " Signature "

    Private Sub SigCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigCancel.Click

        ' Closes the pad without storing, so the Signature item keeps its previous value.
        SigPanel.Visible = False

    End Sub

    Private Sub SigNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigNew.Click

        Signature.Clear()

    End Sub

    Private Sub SigOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigOK.Click

        ' The pad's drawing is stored into SigData first, then copied into the Signature item,
        ' which DetView1_ItemClick reloads next time.
        Signature.StoreSigData()
        DetView1.Items("Signature").Value = Signature.SigData
        SigPanel.Visible = False

    End Sub

#End Region

End Class
End Namespace
