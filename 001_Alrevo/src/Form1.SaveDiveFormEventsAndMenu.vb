' Handles dive editing, startup, window layout and the menu commands of the main form.
' SaveDiveData copies the detail view fields into a Logbook row, converts imperial input to
' metric, writes it through LogDB and reloads the dive list at the same index. ClearFields resets
' those same fields. Form1_Load sizes the UI for the screen DPI, opens the logbook path stored in
' Reg, and turns the database commands on or off depending on whether it opened. The resize and
' input-panel handlers lay out the tabs and panels. The menu handlers that touch the database rely
' on LogDB having been opened at load or by the copy command.
Imports System.IO

Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region " Dive "
    ''' <summary>
    ''' Writes the detail view into Logbook. In edit mode it reloads the selected dive by ID and
    ''' changes LogDB.DBTable.Rows(0). In new mode it takes the highest Number plus one and builds a
    ''' fresh row from NewRow. For example, if the highest stored Number is 41, the new dive gets
    ''' 42. A new row also gets its ID from GetNextAutoInc before any fields are copied.
    ''' </summary>
    Private Sub SaveDiveData(Optional ByVal AddNew As Boolean = True)
        Cursor.Current = Cursors.WaitCursor

        Dim r As DataRow
        Dim DivID As Integer
        Dim DivRowIndex As Integer

        ' Editing needs the ID of the active list row, so with no row selected the save becomes an
        ' insert.
        If AdvList1.ActiveRowIndex = -1 Then
            AddNew = True
        End If

        '' Edit existing
        If AddNew = False Then
            ' The first column of the list row holds the dive ID; the string is converted
            ' implicitly to Integer.
            DivID = AdvList1.DataRows(AdvList1.ActiveRowIndex).StringData(0)
            DivRowIndex = AdvList1.ActiveRowIndex

            ' Loads only this dive into DBTable, so that UpdateData later writes back just this
            ' edited row.
            Dim query As String = "SELECT * FROM Logbook WHERE ID=" & DivID
            LogDB.LoadData(query, "Logbook")

            r = LogDB.DBTable.Rows(0)
        Else
            '' Add new
            Dim query As String = "SELECT Max(Number) FROM Logbook"
            Dim DiveNumber As Integer
            DiveNumber = Converter.Format.ToNumericInt(LogDB.SQLScalar(query))
            ' The new number goes back into the view because the Number column is filled from the
            ' view, not from DiveNumber.
            DetView1.Items.Item("Number").Value = (DiveNumber + 1).ToString
            ' The count of list rows is the index just past the last row; it is used as the row to
            ' select after the reload.
            DivRowIndex = AdvList1.DataRows.Count
            ' This query fills DBTable with the Logbook columns, so NewRow gets the right schema.
            query = "SELECT * FROM Logbook WHERE ID=0"
            LogDB.LoadData(query, "Logbook")
            r = LogDB.DBTable.NewRow
        End If

        'edit Row with data
        If AddNew = True Then r("ID") = LogDB.GetNextAutoInc("ID", "Logbook")
        r("Number") = DetView1.Items.Item("Number").Value
        ' Dates are stored as yyyy-MM-dd text. If the value is not a date, the column keeps its
        ' loaded value when editing, or the row default when adding.
        If IsDate(DetView1.Items.Item("Divedate").Value) Then
            r("Divedate") = CDate(DetView1.Items.Item("Divedate").Value).ToString("yyyy-MM-dd")
        End If
        ' Entry time is stored as 24-hour HH:mm text.
        If IsDate(DetView1.Items.Item("Entrytime").Value) Then
            r("Entrytime") = CDate(DetView1.Items.Item("Entrytime").Value).ToString("HH:mm")
        End If
        r("Country") = DetView1.Items.Item("Country").Value
        r("City") = DetView1.Items.Item("City").Value
        r("Place") = DetView1.Items.Item("Place").Value
        r("Divetime") = DetView1.Items.Item("Divetime").Value
        ' The database holds metric values. The Units flags only say what the view shows, so
        ' imperial input is converted before storing. Depth passes the raw view value to impConv,
        ' while the other numeric fields are first parsed with ToNumericSng.
        If Not Units.UnitFeet Then
            r("Depth") = DetView1.Items.Item("Depth").Value
        Else
            r("Depth") = Units.impConv(DetView1.Items.Item("Depth").Value, ImperialConvert.impConvert.FeetToMeter, 2, False)
        End If
        r("Buddy") = DetView1.Items.Item("Buddy").Value
        r("Signature") = DetView1.Items.Item("Signature").Value
        ' Combo boxes store their SelectedIndex, not their text, so the order of combo items
        ' decides the stored meaning. ClearFields resets these combos to index 0.
        r("Water") = CType(DetView1.Items.Item("Water"), Resco.Controls.DetailView.ItemComboBox).SelectedIndex
        r("Entry") = CType(DetView1.Items.Item("Entry"), Resco.Controls.DetailView.ItemComboBox).SelectedIndex
        r("Tanktype") = CType(DetView1.Items.Item("Tanktype"), Resco.Controls.DetailView.ItemComboBox).SelectedIndex
        If Not Units.UnitCuft Then
            r("Tanksize") = Converter.Format.ToNumericSng(DetView1.Items.Item("Tanksize").Value)
        Else
            r("Tanksize") = Units.impConv(Converter.Format.ToNumericSng(DetView1.Items.Item("Tanksize").Value), ImperialConvert.impConvert.CuftToLiter, 2, False)
        End If
        ' Start and end pressure share one psi flag, so both are always converted the same way.
        If Not Units.UnitPsi Then
            r("PresS") = Converter.Format.ToNumericSng(DetView1.Items.Item("PresS").Value)
            r("PresE") = Converter.Format.ToNumericSng(DetView1.Items.Item("PresE").Value)
        Else
            r("PresS") = Units.impConv(Converter.Format.ToNumericSng(DetView1.Items.Item("PresS").Value), ImperialConvert.impConvert.PsiToBar, 2, False)
            r("PresE") = Units.impConv(Converter.Format.ToNumericSng(DetView1.Items.Item("PresE").Value), ImperialConvert.impConvert.PsiToBar, 2, False)
        End If
        r("Gas") = DetView1.Items.Item("Gas").Value
        r("Weather") = DetView1.Items.Item("Weather").Value
        r("UWCurrent") = DetView1.Items.Item("UWCurrent").Value
        r("Surface") = DetView1.Items.Item("Surface").Value
        r("Visibility") = CType(DetView1.Items.Item("Visibility"), Resco.Controls.DetailView.ItemComboBox).SelectedIndex
        ' Air and water temperature share one Fahrenheit flag.
        If Not Units.UnitFahrenh Then
            r("Airtemp") = Converter.Format.ToNumericSng(DetView1.Items.Item("Airtemp").Value)
            r("Watertemp") = Converter.Format.ToNumericSng(DetView1.Items.Item("Watertemp").Value)
        Else
            r("Airtemp") = Units.impConv(Converter.Format.ToNumericSng(DetView1.Items.Item("Airtemp").Value), ImperialConvert.impConvert.FahrenhToCelsius, 2, False)
            r("Watertemp") = Units.impConv(Converter.Format.ToNumericSng(DetView1.Items.Item("Watertemp").Value), ImperialConvert.impConvert.FahrenhToCelsius, 2, False)
        End If
        If Not Units.UnitLbs Then
            r("Weight") = Converter.Format.ToNumericSng(DetView1.Items.Item("Weight").Value)
        Else
            r("Weight") = Units.impConv(Converter.Format.ToNumericSng(DetView1.Items.Item("Weight").Value), ImperialConvert.impConvert.LbsToKg, 2, False)
        End If
        ' ClearFields sets Deco and Rep to False, so CBool gets a Boolean after a reset.
        r("Deco") = CBool(DetView1.Items.Item("Deco").Value)
        r("Rep") = CBool(DetView1.Items.Item("Rep").Value)
        r("Decostops") = DetView1.Items.Item("Decostops").Value
        r("Altitude") = DetView1.Items.Item("Altitude").Value
        r("Divesuit") = DetView1.Items.Item("Divesuit").Value
        r("Computer") = DetView1.Items.Item("Computer").Value
        ' Comments come from the text box on the comments tab, not from the detail view.
        r("Comments") = Comments.Text
        ' Refreshed on every save, as UTC. The T in the format string is copied literally.
        r("Updated") = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss")

        '' save row
        Try
            ' An edited row is already in DBTable, so only new rows are added. The UUID is set
            ' once, as an uppercase hyphenated GUID, and later edits keep it.
            If AddNew = True Then
                r("UUID") = Guid.NewGuid.ToString("D").ToUpper
                LogDB.DBTable.Rows.Add(r)
            End If

            ' Pushes the DataSet changes through the SQLite adapter. A failure is only reported,
            ' and the list reload below still runs.
            LogDB.UpdateData(LogDB.DBDataSet, "Logbook", LogDB.DBDataAdapterSqlite)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        ' load frmDives and set to same index as this one
        LoadDiveList("", DivRowIndex)

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Resets every detail field, the profile and the comments for a blank dive. The whole body
    ''' sits in a Try with an empty Catch, so an error stops the reset at that field without any
    ''' message.
    ''' </summary>
    Private Sub ClearFields()
        Try
            DetView1.Items.Item("ID").Value = Nothing
            DetView1.Items.Item("Number").Value = Nothing
            lblNav.Text = "0"
            ' The date defaults to the current time, matching Form1_Load.
            DetView1.Items.Item("Divedate").Value = Now
            DetView1.Items.Item("Country").Value = ""
            DetView1.Items.Item("City").Value = ""
            DetView1.Items.Item("Place").Value = ""
            DetView1.Items.Item("Divetime").Value = Nothing
            DetView1.Items.Item("Depth").Value = Nothing
            DetView1.Items.Item("Buddy").Value = Nothing
            DetView1.Items.Item("Signature").Value = Nothing
            ' The signature item has both Value and Text cleared.
            DetView1.Items.Item("Signature").Text = ""
            Dim comboTemp As Resco.Controls.DetailView.ItemComboBox
            comboTemp = DetView1.Items.Item("Water")
            comboTemp.SelectedIndex = 0
            comboTemp = DetView1.Items.Item("Entry")
            comboTemp.SelectedIndex = 0
            comboTemp = DetView1.Items.Item("Tanktype")
            comboTemp.SelectedIndex = 0
            DetView1.Items.Item("Tanksize").Value = Nothing
            DetView1.Items.Item("PresS").Value = Nothing
            DetView1.Items.Item("PresE").Value = Nothing
            DetView1.Items.Item("Gas").Value = Nothing
            DetView1.Items.Item("Weather").Value = Nothing
            comboTemp = DetView1.Items.Item("Visibility")
            comboTemp.SelectedIndex = 0
            DetView1.Items.Item("Airtemp").Value = Nothing
            DetView1.Items.Item("Watertemp").Value = Nothing
            DetView1.Items.Item("Weight").Value = Nothing
            DetView1.Items.Item("Deco").Value = False
            DetView1.Items.Item("Decostops").Value = Nothing
            DetView1.Items.Item("Rep").Value = False
            DetView1.Items.Item("Altitude").Value = Nothing
            DetView1.Items.Item("Divesuit").Value = Nothing
            DetView1.Items.Item("Computer").Value = Nothing
            ' Clears the dive profile data together with the form fields.
            Profil.Gesamtprofil = ""
            Profil.Interval = 0
            Comments.Text = ""
        Catch
        End Try
    End Sub
#End Region

#Region "Options"
    Private Sub LoadOptions()
    End Sub
#End Region

#Region "Startup"
    ''' <summary>
    ''' The main window stays hidden while setup runs. It is shown again just before the splash
    ''' screen closes.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MainWindow.Visible = False

        ' At 192 DPI the toolbar and open list use ImageList2, and ImageList1 switches to 32x32
        ' icons.
        If formGraphics.DpiX = 192 Then
            ToolBar1.ImageList = ImageList2
            ListViewOpen.SmallImageList = ImageList2
            ImageList1.ImageSize = New System.Drawing.Size(32, 32)
        End If

        ' Sets RapiEnabled to 1 on every startup if it holds any other value.
        If Reg.RapiEnabled <> 1 Then Reg.RapiEnabled = 1

        '******** Öffnen der Optionen-Datei **************
        LoadOptions()

        '******* Sub zum Initialisieren der Panels (siehe panel.vb)***************
        InitPanels()

        '******** Sub zum Ausfüllen der Dropdown-Felder (mit Zahlen) **************
        FillNumericDropdowns()

        '****** Sub zum Aktualisieren der Sprache (siehe module_language.vb)**********
        Translate()

        '******** Einstellungen für den Detail-View *********
        DetView1.Items("ID").Visible = False

        DetView1.Items("Divedate").Value = Now

        '******** Parameter für das Profil *********
        Profil.PictureBox = Picture1
        ' The profile margins and pen width double at 192 DPI: 10/20/20/10 with pen 1 becomes
        ' 20/40/40/20 with pen 2. Any other DPI keeps the Profil defaults.
        If formGraphics.DpiX = 96 Then
            Profil.RandO = 10
            Profil.RandU = 20
            Profil.RandL = 20
            Profil.RandR = 10
            Profil.StiftDickeProfil = 1
        ElseIf formGraphics.DpiX = 192 Then
            Profil.RandO = 20
            Profil.RandU = 40
            Profil.RandL = 40
            Profil.RandR = 20
            Profil.StiftDickeProfil = 2
        End If

        ' Check Regcode
        CheckCode.RegName = Reg.RegName
        ' CheckCode needs RegName and the stored code set before CheckCode() runs. MenuItem21
        ' later reads the resulting Status.
        CheckCode.b = Reg.RegCode
        CheckCode.CheckCode()

        Splash.Status = lngDLL.LoadText(1005)

        ' Open logfile
        LogFile = Reg.LogFile
        ' The database commands are enabled only when the stored path exists and OpenDB succeeds.
        ' In every other branch the path in Reg is cleared, so the next start does not try it
        ' again.
        If LogFile <> "" AndAlso File.Exists(LogFile) = True Then
            LogDB.DBFile = LogFile

            Try
                If LogDB.OpenDB() = True Then
                    MenuItem3.Enabled = True
                    MenuItem16.Enabled = True
                    ToolBarButton1.Enabled = True
                    ToolBarButton2.Enabled = True
                    ToolBarButton3.Enabled = True

                    ' Fills the list with an empty first argument and index -1, the same call used
                    ' after a delete or a file switch.
                    LoadDiveList("", -1)
                    AutoComplete()
                Else
                    Reg.LogFile = ""
                    MenuItem3.Enabled = False
                    MenuItem16.Enabled = False
                    ToolBarButton1.Enabled = False
                    ToolBarButton2.Enabled = False
                    ToolBarButton3.Enabled = False
                End If
            Catch ex As Exception
                Reg.LogFile = ""
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try
        Else
            Reg.LogFile = ""
            MenuItem3.Enabled = False
            MenuItem16.Enabled = False
            ToolBarButton1.Enabled = False
            ToolBarButton2.Enabled = False
            ToolBarButton3.Enabled = False
        End If

        Splash.Status = lngDLL.LoadText(1006)

        ' The check marks show the current language. The MenuItem10 and MenuItem12 handlers keep
        ' exactly one of them checked.
        If lngDLL.Language = LanguageRes.Lang.English Then
            MenuItem10.Checked = True
        ElseIf lngDLL.Language = LanguageRes.Lang.German Then
            MenuItem12.Checked = True
        End If

        ' The signature control is placed to fill SigPanel and is added to it once, here at load.
        Signature.Left = 0
        Signature.Top = 0
        Signature.Width = SigPanel.Width
        Signature.Height = SigPanel.Height
        SigPanel.Controls.Add(Signature)

        Cursor.Current = Cursors.Default
        MainWindow.Visible = True

        CloseSplash()
    End Sub

