' Event handlers for the overlay panels of the main form: a logbook search, a registration check,
' a file browser for .sdf logbooks, options, a signature pad, a unit converter and a nitrox
' calculator. Each panel is shown or hidden through its Visible property, and its buttons close it
' again. The search writes its last query into LabelSearch2 so that ButtonSearch2 can replay it
' into the list through TGListe. The file browser keeps the current folder in the form-level Pfad
' and relies on a type code in each list row. The converter handlers all read the table chosen in
' cmbUnits1 through the shared UnitCalc reader, so Einheiten must fill that combo first.
Imports System.IO
Imports Resco.Controls.AdvancedList
Imports Resco.Controls.DetailView

Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a query from two combos. The column name is the text of LabelSearch3, set from
    ''' Suchfeld. Suchart picks the operator and wildcard position: 0 contains, 1 starts with, 2
    ''' ends with, 3 equals, 4 not equal, 5 to 7 are the negated LIKE forms, and 8 to 11 are
    ''' comparisons. For example, if SQLExpr leaves "Ber" unchanged, Suchfeld 1 with Suchart 1 gives
    ''' SELECT * from Logbook WHERE City LIKE 'Ber%' ORDER BY Number.
    ''' </summary>
    Private Sub ButtonSearch1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSearch1.Click
        Dim Search, SQL As String
        Dim Klammer As String
        Search = Suchstring.Text
        ' Anzuzeigendes Label rechts vom Suchstring ändern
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
        ' SQL-Abfrage zusammenstellen
        Klammer = "'"
        ' Klammer zum begrenzen des Suchstrings
        SQL = "SELECT * from Logbook WHERE " & LabelSearch3.Text & " "
        ' Auswahl der Suchart

        If Suchart.SelectedIndex = 0 Then
            ' The search text always passes through SQLExpr before being placed between single
            ' quotes. The comparison cases 8 to 11 quote the value as well.
            SQL = SQL & "LIKE " & Klammer & "%" & SQLExpr(Search) & "%" & Klammer
        ElseIf Suchart.SelectedIndex = 1 Then
            SQL = SQL & "LIKE " & Klammer & "" & SQLExpr(Search) & "%" & Klammer
        ElseIf Suchart.SelectedIndex = 2 Then
            SQL = SQL & "LIKE " & Klammer & "%" & SQLExpr(Search) & Klammer
        ElseIf Suchart.SelectedIndex = 3 Then
            SQL = SQL & "= " & Klammer & "" & SQLExpr(Search) & "" & Klammer
        ElseIf Suchart.SelectedIndex = 4 Then
            SQL = SQL & "<> " & Klammer & "" & SQLExpr(Search) & "" & Klammer
        ElseIf Suchart.SelectedIndex = 5 Then
            SQL = SQL & "NOT LIKE " & Klammer & "%" & SQLExpr(Search) & "%" & Klammer
        ElseIf Suchart.SelectedIndex = 6 Then
            SQL = SQL & "NOT LIKE " & Klammer & "" & SQLExpr(Search) & "%" & Klammer
        ElseIf Suchart.SelectedIndex = 7 Then
            SQL = SQL & "NOT LIKE " & Klammer & "%" & SQLExpr(Search) & Klammer
        ElseIf Suchart.SelectedIndex = 8 Then
            SQL = SQL & "> " & Klammer & "" & SQLExpr(Search) & "" & Klammer
        ElseIf Suchart.SelectedIndex = 9 Then
            SQL = SQL & ">= " & Klammer & "" & SQLExpr(Search) & "" & Klammer
        ElseIf Suchart.SelectedIndex = 10 Then
            SQL = SQL & "< " & Klammer & "" & SQLExpr(Search) & "" & Klammer
        ElseIf Suchart.SelectedIndex = 11 Then
            SQL = SQL & "<= " & Klammer & "" & SQLExpr(Search) & "" & Klammer
        End If
        SQL = SQL & " ORDER BY Number"
        ' Suchen
        Logbook.LoadData(SQL)
        ' Status line built from language texts 1031 and 1417 around the number of matching
        ' records.
        LabelSearch1.Text = lngDLL.LoadText(1031) & " - " & Logbook.RecordCount & " " & lngDLL.LoadText(1417)
        ' Only a search with matches stores its SQL in LabelSearch2 and enables ButtonSearch2.
        ' ButtonSearch2 reads the query back from that label, so clearing the label on zero
        ' matches stops an empty result from being replayed.
        If Logbook.RecordCount > 0 Then
            ButtonSearch2.Enabled = True
            LabelSearch2.Text = SQL
        Else
            ButtonSearch2.Enabled = False
            LabelSearch2.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Shows the stored query in the main list, passing -1 as TGListe's second argument like the
    ''' full reloads in this file. It turns the input panel off, hides the stats and search panels,
    ''' enables MenuItem6 and brings Tab1 forward.
    ''' </summary>
    Private Sub ButtonSearch2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSearch2.Click
        InputPanel1.Enabled = False
        TGListe(LabelSearch2.Text, -1) ' letzte Suche in der Liste anzeigen
        PanelStats.Visible = False
        PanelSearch.Visible = False
        MenuItem6.Enabled = True
        Tab1.Show()
    End Sub

    Private Sub ButtonSearch3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSearch3.Click
        PanelSearch.Visible = False
    End Sub

    ''' <summary>
    ''' Must stay in step with the mapping in ButtonSearch1_Click, because the label text goes
    ''' straight into the SQL as a column name.
    ''' </summary>
    Private Sub Suchfeld_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Suchfeld.SelectedIndexChanged
        ' Anzuzeigendes Katalogfeld ändern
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

    ''' <summary>
    ''' Turns the soft input panel on for typing. ButtonSearch2 turns it off again when it leaves
    ''' the search.
    ''' </summary>
    Private Sub Suchstring_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Suchstring.GotFocus
        InputPanel1.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies name and code into CheckCode and runs its check. Only a Full status stores both
    ''' values in Reg, locks the two text boxes and hides this button. Any other status shows
    ''' message 1606 and stores nothing.
    ''' </summary>
    Private Sub ButtonInfo1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInfo1.Click
        ' Prüfen ob Code OK ist, dann als full speichern
        CheckCode.RegName = TextInfo1.Text
        CheckCode.RegCode = TextInfo2.Text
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

    Private Sub TextInfo1_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextInfo1.GotFocus
        ' Clears the prompt text (language text 1603) on focus so the user does not type behind
        ' it. An entry that happens to equal the prompt is cleared too.
        If TextInfo1.Text = lngDLL.LoadText(1603) Then TextInfo1.Text = ""
    End Sub

    Private Sub TextInfo2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextInfo2.GotFocus
        ' Same prompt clearing for the code field, using language text 1604.
        If TextInfo2.Text = lngDLL.LoadText(1604) Then TextInfo2.Text = ""
    End Sub

    Private Sub ButtonOpen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOpen1.Click
        ' Cancel in the file browser only clears the path display and hides the panel. Pfad itself
        ' keeps its value.
        PfadTxt.Text = ""
        PanelOpen.Visible = False
    End Sub

    ''' <summary>
    ''' Refills ListViewOpen for DPath: an optional ".." row, then the subfolders, then the .sdf
    ''' files. Column 3 of each row holds the type code U, D or F. ListViewOpen_SelectedIndexChanged
    ''' reads that code to choose its action, so the codes and the column position must not change.
    ''' The image indices are 1, 0 and 2.
    ''' </summary>
    Private Sub ShowAllDirs(ByVal DPath As String)
        Dim sFiles() As String
        Dim sFile As String
        Dim oItem As ListViewItem
        Dim fFile As FileStream
        Dim nLength As Long
        Dim dCreate As DateTime

        Cursor.Current = Cursors.WaitCursor
        ListViewOpen.Items.Clear()
        ' The "up" row is only added when a path is given.
        If Not DPath = "" Then
            oItem = New ListViewItem("..") ' Pfeil nach oben
            oItem.ImageIndex = 1
            oItem.SubItems.Add("") ' + size
            oItem.SubItems.Add("") ' + date
            oItem.SubItems.Add("U") 'type
            ListViewOpen.Items.Add(oItem)
        End If

        ' Verzeichnisse ermitteln
        sFiles = Directory.GetDirectories(DPath)
        For Each sFile In sFiles
            ' Shows only the part after the last backslash, so "\Storage\Logs" is listed as
            ' "Logs".
            oItem = New ListViewItem(Mid(sFile, InStrRev(sFile, "\") + 1)) 'Foldername
            oItem.ImageIndex = 0
            oItem.SubItems.Add("") ' + size
            oItem.SubItems.Add("") ' + date
            oItem.SubItems.Add("D") 'type
            ListViewOpen.Items.Add(oItem)
        Next

        ' Dateien danach auch gleich listen
        sFiles = Directory.GetFiles(DPath, "*.sdf")
        For Each sFile In sFiles
            oItem = New ListViewItem(Mid(sFile, InStrRev(sFile, "\") + 1)) 'Filename
            oItem.ImageIndex = 2
            dCreate = File.GetLastWriteTime(sFile) ' date of last write
            ' The size is read by opening the file. If opening fails the size counts as 0, so a
            ' locked file and an empty file both show "---".
            Try
                fFile = File.OpenRead(sFile) 'file size
                nLength = fFile.Length
                fFile.Close()
            Catch
                nLength = 0
            End Try
            If nLength > 0 Then
                ' Bytes divided by 1024 twice and rounded to two places: 1,572,864 bytes gives 1.5
                ' MB.
                oItem.SubItems.Add(Math.Round(nLength / 1024 / 1024, 2) & " MB") ' file size
            Else
                oItem.SubItems.Add("---") ' file size
            End If
            oItem.SubItems.Add(FormatDateTime(dCreate, DateFormat.ShortDate)) ' last write
            oItem.SubItems.Add("F") ' type
            ListViewOpen.Items.Add(oItem)
        Next
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Column 3 of the chosen row decides the action: U goes up one folder, D enters a folder, F
    ''' opens the logbook. Folder paths in Pfad end with a backslash so that names can be appended
    ''' directly.
    ''' </summary>
    Private Sub ListViewOpen_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewOpen.SelectedIndexChanged
        Dim Parts() As String
        Dim Counter As Integer
        If ListViewOpen.SelectedIndices.Count > 0 Then
            ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).Selected = True
            ListViewOpen.Refresh()
            If ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).SubItems(3).Text = "U" Then
                ' Pfad eins höher
                Parts = Split(Pfad, "\")
                Pfad = ""
                For Counter = 0 To UBound(Parts)
                    If Not Parts(Counter) = "" And Counter < UBound(Parts) - 1 Then
                        Pfad = Pfad & "\" & Parts(Counter)
                    End If
                Next
                Pfad = Pfad & "\"
                PfadTxt.Text = Pfad
                ShowAllDirs(Pfad)
            ElseIf ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).SubItems(3).Text = "D" Then
                ' Appends the folder name plus a trailing backslash, which keeps the form the
                ' go-up logic expects.
                Pfad = Pfad & ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).Text & "\"
                PfadTxt.Text = Pfad
                ShowAllDirs(Pfad)
            ElseIf ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).SubItems(3).Text = "F" Then
                Cursor.Current = Cursors.WaitCursor
                ' Pfad now holds the full file path without a trailing backslash, so it names a
                ' file rather than a folder.
                Pfad = Pfad & ListViewOpen.Items(ListViewOpen.SelectedIndices(0)).Text
                PfadTxt.Text = Pfad
                PanelOpen.Visible = False
                If Pfad <> "" Then
                    LogFile = Pfad
                    AdvList1.DataRows.Clear()
                    ' Eventuell offene DB schließen
                    Logbook.CloseDB()
                    Logbook.LogFile = LogFile
                    Reg.LogFile = LogFile
                    Logbook.CloseDB()
                    FelderLeeren()
                    ' Only a successful open enables the menu and toolbar buttons, runs
                    ' IsAlrevoDB, loads all entries ordered by Number and builds the autocomplete
                    ' data. A failed open disables those controls.
                    If Logbook.OpenDB() = True Then
                        MenuItem3.Enabled = True
                        ToolBarButton1.Enabled = True
                        ToolBarButton2.Enabled = True
                        ToolBarButton3.Enabled = True
                        IsAlrevoDB()
                        TGListe("SELECT * FROM Logbook ORDER BY Number", -1) ' alle einlesen
                        AutoComplete()
                    Else
                        MenuItem3.Enabled = False
                        ToolBarButton1.Enabled = False
                        ToolBarButton2.Enabled = False
                        ToolBarButton3.Enabled = False
                    End If
                End If
                Cursor.Current = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' The single index of ComboOptions2 is written to all five unit flags (cuft, Fahrenheit, feet,
    ''' lbs, psi), so the units switch together. The two checkboxes are stored as the strings "1"
    ''' and "0". RefreshSettings and the reload make the list show values in the new units.
    ''' </summary>
    Private Sub ButtonOptions1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOptions1.Click
        Reg.RapiEnabled = ComboOptions1.SelectedIndex
        Reg.UnitCuft = ComboOptions2.SelectedIndex
        Reg.UnitFahrenh = ComboOptions2.SelectedIndex
        Reg.UnitFeet = ComboOptions2.SelectedIndex
        Reg.UnitLbs = ComboOptions2.SelectedIndex
        Reg.UnitPsi = ComboOptions2.SelectedIndex

        If chkOptions1.Checked = True Then
            Reg.ShowNav = "1"
        Else
            Reg.ShowNav = "0"
        End If

        If chkOptions2.Checked = True Then
            Reg.ShowNavSIP = "1"
        Else
            Reg.ShowNavSIP = "0"
        End If

        Units.RefreshSettings()
        TGListe("SELECT * FROM Logbook ORDER BY Number", -1) ' alle einlesen
        ' With the input panel off, the tab control fills the client height. With it on, it fills
        ' the visible desktop height. PanelNav's height is subtracted when the bar is shown, and
        ' PanelNav is placed right under the tab control. For example, a height of 268 with a
        ' 26-high bar gives a tab height of 242 and a bar top of 242.
        If InputPanel1.Enabled = False Then
            If Reg.ShowNav = "0" Then
                TabControl1.Height = ClientSize.Height
                PanelNav.Top = TabControl1.Height
            Else
                TabControl1.Height = ClientSize.Height - (PanelNav.Height)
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

        ' The panel is hidden only after the settings are saved and applied.
        PanelOptions.Visible = False
    End Sub

    Private Sub ButtonOptions2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOptions2.Click
        ' Closes the panel without saving. The Reg values stay as they were.
        PanelOptions.Visible = False
    End Sub

    Private Sub SigCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigCancel.Click
        ' Closes the signature pad without copying anything into DetView1.
        SigPanel.Visible = False
    End Sub

    Private Sub SigNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigNew.Click
        Signature.Clear()
    End Sub

    Private Sub SigOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SigOK.Click
        ' StoreSigData is called before SigData is read, so the "Signature" item receives the data
        ' captured by this call.
        Signature.StoreSigData()
        DetView1.Items("Signature").Value = Signature.SigData
        SigPanel.Visible = False
    End Sub

    Private Sub Einheiten()
        ' Only works on an open UnitCalc connection. It lists the user tables into cmbUnits1, then
        ' fills both unit combos with the Name column of the first table. Selecting index 0 needs
        ' at least one table and one row. Each SelectedIndex change also fires the handlers
        ' further down.
        If UnitCalc.ConnState = ConnectionState.Open Then
            UnitCalc.LoadData("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='TABLE'")
            cmbUnits1.Items.Clear()
            If UnitCalc.LogReader.IsClosed = False Then
                Do While UnitCalc.LogReader.Read
                    cmbUnits1.Items.Add(UnitCalc.LogReader(0))
                Loop
            End If
            cmbUnits1.SelectedIndex = 0
            UnitCalc.LoadData("SELECT * FROM " & cmbUnits1.SelectedItem.ToString)
            cmbUnits2.Items.Clear()
            cmbUnits3.Items.Clear()
            If UnitCalc.LogReader.IsClosed = False Then
                Do While UnitCalc.LogReader.Read
                    cmbUnits2.Items.Add(UnitCalc.LogReader.Item("Name"))
                    cmbUnits3.Items.Add(UnitCalc.LogReader.Item("Name"))
                Loop
            End If
            cmbUnits2.SelectedIndex = 0
            cmbUnits3.SelectedIndex = 0
        End If
    End Sub

    Private Sub ButtonUnits1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUnits1.Click
        ' Swaps the source and target units through a temporary value. Each assignment fires that
        ' combo's handler, which updates its unit label.
        Dim tmpVal As Long
        tmpVal = cmbUnits3.SelectedIndex
        cmbUnits3.SelectedIndex = cmbUnits2.SelectedIndex
        cmbUnits2.SelectedIndex = tmpVal
    End Sub

    ''' <summary>
    ''' Converts through a base unit. Column 3 of a row is a factor, column 4 an offset and column 2
    ''' the unit symbol. The source row maps the input into the base and the target row maps it back
    ''' with the inverse formula. With factors 2 and 4, input 10 gives 20 in the base and a result
    ''' of 5.
    ''' </summary>
    Private Sub ButtonUnits2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUnits2.Click
        Dim SQL As String
        Dim OldWert As Double
        Try
            If Not txtUnits1.Text = "" And IsNumeric(txtUnits1.Text) Then
                txtUnits2.Text = ""
                ' Implicit conversion from text that IsNumeric has already accepted.
                OldWert = txtUnits1.Text
                SQL = "SELECT * FROM " & cmbUnits1.SelectedItem.ToString & " WHERE Name='" & cmbUnits2.SelectedItem.ToString & "'"
                UnitCalc.LoadData(SQL)
                UnitCalc.LogReader.Read()
                If NullCheck(UnitCalc.LogReader(2), FTyp.Text).ToString = "°F" Then
                    ' "°F" rows subtract the offset and then multiply. With offset 32 and factor
                    ' 0.5, input 40 gives 4 in the base.
                    OldWert = (OldWert - UnitCalc.LogReader(4)) * UnitCalc.LogReader(3) 'Z-D*Divisor
                ElseIf NullCheck(UnitCalc.LogReader(2), FTyp.Text) = "K" Then
                    OldWert = OldWert - UnitCalc.LogReader(4)
                ElseIf NullCheck(UnitCalc.LogReader(2), FTyp.Text) = "m" And NullCheck(UnitCalc.LogReader(4), FTyp.Zahl) = 1 Then
                    OldWert = OldWert * UnitCalc.LogReader(3) + UnitCalc.LogReader(4)
                Else
                    OldWert = UnitCalc.LogReader(3) * OldWert 'Divisor*Wert
                End If
                SQL = "SELECT * FROM " & cmbUnits1.SelectedItem.ToString & " WHERE Name='" & cmbUnits3.SelectedItem.ToString & "'"
                UnitCalc.LoadData(SQL)
                UnitCalc.LogReader.Read()
                If NullCheck(UnitCalc.LogReader(2), FTyp.Text) = "°F" Then
                    OldWert = (OldWert / UnitCalc.LogReader(3)) + UnitCalc.LogReader(4)
                ElseIf NullCheck(UnitCalc.LogReader(2), FTyp.Text) = "K" Then
                    OldWert = UnitCalc.LogReader(4) + OldWert
                ElseIf NullCheck(UnitCalc.LogReader(2), FTyp.Text) = "m" And NullCheck(UnitCalc.LogReader(4), FTyp.Zahl) = 1 Then
                    OldWert = (OldWert - UnitCalc.LogReader(4)) / UnitCalc.LogReader(3)
                Else
                    OldWert = (1 / UnitCalc.LogReader(3)) * OldWert
                End If
                ' Rounded to three decimals. Empty or non-numeric input clears both boxes instead.
                ' Any exception, such as no matching row, shows "Error".
                txtUnits2.Text = Math.Round(OldWert, 3)
            Else
                txtUnits1.Text = ""
                txtUnits2.Text = ""
            End If
        Catch
            txtUnits2.Text = "Error"
        End Try
    End Sub

    Private Sub ButtonUnits3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUnits3.Click
        ' The converter's connection is closed whenever its panel closes.
        UnitCalc.CloseDB()
        PanelUnits.Visible = False
    End Sub

    Private Sub cmbUnits1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUnits1.SelectedIndexChanged
        ' Refills both unit lists from the chosen table and selects the first entry, so that table
        ' needs at least one row.
        UnitCalc.LoadData("SELECT * FROM " & cmbUnits1.SelectedItem.ToString)
        cmbUnits2.Items.Clear()
        cmbUnits3.Items.Clear()
        If UnitCalc.LogReader.IsClosed = False Then
            Do While UnitCalc.LogReader.Read
                cmbUnits2.Items.Add(UnitCalc.LogReader.Item("Name"))
                cmbUnits3.Items.Add(UnitCalc.LogReader.Item("Name"))
            Loop
        End If
        cmbUnits2.SelectedIndex = 0
        cmbUnits3.SelectedIndex = 0
    End Sub

    Private Sub cmbUnits2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUnits2.SelectedIndexChanged
        Dim oldName As String
        ' Shows the Unit column of the chosen source unit in lblUnits1, read through NullCheck
        ' with the text type.
        UnitCalc.LoadData("SELECT * FROM " & cmbUnits1.SelectedItem.ToString & " WHERE Name = '" & cmbUnits2.SelectedItem.ToString & "'")
        If UnitCalc.LogReader.IsClosed = False Then
            UnitCalc.LogReader.Read()
            oldName = NullCheck(UnitCalc.LogReader("Unit"), FTyp.Text)
            lblUnits1.Text = oldName
        End If
    End Sub

    Private Sub cmbUnits3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUnits3.SelectedIndexChanged
        Dim oldname As String
        ' Same lookup for the target unit, shown in lblUnits2.
        UnitCalc.LoadData("SELECT * FROM " & cmbUnits1.SelectedItem.ToString & " WHERE Name = '" & cmbUnits3.SelectedItem.ToString & "'")
        If UnitCalc.LogReader.IsClosed = False Then
            UnitCalc.LogReader.Read()
            oldname = NullCheck(UnitCalc.LogReader("Unit"), FTyp.Text)
            lblUnits2.Text = oldname
        End If
    End Sub

    Private Sub txtUnits1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUnits1.GotFocus
        ' Turns the soft input panel on for entering the value to convert.
        InputPanel1.Enabled = True
    End Sub

    Private Sub btnNitrox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNitrox2.Click
        ' The three inputs are read into O (txtNitrox1), H (txtNitrox2) and M (txtNitrox3). Empty
        ' fields stay 0, and each result is computed only when the inputs it needs are nonzero.
        ' Any conversion error is swallowed, leaving the output boxes empty as cleared at the
        ' start.
        Dim O, H, M As Single
        Dim MOD2, Aequivalenztiefe, NarkoseTiefe, MaxGasTiefe As Single

        Try
            txtNitrox4.Text = ""
            txtNitrox5.Text = ""
            txtNitrox6.Text = ""
            txtNitrox7.Text = ""
            If txtNitrox1.Text = "" And txtNitrox2.Text = "" And txtNitrox3.Text = "" Then Exit Sub

            If Not txtNitrox1.Text = "" Then O = CType(txtNitrox1.Text, Single)
            If Not txtNitrox2.Text = "" Then H = CType(txtNitrox2.Text, Single)
            If Not txtNitrox3.Text = "" Then
                ' In feet mode the depth is converted to meters first, because the formulas below
                ' work in meters.
                If Units.UnitFeet = True Then
                    M = CType(Units.impConv(txtNitrox3.Text, ImperialConvert.impConvert.FeetToMeter, 2, False), Single)
                Else
                    M = CType(txtNitrox3.Text, Single)
                End If
            End If

            ' Worked example with O=1.4, H=32, M=30. NarkoseTiefe = (1.4/0.32-1)*10 = 33.75.
            ' Aequivalenztiefe = 1.4/4*100 = 35. MaxGasTiefe = (1-0.32)*40/0.79-10 ≈ 24.43. MOD2 =
            ' 4*0.32 = 1.28.
            If O <> 0 And H <> 0 Then NarkoseTiefe = (O / (H / 100) - 1) * 10
            If O <> 0 And M <> 0 Then Aequivalenztiefe = O / ((M / 10) + 1) * 100
            If H <> 0 And M <> 0 Then MaxGasTiefe = CType((1 - H / 100) * (M + 10) / 0.79 - 10, Single)
            If H <> 0 And M <> 0 Then MOD2 = ((M + 10) / 10) * (H / 100)

            ' Only the results in txtNitrox5 and txtNitrox7 are converted back to feet. txtNitrox6
            ' and txtNitrox4 are always shown unconverted, rounded to two places. A result of 0
            ' stays blank.
            If Units.UnitFeet = True Then
                If NarkoseTiefe <> 0 Then txtNitrox5.Text = Units.impConv(NarkoseTiefe, ImperialConvert.impConvert.MeterToFeet, 2, False)
                If MaxGasTiefe <> 0 Then txtNitrox7.Text = Units.impConv(MaxGasTiefe, ImperialConvert.impConvert.MeterToFeet, 2, False)
            Else
                If NarkoseTiefe <> 0 Then txtNitrox5.Text = Math.Round(NarkoseTiefe, 2)
                If MaxGasTiefe <> 0 Then txtNitrox7.Text = Math.Round(MaxGasTiefe, 2)
            End If

            If Aequivalenztiefe <> 0 Then txtNitrox6.Text = Math.Round(Aequivalenztiefe, 2)
            If MOD2 <> 0 Then txtNitrox4.Text = Math.Round(MOD2, 2)

        Catch
        End Try
    End Sub

    Private Sub btnNitrox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNitrox1.Click
        ' Closes the nitrox panel. The entered values remain in the text boxes.
        PanelNitrox.Visible = False
    End Sub

    Private Sub txtNitrox1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox1.GotFocus
        ' Turns the soft input panel on when the first nitrox field gets focus.
        InputPanel1.Enabled = True
    End Sub

End Class
End Namespace
