' Shows one dive-logbook row in a detail view, saves edits back through an EditData-built SQL
' statement, clears the fields for a new entry, and handles the form's load, close and resize
' events. Values are stored metric. Each Units flag converts a field to imperial when loading, and
' the matching inverse conversion runs when saving, so each load/save pair must stay in step.
' Logbook is the shared database object. Form1_Load opens it before anything calls TGListe or
' LoadTGDaten, and Form1_Closed closes it. DetView1, AdvList1, Profil and Comments hold the
' current record between these methods.
#Region " Imports "

Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Drawing
Imports System.Windows.Forms
Imports Obtavan.Main
Imports Resco.Controls.AdvancedList
Imports Resco.Controls.DetailView

#End Region

Namespace Obtavan
Partial Public Class Form1

#Region " Declarations "

    Inherits System.Windows.Forms.Form

#End Region

#Region " Form Designer "
#End Region

#Region " LoadTGDaten "
    ''' <summary>
    ''' Fills DetView1, lblNav, Profil and Comments from the Logbook row whose ID matches. It reads
    ''' only the first row the query returns. Every column goes through NullCheck, so database nulls
    ''' reach the controls as whatever the chosen FTyp mode yields.
    ''' </summary>
    Private Sub LoadTGDaten(ByVal ID As Long)
        Dim selitem As Resco.Controls.DetailView.ItemComboBox

        Cursor.Current = Cursors.WaitCursor

        ' ***** LogbookDaten laden
        Dim sqlstr As String = "SELECT * FROM Logbook WHERE ID=" & ID
        Logbook.LoadData(sqlstr)
        Logbook.LogReader.Read()
        DetView1.Items("ID").Value = NullCheck(Logbook.LogReader("ID"), FTyp.GetNothing)
        DetView1.Items("Number").Value = NullCheck(Logbook.LogReader("Number"), FTyp.GetNothing)
        lblNav.Text = NullCheck(Logbook.LogReader("Number"), FTyp.Text)
        DetView1.Items("Divedate").Value = NullCheck(Logbook.LogReader("Divedate"), FTyp.GetNothing)
        DetView1.Items("Country").Value = NullCheck(Logbook.LogReader("Country"), FTyp.GetNothing)
        DetView1.Items("City").Value = NullCheck(Logbook.LogReader("City"), FTyp.GetNothing)
        DetView1.Items("Place").Value = NullCheck(Logbook.LogReader("Place"), FTyp.GetNothing)
        DetView1.Items("Divetime").Value = NullCheck(Logbook.LogReader("Divetime"), FTyp.GetNothing)
        ' Depth is stored in meters. With UnitFeet set it is shown after MeterToFeet conversion,
        ' and Speichern applies FeetToMeter before writing, so a round trip keeps the metric
        ' value.
        If Units.UnitFeet = False Then
            DetView1.Items("Depth").Value = NullCheck(Logbook.LogReader("Depth"), FTyp.GetNothing)
        Else
            DetView1.Items("Depth").Value = Units.impConv(NullCheck(Logbook.LogReader("Depth"), FTyp.GetNothing), ImperialConvert.impConvert.MeterToFeet, 1, False)
        End If
        DetView1.Items("Buddy").Value = NullCheck(Logbook.LogReader("Buddy"), FTyp.GetNothing)
        DetView1.Items("Signature").Value = NullCheck(Logbook.LogReader("Signature"), FTyp.GetNothing)
        ' Signature's Value keeps the raw stored data. Its visible Text is only a localized label
        ' (text 1012) when data is present, or empty otherwise.
        If NullCheck(Logbook.LogReader("Signature"), FTyp.Text).ToString <> "" Then
            DetView1.Items("Signature").Text = lngDLL.LoadText(1012)
        Else
            DetView1.Items("Signature").Text = ""
        End If
        ' The Water, Entry, Tanktype and Visibility combo boxes take the stored number directly as
        ' SelectedIndex. The Zahl result must therefore be a valid list index, with stored 0
        ' selecting the first entry.
        selitem = CType(DetView1.Items("Water"), Resco.Controls.DetailView.ItemComboBox)
        selitem.SelectedIndex = NullCheck(Logbook.LogReader("Water"), FTyp.Zahl)
        selitem = CType(DetView1.Items("Entry"), Resco.Controls.DetailView.ItemComboBox)
        selitem.SelectedIndex = NullCheck(Logbook.LogReader("Entry"), FTyp.Zahl)
        selitem = CType(DetView1.Items("Tanktype"), Resco.Controls.DetailView.ItemComboBox)
        selitem.SelectedIndex = NullCheck(Logbook.LogReader("Tanktype"), FTyp.Zahl)
        If Units.UnitCuft = False Then
            DetView1.Items("Tanksize").Value = NullCheck(Logbook.LogReader("Tanksize"), FTyp.GetNothing)
        Else
            DetView1.Items("Tanksize").Value = Units.impConv(NullCheck(Logbook.LogReader("Tanksize"), FTyp.GetNothing), ImperialConvert.impConvert.LiterToCuft, 1, False)
        End If
        If Units.UnitPsi = False Then
            DetView1.Items("PresS").Value = NullCheck(Logbook.LogReader("PresS"), FTyp.GetNothing)
            DetView1.Items("PresE").Value = NullCheck(Logbook.LogReader("PresE"), FTyp.GetNothing)
        Else
            ' Pressures use BarToPsi with 0 as the numeric argument, where the other display
            ' conversions pass 1.
            DetView1.Items("PresS").Value = Units.impConv(NullCheck(Logbook.LogReader("PresS"), FTyp.GetNothing), ImperialConvert.impConvert.BarToPsi, 0, False)
            DetView1.Items("PresE").Value = Units.impConv(NullCheck(Logbook.LogReader("PresE"), FTyp.GetNothing), ImperialConvert.impConvert.BarToPsi, 0, False)
        End If
        DetView1.Items("Gas").Value = NullCheck(Logbook.LogReader("Gas"), FTyp.GetNothing)
        DetView1.Items("Weather").Value = NullCheck(Logbook.LogReader("Weather"), FTyp.GetNothing)
        DetView1.Items("UWCurrent").Value = NullCheck(Logbook.LogReader("UWCurrent"), FTyp.GetNothing)
        DetView1.Items("Surface").Value = NullCheck(Logbook.LogReader("Surface"), FTyp.GetNothing)
        selitem = CType(DetView1.Items("Visibility"), Resco.Controls.DetailView.ItemComboBox)
        selitem.SelectedIndex = NullCheck(Logbook.LogReader("Visibility"), FTyp.Zahl)
        If Units.UnitFahrenh = False Then
            DetView1.Items("Airtemp").Value = NullCheck(Logbook.LogReader("Airtemp"), FTyp.GetNothing)
            DetView1.Items("Watertemp").Value = NullCheck(Logbook.LogReader("Watertemp"), FTyp.GetNothing)
        Else
            DetView1.Items("Airtemp").Value = Units.impConv(NullCheck(Logbook.LogReader("Airtemp"), FTyp.GetNothing), ImperialConvert.impConvert.CelsiusToFahrenh, 1, False)
            DetView1.Items("Watertemp").Value = Units.impConv(NullCheck(Logbook.LogReader("Watertemp"), FTyp.GetNothing), ImperialConvert.impConvert.CelsiusToFahrenh, 1, False)
        End If
        If Units.UnitLbs = False Then
            DetView1.Items("Weight").Value = NullCheck(Logbook.LogReader("Weight"), FTyp.GetNothing)
        Else
            ' Weight is the only display conversion called with True as its last argument. Saving
            ' with LbsToKg passes False.
            DetView1.Items("Weight").Value = Units.impConv(NullCheck(Logbook.LogReader("Weight"), FTyp.GetNothing), ImperialConvert.impConvert.KgToLbs, 1, True)
        End If
        DetView1.Items("Deco").Value = NullCheck(Logbook.LogReader("Deco"), FTyp.GetNothing)
        DetView1.Items("Decostops").Value = NullCheck(Logbook.LogReader("Decostops"), FTyp.GetNothing)
        DetView1.Items("Rep").Value = NullCheck(Logbook.LogReader("Rep"), FTyp.GetNothing)
        DetView1.Items("Altitude").Value = NullCheck(Logbook.LogReader("Altitude"), FTyp.GetNothing)
        DetView1.Items("Divesuit").Value = NullCheck(Logbook.LogReader("Divesuit"), FTyp.GetNothing)
        DetView1.Items("Computer").Value = NullCheck(Logbook.LogReader("Computer"), FTyp.GetNothing)
        ' The dive profile and its interval go to Profil rather than DetView1. Speichern writes
        ' them only for new records, so an edit leaves the stored profile untouched.
        Profil.Gesamtprofil = NullCheck(Logbook.LogReader("Profile"), FTyp.Text)
        Profil.Interval = NullCheck(Logbook.LogReader("ProfileInt"), FTyp.Zahl)
        Comments.Text = NullCheck(Logbook.LogReader("Comments"), FTyp.Text)

        Cursor.Current = Cursors.Default
    End Sub
#End Region

#Region " Speichern "
    ''' <summary>
    ''' Writes DetView1 and Comments to the Logbook table, as an update of the active list row or as
    ''' an insert, then reloads the list. Neu defaults to True, and it is forced to True when
    ''' AdvList1 has no active row (index -1). An update therefore needs a selected row.
    ''' </summary>
    Private Sub Speichern(Optional ByVal Neu As Boolean = True)
        Dim EditRec As EditData
        Dim index As Integer

        Cursor.Current = Cursors.WaitCursor

        EditRec = New EditData
        EditRec.DetailView = DetView1
        EditRec.Tabelle = "Logbook"
        If AdvList1.ActiveRowIndex = -1 Then Neu = True
        If Neu = False Then
            EditRec.EditTyp = EditData.ETyp.Bearbeiten
            ' The record key for an update is the first string column of the active list row. The
            ' index is kept so it can be passed to TGListe after the reload.
            EditRec.EditID = AdvList1.DataRows(AdvList1.ActiveRowIndex).StringData(0)
            index = AdvList1.ActiveRowIndex
        Else
            ' A new record is numbered one above Logbook.LastNumber, e.g. 57 when the last is 56.
            ' The index is the current row count, the position just past the existing rows.
            DetView1.Items("Number").Value = (Logbook.LastNumber + 1).ToString
            EditRec.EditTyp = EditData.ETyp.Einfuegen
            index = AdvList1.DataRows.Count
        End If
        ' NewString starts the statement and each AddField appends a column. Calls with a third
        ' argument supply the value directly, as for Comments, which lives outside DetView1, and
        ' for converted unit values. The rest pass only the name and type.
        EditRec.NewString()
        EditRec.AddField("Number", EditData.FTyp.Zahl)
        EditRec.AddField("Divedate", EditData.FTyp.Datum)
        EditRec.AddField("Country", EditData.FTyp.Text)
        EditRec.AddField("City", EditData.FTyp.Text)
        EditRec.AddField("Place", EditData.FTyp.Text)
        EditRec.AddField("Divetime", EditData.FTyp.Zahl)
        If Units.UnitFeet = False Then
            EditRec.AddField("Depth", EditData.FTyp.Zahl)
        Else
            ' Saving reverses the display conversion with 2 as the numeric argument. Example: 30
            ' shown in feet is stored via FeetToMeter as roughly 9.14.
            EditRec.AddField("Depth", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Depth").Value, ImperialConvert.impConvert.FeetToMeter, 2, False))
        End If
        EditRec.AddField("Buddy", EditData.FTyp.Text)
        EditRec.AddField("Signature", EditData.FTyp.Text, DetView1.Items("Signature").Value)
        EditRec.AddField("Water", EditData.FTyp.Dropdown)
        EditRec.AddField("Entry", EditData.FTyp.Dropdown)
        EditRec.AddField("Tanktype", EditData.FTyp.Dropdown)
        If Units.UnitCuft = False Then
            EditRec.AddField("Tanksize", EditData.FTyp.Zahl)
        Else
            EditRec.AddField("Tanksize", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Tanksize").Value, ImperialConvert.impConvert.CuftToLiter, 2, False))
        End If
        If Units.UnitPsi = False Then
            EditRec.AddField("PresS", EditData.FTyp.Zahl)
            EditRec.AddField("PresE", EditData.FTyp.Zahl)
        Else
            EditRec.AddField("PresS", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("PresS").Value, ImperialConvert.impConvert.PsiToBar, 2, False))
            EditRec.AddField("PresE", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("PresE").Value, ImperialConvert.impConvert.PsiToBar, 2, False))
        End If
        EditRec.AddField("Gas", EditData.FTyp.Text)
        EditRec.AddField("Weather", EditData.FTyp.Text)
        EditRec.AddField("UWCurrent", EditData.FTyp.Text)
        EditRec.AddField("Surface", EditData.FTyp.Text)
        EditRec.AddField("Visibility", EditData.FTyp.Dropdown)
        If Units.UnitFahrenh = False Then
            EditRec.AddField("Airtemp", EditData.FTyp.Zahl)
            EditRec.AddField("Watertemp", EditData.FTyp.Zahl)
        Else
            EditRec.AddField("Airtemp", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Airtemp").Value, ImperialConvert.impConvert.FahrenhToCelsius, 2, False))
            EditRec.AddField("Watertemp", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Watertemp").Value, ImperialConvert.impConvert.FahrenhToCelsius, 2, False))
        End If
        If Units.UnitLbs = False Then
            EditRec.AddField("Weight", EditData.FTyp.Zahl)
        Else
            EditRec.AddField("Weight", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Weight").Value, ImperialConvert.impConvert.LbsToKg, 2, False))
        End If
        EditRec.AddField("Deco", EditData.FTyp.JaNein)
        EditRec.AddField("Decostops", EditData.FTyp.Text)
        EditRec.AddField("Rep", EditData.FTyp.JaNein)
        EditRec.AddField("Altitude", EditData.FTyp.Text)
        EditRec.AddField("Divesuit", EditData.FTyp.Text)
        EditRec.AddField("Comments", EditData.FTyp.Text, Comments.Text)
        ' Only inserts initialize ProfileInt to "0" and Profile to empty. Updates omit both
        ' columns so an existing profile is kept.
        If Neu = True Then
            EditRec.AddField("ProfileInt", EditData.FTyp.Zahl, "0")
            EditRec.AddField("Profile", EditData.FTyp.Text, "")
        End If
        ' Endkomma is switched off just before the final AddField. Computer must stay the last
        ' column, and any new field belongs above this line.
        EditRec.Endkomma = False
        EditRec.AddField("Computer", EditData.FTyp.Text)

        ' SQL CE errors show their native error number with the message, and other exceptions show
        ' only the message. Either way the list is still reloaded below.
        Try
            Logbook.ExecuteSQL(EditRec.SQLstr)
        Catch ex As SqlCeException
            MsgBox("Error " & ex.NativeError.ToString & vbCrLf & ex.Message(), MsgBoxStyle.Critical)
        Catch ex As System.Exception
            MsgBox(ex.Message(), MsgBoxStyle.Critical)
        End Try

        ' The list is rebuilt ordered by Number, and the remembered index is handed over for the
        ' row position after saving.
        TGListe("SELECT * FROM Logbook ORDER BY Number", index)

        Cursor.Current = Cursors.Default
    End Sub
#End Region

#Region " FelderLeeren "
    ''' <summary>
    ''' Resets every field for a fresh entry. Divedate becomes the current time, combo boxes go to
    ''' their first item, and Deco and Rep go to False. Profil's profile and interval are emptied
    ''' too. Any exception is swallowed, so a failure partway through leaves the remaining fields
    ''' unchanged without any message.
    ''' </summary>
    Private Sub FelderLeeren()
        Try
            DetView1.Items("ID").Value = Nothing
            DetView1.Items("Number").Value = Nothing
            lblNav.Text = ""
            DetView1.Items("Divedate").Value = Now
            DetView1.Items("Country").Value = ""
            DetView1.Items("City").Value = ""
            DetView1.Items("Place").Value = ""
            DetView1.Items("Divetime").Value = Nothing
            DetView1.Items("Depth").Value = Nothing
            DetView1.Items("Buddy").Value = Nothing
            DetView1.Items("Signature").Value = Nothing
            DetView1.Items("Signature").Text = ""
            Dim selitem As Resco.Controls.DetailView.ItemComboBox
            selitem = CType(DetView1.Items("Water"), Resco.Controls.DetailView.ItemComboBox)
            selitem.SelectedIndex = 0
            selitem = CType(DetView1.Items("Entry"), Resco.Controls.DetailView.ItemComboBox)
            selitem.SelectedIndex = 0
            selitem = CType(DetView1.Items("Tanktype"), Resco.Controls.DetailView.ItemComboBox)
            selitem.SelectedIndex = 0
            DetView1.Items("Tanksize").Value = Nothing
            DetView1.Items("PresS").Value = Nothing
            DetView1.Items("PresE").Value = Nothing
            DetView1.Items("Gas").Value = Nothing
            DetView1.Items("Weather").Value = Nothing
            selitem = CType(DetView1.Items("Visibility"), Resco.Controls.DetailView.ItemComboBox)
            selitem.SelectedIndex = 0
            DetView1.Items("Airtemp").Value = Nothing
            DetView1.Items("Watertemp").Value = Nothing
            DetView1.Items("Weight").Value = Nothing
            DetView1.Items("Deco").Value = False
            DetView1.Items("Decostops").Value = Nothing
            DetView1.Items("Rep").Value = False
            DetView1.Items("Altitude").Value = Nothing
            DetView1.Items("Divesuit").Value = Nothing
            DetView1.Items("Computer").Value = Nothing
            Profil.Gesamtprofil = ""
            Profil.Interval = 0
            Comments.Text = ""
        Catch ex As System.Exception
        End Try
    End Sub
#End Region

#Region " Sprache laden "

    Private Sub LoadOptions()
    End Sub

    ''' <summary>
    ''' Builds up the main window while it is hidden and shows it again only at the end, just before
    ''' closing the splash. The order matters: panels and dropdowns are set up before the database
    ''' is opened, the list is loaded, and the texts are translated.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MainWindow.Visible = False

        '' Skalierung auf D-Klasse
        If formGraphics.DpiX = 192 Then
            ToolBar1.ImageList = ImageList2
            ListViewOpen.SmallImageList = ImageList2
            ImageList1.ImageSize = New Size(32, 32)
        End If

        '' Options laden
        LoadOptions()

        '' Panels initialisieren
        InitPanels()

        '' Numericdropdown füllen
        FillNumericDropdowns()

        '' Versteckte Felder nicht anzeigen
        DetView1.Items("ID").Visible = False

        '' Aktuelles Datum in DateTime Feldern initialisieren
        DetView1.Items("Divedate").Value = Now

        ' Profil draws into Picture1. The margins and pen width below are doubled at 192 dpi, and
        ' any other DPI keeps Profil's own defaults.
        Profil.PictureBox = Picture1

        '' Skalierung Profil auf D-Klasse
        If formGraphics.DpiX = 96 Then
            Profil.RandO = 10
            Profil.RandU = 20
            Profil.RandL = 20
            Profil.RandR = 10
            Profil.StiftDickeProfil = 1
        Else
            If formGraphics.DpiX = 192 Then
                Profil.RandO = 20
                Profil.RandU = 40
                Profil.RandL = 40
                Profil.RandR = 20
                Profil.StiftDickeProfil = 2
            End If
        End If

        '' Registrierung prüfen
        CheckCode.RegName = Reg.RegName
        ' CheckCode receives the registered name and code from Reg before its check runs.
        CheckCode.b = Reg.RegCode
        CheckCode.CheckCode()

        '' LogFile-Öffnen
        Splash.Status = lngDLL.LoadText(1005)
        ' The logbook path comes from Reg. With an empty path, or when OpenDB returns False, the
        ' database menu items and toolbar buttons stay disabled. On success they are enabled and
        ' the list is loaded with no row selected (-1), followed by AutoComplete.
        LogFile = Reg.LogFile
        If LogFile <> "" Then
            Logbook.LogFile = LogFile
            Try
                If Logbook.OpenDB = True Then
                    MenuItem3.Enabled = True
                    MenuItem16.Enabled = True
                    ToolBarButton1.Enabled = True
                    ToolBarButton2.Enabled = True
                    ToolBarButton3.Enabled = True
                    IsAlrevoDB()
                    TGListe("SELECT * FROM Logbook ORDER BY Number", -1)
                    AutoComplete()
                Else
                    MenuItem3.Enabled = False
                    MenuItem16.Enabled = False
                    ToolBarButton1.Enabled = False
                    ToolBarButton2.Enabled = False
                    ToolBarButton3.Enabled = False
                End If
            Catch ex As SqlCeException
                ' A failed open clears the stored path in Reg. Native errors 25011 and 25046 get
                ' their own localized messages (texts 1303 and 1304), and any other SQL CE error
                ' shows its number and message.
                Reg.LogFile = ""
                Select Case ex.NativeError
                    Case 25011
                        MsgBox(lngDLL.LoadText(1303), MsgBoxStyle.Critical)
                    Case 25046
                        MsgBox(lngDLL.LoadText(1304), MsgBoxStyle.Critical)
                    Case Else
                        MsgBox("Error " & ex.NativeError.ToString & vbCrLf & ex.Message(), MsgBoxStyle.Critical)
                End Select
            Catch ex As System.Exception
                Reg.LogFile = ""
                MsgBox(ex.Message(), MsgBoxStyle.Critical)
            End Try
        Else
            MenuItem3.Enabled = False
            MenuItem16.Enabled = False
            ToolBarButton1.Enabled = False
            ToolBarButton2.Enabled = False
            ToolBarButton3.Enabled = False
        End If

        '' Sprache laden
        Splash.Status = lngDLL.LoadText(1006)
        Translate()
        ' The menu item matching the loaded language is checked. A language other than English or
        ' German leaves both unchecked.
        If lngDLL.Language = LanguageRes.Lang.English Then
            MenuItem10.Checked = True
        Else
            If lngDLL.Language = LanguageRes.Lang.German Then
                MenuItem12.Checked = True
            End If
        End If

        ' The Signature control is sized to fill SigPanel exactly before being placed inside it.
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

#Region " Form_Closed "
    ''' <summary>
    ''' Releases the database opened in Form1_Load when the form has closed.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        Logbook.CloseDB()

    End Sub
#End Region

#Region " Form_Closing "
    ''' <summary>
    ''' Closes the splash screen before the base class raises the Closing event. That event can
    ''' still be cancelled through e.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        CloseSplash()

        MyBase.OnClosing(e)
    End Sub
#End Region

#Region " Form_Resized "
    ''' <summary>
    ''' Stretches TabControl1 across the client area. When Reg.ShowNav is "0" it takes the full
    ''' height. Otherwise it leaves room for PanelNav, which sits directly below it at full width.
    ''' InitPanels then re-lays the panels for the new size, and any exception is ignored.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Try
            TabControl1.Left = 0
            TabControl1.Top = 0
            If Reg.ShowNav = "0" Then
                TabControl1.Height = Me.ClientSize.Height
            Else
                TabControl1.Height = Me.ClientSize.Height - PanelNav.Height
            End If
            TabControl1.Width = Me.ClientSize.Width

            PanelNav.Left = 0
            PanelNav.Top = TabControl1.Height
            PanelNav.Width = Me.ClientSize.Width

            InitPanels()
        Catch ex As System.Exception
        End Try
    End Sub
#End Region

End Class
End Namespace