#End Region

#Region "Closing"
    ''' <summary>
    ''' Releases the logbook database when the form has closed.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        LogDB.CloseDB()
    End Sub

    ''' <summary>
    ''' Closes the splash screen before the base class raises Closing.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        CloseSplash()
        MyBase.OnClosing(e)
    End Sub
#End Region

#Region "Handling Forms"

    ' Main Form Resizewindow
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' With ShowNav "0" the tab control uses the full client height. Otherwise the nav panel
        ' sits below it. For example, a client height of 268 with a 26-high nav panel gives a tab
        ' height of 242 and a nav top of 242. Layout errors are ignored.
        Try
            TabControl1.Left = 0 : TabControl1.Top = 0
            If Reg.ShowNav = "0" Then
                TabControl1.Height = Me.ClientSize.Height
            Else
                TabControl1.Height = Me.ClientSize.Height - PanelNav.Height
            End If
            TabControl1.Width = Me.ClientSize.Width

            PanelNav.Left = 0 : PanelNav.Top = TabControl1.Height : PanelNav.Width = Me.ClientSize.Width

            ' The overlay panels are laid out again for the new size.
            InitPanels()
        Catch
        End Try
    End Sub

    ' Tab1 - Open
    Private Sub Tab1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tab1.Resize
        Try
            AdvList1.Left = 0 : AdvList1.Top = 0
            ' The list fills the tab only up to 480x640. A larger tab leaves the list at its
            ' previous size.
            If Tab1.ClientSize.Width <= 480 Then AdvList1.Width = Tab1.ClientSize.Width
            If Tab1.ClientSize.Height <= 640 Then AdvList1.Height = Tab1.ClientSize.Height
        Catch
        End Try
    End Sub

    ' Tab2 - Detail
    Private Sub Tab2_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tab2.Resize
        Try
            DetView1.Left = 0 : DetView1.Top = 0
            If Tab2.ClientSize.Width <= 480 Then DetView1.Width = Tab2.ClientSize.Width
            If Tab2.ClientSize.Height <= 640 Then DetView1.Height = Tab2.ClientSize.Height

            ' The signature panel is 224x120 at 96 DPI and 448x240 at 192 DPI. It is anchored to
            ' the bottom-left of the detail tab.
            SigPanel.Width = CInt(224.0F * formGraphics.DpiX / 96.0F)
            SigPanel.Height = CInt(120.0F * formGraphics.DpiX / 96.0F)
            SigPanel.Left = 0 : SigPanel.Top = Tab2.ClientSize.Height - SigPanel.Height
        Catch
        End Try
    End Sub

    ' Tab3 - Comments
    Private Sub Tab3_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tab3.Resize
        Try
            Comments.Left = 0 : Comments.Top = 0
            Comments.Width = Tab3.ClientSize.Width : Comments.Height = Tab3.ClientSize.Height
        Catch
        End Try
    End Sub

    ' Tab4 - Profile
    Private Sub Tab4_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tab4.Resize
        Try
            Picture1.Left = 0 : Picture1.Top = 0
            Picture1.Width = Tab4.ClientSize.Width : Picture1.Height = Tab4.ClientSize.Height
        Catch
        End Try
    End Sub

#End Region

#Region "SIP changed"

    ''' <summary>
    ''' With the input panel shown, the tab height follows VisibleDesktop and uses the separate
    ''' ShowNavSIP setting. With the input panel hidden, the layout matches Form1_Resize.
    ''' </summary>
    Private Sub InputPanel1_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanel1.EnabledChanged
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
#End Region

#Region "Signature Panel resized"
    ''' <summary>
    ''' Cancel goes top-right and New bottom-right. OK sits left of New with an 8-pixel gap and uses
    ''' New's height for its top, so the two share one top edge.
    ''' </summary>
    Private Sub SigPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles SigPanel.Resize
        SigCancel.Top = 0
        SigCancel.Left = SigPanel.Width - SigCancel.Width
        SigNew.Top = SigPanel.Height - SigNew.Height
        SigNew.Left = SigPanel.Width - SigNew.Width
        SigOK.Top = SigPanel.Height - SigNew.Height
        SigOK.Left = SigNew.Left - SigOK.Width - 8
    End Sub
#End Region

#Region "Menü"
    Private Sub MenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        ' Ends the application; Form1_Closed then closes the database.
        Application.Exit()
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        ShowStats()
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        ShowSearch()
    End Sub

    ''' <summary>
    ''' Reloads the full dive list and disables this menu item.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        LoadDiveList("", -1)
        MenuItem6.Enabled = False
    End Sub

    ''' <summary>
    ''' Shows the info panel. A fully registered copy shows the stored name and code, greyed out and
    ''' read-only. Otherwise it shows editable prompt texts from the language resources, with the
    ''' button visible.
    ''' </summary>
    Private Sub MenuItem21_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem21.Click
        If CheckCode.Status = RegCode.SoftState.Full Then
            TextInfo1.ForeColor = SystemColors.WindowText
            TextInfo2.ForeColor = SystemColors.WindowText
            TextInfo1.Text = CheckCode.RegName
            TextInfo2.Text = CheckCode.b
            TextInfo1.Enabled = False
            TextInfo2.Enabled = False
            ButtonInfo1.Visible = False
        Else
            TextInfo1.ForeColor = Color.DarkGray
            TextInfo2.ForeColor = Color.DarkGray
            TextInfo1.Text = lngDLL.LoadText(1603)
            TextInfo2.Text = lngDLL.LoadText(1604)
            TextInfo1.Enabled = True
            TextInfo2.Enabled = True
            ButtonInfo1.Visible = True
        End If
        PanelInfo.BringToFront() : PanelInfo.Visible = True
    End Sub

    ''' <summary>
    ''' The open panel always starts at the documents folder. Pfad is the shared current path that
    ''' ShowAllDirs browses.
    ''' </summary>
    Private Sub MenuItem15_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem15.Click
        Pfad = "\My Documents\"
        PfadTxt.Text = Pfad

        ShowAllDirs(Pfad)

        PanelOpen.BringToFront() : PanelOpen.Visible = True
    End Sub

    ''' <summary>
    ''' Creates a new logbook by copying the template file from the application folder to the chosen
    ''' name, overwriting any existing file. The open database is left unchanged.
    ''' </summary>
    Private Sub MenuItem14_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem14.Click
        Dim FileName As String

        FileName = Main.AppPath() & "\Logbook.tpl"
        SaveFileDialog1.Filter = "*.sql|*.sql"
        SaveFileDialog1.FileName = "NewLogbook"

        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                File.Copy(FileName, SaveFileDialog1.FileName, True)
            Catch ex As FileNotFoundException
                MessageBox.Show("Templatefile not found.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the open logbook to a new file and switches to it. The database is closed first so
    ''' the file can be copied. If the copy fails, the old file is reopened and the error is
    ''' rethrown to the outer handlers. On success, LogFile, LogDB.DBFile and Reg.LogFile all point
    ''' to the copy before it is opened and listed.
    ''' </summary>
    Private Sub MenuItem16_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem16.Click
        SaveFileDialog1.Filter = "*.sql|*.sql"
        SaveFileDialog1.FileName = "NewLogbook"

        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                LogDB.CloseDB()

                Try
                    File.Copy(LogFile, SaveFileDialog1.FileName, True)
                Catch
                    LogDB.OpenDB()
                    Throw
                End Try
                LogFile = SaveFileDialog1.FileName
                LogDB.DBFile = LogFile
                Reg.LogFile = LogFile

                LogDB.OpenDB()
                LoadDiveList("", -1)
            Catch ex As FileNotFoundException
                MessageBox.Show("Templatefile not found.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deleting needs an active row and a Yes answer. The dive is removed by the ID in the first
    ''' list column, and the list is then reloaded from scratch.
    ''' </summary>
    Private Sub MenuItem11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem11.Click
        If AdvList1.ActiveRowIndex = -1 Then Exit Sub
        If MessageBox.Show(lngDLL.LoadText(1036), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            Dim deleteQuery As String
            Dim divID As Integer

            ' Delete the dive at this row
            deleteQuery = "DELETE FROM Logbook WHERE ID="
            divID = AdvList1.DataRows.Item(AdvList1.ActiveRowIndex).StringData(0)
            deleteQuery = deleteQuery & divID
            LogDB.SQLQuery(deleteQuery)

            'reload data
            LoadDiveList("", -1)
        End If
    End Sub

    ''' <summary>
    ''' Saves over the selected dive, or inserts a new one when no row is selected.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        SaveDiveData(False)
    End Sub

    ''' <summary>
    ''' Always inserts the view contents as a new dive.
    ''' </summary>
    Private Sub MenuItem9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        SaveDiveData(True)
    End Sub

    ''' <summary>
    ''' Fills the options panel from Reg. Each step has its own Try, so a stored value that
    ''' SelectedIndex rejects falls back: RapiEnabled to 2, UnitFeet to 0, and both nav checkboxes
    ''' to checked.
    ''' </summary>
    Private Sub MenuItem17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem17.Click

        Try
            ComboOptions1.SelectedIndex = Reg.RapiEnabled
        Catch
            ComboOptions1.SelectedIndex = 2
        End Try

        Try
            ComboOptions2.SelectedIndex = Reg.UnitFeet
        Catch
            ComboOptions2.SelectedIndex = 0
        End Try

        Try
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
        PanelOptions.BringToFront() : PanelOptions.Visible = True
    End Sub

    ''' <summary>
    ''' Switches the resources to English, and Translate then reapplies every UI text.
    ''' </summary>
    Private Sub MenuItem10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem10.Click
        Cursor.Current = Cursors.WaitCursor
        MenuItem10.Checked = True : MenuItem12.Checked = False

        lngDLL.Language = LanguageRes.Lang.English

        Translate()

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Switches the resources to German and reapplies the UI texts.
    ''' </summary>
    Private Sub MenuItem12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem12.Click
        Cursor.Current = Cursors.WaitCursor
        MenuItem10.Checked = False : MenuItem12.Checked = True

        lngDLL.Language = LanguageRes.Lang.German

        Translate()

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' The unit calculator database is picked by language. For any other language, DBFile keeps its
    ''' previous value. The panel opens only if the database opened.
    ''' </summary>
    Private Sub MenuItem20_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem20.Click
        If lngDLL.Language = LanguageRes.Lang.English Then
            UnitCalc.DBFile = Main.AppPath() & "\UnitsEng.sql"
        ElseIf lngDLL.Language = LanguageRes.Lang.German Then
            UnitCalc.DBFile = Main.AppPath() & "\UnitsGer.sql"
        End If

        If UnitCalc.OpenDB() Then
            LoadUnits()
            PanelUnits.BringToFront()
            PanelUnits.Visible = True
        Else
            MsgBox("Error loading Units DB")
        End If
    End Sub
#End Region

End Class
End Namespace
