' Startup and first-time setup for the main form. Main starts a splash screen on its own thread
' with its own message loop, then builds Form1 and runs it as the main window. The setup routines
' fill DetView1's combo lists from the Units flags and from distinct Logbook column values,
' stretch every panel to the form's client area with a DPI-dependent margin, and apply localized
' texts by numeric id through lngDLL. IsAlrevoDB accepts an opened database only if four named
' tables exist. TGListe loads query rows into AdvList1. Each query goes through Logbook.LoadData
' and is then read through the shared Logbook.LogReader before the next LoadData call.
Imports System.Reflection

Imports Obtavan.Main
Imports ImperialConvert

Imports Resco.Controls.DetailView
Imports Resco.Controls.AdvancedList

Namespace Obtavan
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Holds Label9's designer text from the first Translate call. Later calls then replace "TG" in
    ''' the original text rather than in text that was already translated.
    ''' </summary>
    Private Label9Base As String
    Private Label15Base As String

    ''' <summary>
    ''' Starts the splash thread before Form1 is constructed, so the splash can show while the main
    ''' form's constructor runs. Application.Run blocks until MainWindow closes.
    ''' </summary>
    Public Shared Sub Main()

        ' The new thread runs StartSplash, which starts a separate message loop for the splash
        ' form on that thread.
        Dim t As New Threading.Thread(New Threading.ThreadStart(AddressOf Form1.StartSplash))
        t.Start()

        ' Construction happens on the main thread while the splash thread is already running.
        MainWindow = New Form1

        Application.Run(MainWindow)

    End Sub
    ''' <summary>
    ''' Runs on the background thread from Main. Application.Run blocks this thread until the Splash
    ''' form closes.
    ''' </summary>
    Public Shared Sub StartSplash()

        Splash = New Splashscreen
        Application.Run(Splash)

    End Sub

#Region "Initial Setup"
    ''' <summary>
    ''' Clears and refills the Tanksize, Weight, PresS and PresE combo lists from the Units flags.
    ''' Because each list is cleared first, calling this again after a unit change replaces the
    ''' entries instead of adding duplicates.
    ''' </summary>
    Private Sub FillNumericDropdowns()

        Dim itm As Resco.Controls.DetailView.ItemComboBox

        itm = DetView1.Items("Tanksize")
        itm.Clear()

        ' Nine fixed entries when Units.UnitCuft is True, otherwise the six-entry list below.
        If Units.UnitCuft = True Then
            itm.Add("6")
            itm.Add("13")
            itm.Add("19")
            itm.Add("30")
            itm.Add("40")
            itm.Add("50")
            itm.Add("63")
            itm.Add("80")
            itm.Add("100")
        Else
            itm.Add("4")
            itm.Add("8")
            itm.Add("10")
            itm.Add("12")
            itm.Add("15")
            itm.Add("18")
        End If

        itm = DetView1.Items("Weight")
        itm.Clear()

        ' Whole numbers 1 to 30 when Units.UnitLbs is True, otherwise 1 to 15.
        If Units.UnitLbs = True Then
            For i As Integer = 1 To 30
                itm.Add(i)
            Next
        Else
            For i As Integer = 1 To 15
                itm.Add(i)
            Next
        End If

        If Units.UnitPsi = True Then
            itm = DetView1.Items("PresS")
            itm.Clear()
            ' Start pressure gets 26 entries (1500, 1600 … 4000, since (4000-1500)/100+1 = 26).
            ' End pressure below gets 21 entries, 0 to 2000.
            For i As Integer = 1500 To 4000 Step 100
                itm.Add(i)
            Next

            itm = DetView1.Items("PresE")
            itm.Clear()
            For i As Integer = 0 To 2000 Step 100
                itm.Add(i)
            Next
        Else
            itm = DetView1.Items("PresS")
            itm.Clear()
            ' In the other unit branch the steps are 10: start pressure 100 to 300 gives 21
            ' entries, end pressure 0 to 150 gives 16.
            For i As Integer = 100 To 300 Step 10
                itm.Add(i)
            Next

            itm = DetView1.Items("PresE")
            itm.Clear()
            For i As Integer = 0 To 150 Step 10
                itm.Add(i)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Fills eight DetView1 combo lists with the values already used in the Logbook table. GROUP BY
    ''' yields one row per distinct value and ORDER BY sorts them. The column name in each query
    ''' matches the item key it fills, so a new field needs one more block with both names kept
    ''' equal.
    ''' </summary>
    Private Sub AutoComplete()
        Dim itm As Resco.Controls.DetailView.ItemComboBox

        Dim SelStr As String = "SELECT Country FROM Logbook GROUP BY Country ORDER BY Country"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Country")
        itm.Clear()
        While Logbook.LogReader.Read
            ' Each value is passed through NullCheck with FTyp.Text before it is added to the
            ' list.
            itm.Add(NullCheck(Logbook.LogReader("Country"), FTyp.Text))
        End While
        SelStr = "SELECT City FROM Logbook GROUP BY City ORDER BY City"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("City")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("City"), FTyp.Text))
        End While
        SelStr = "SELECT Place FROM Logbook GROUP BY Place ORDER BY Place"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Place")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("Place"), FTyp.Text))
        End While
        SelStr = "SELECT Buddy FROM Logbook GROUP BY Buddy ORDER BY Buddy"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Buddy")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("Buddy"), FTyp.Text))
        End While

        SelStr = "SELECT Weather FROM Logbook GROUP BY Weather ORDER BY Weather"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Weather")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("Weather"), FTyp.Text))
        End While

        SelStr = "SELECT Divesuit FROM Logbook GROUP BY Divesuit ORDER BY Divesuit"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Divesuit")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("Divesuit"), FTyp.Text))
        End While

        SelStr = "SELECT Altitude FROM Logbook GROUP BY Altitude ORDER BY Altitude"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Altitude")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("Altitude"), FTyp.Text))
        End While

        SelStr = "SELECT Computer FROM Logbook GROUP BY Computer ORDER BY Computer"
        Logbook.LoadData(SelStr)
        itm = DetView1.Items("Computer")
        itm.Clear()
        While Logbook.LogReader.Read
            itm.Add(NullCheck(Logbook.LogReader("Computer"), FTyp.Text))
        End While

    End Sub

    'sets up the panels
    Private Sub InitPanels()
        ' Stays 0 when DpiX is neither 96 nor 192, so the buttons then sit directly against the
        ' panel edges.
        Dim ButtonOffset As Integer

        'if they expand on a resolution different to the graphics res, then adjust
        'the offset is needed for positioning buttons at the bottom corners of the panel
        If formGraphics.DpiX = 96 Then
            ButtonOffset = 8
        ElseIf formGraphics.DpiX = 192 Then
            ButtonOffset = 16
        End If

        'Statistik
        PanelStats.Left = 0
        PanelStats.Top = 0
        ' Every panel in this method is placed at 0,0 and sized to the form's full client area.
        PanelStats.Width = Me.ClientSize.Width
        PanelStats.Height = Me.ClientSize.Height
        ButtonStats1.Left = ButtonOffset
        ' Bottom-left corner: Top = panel height - button height - offset. For example, 268 - 20 -
        ' 8 = 240 at 96 dpi, or 536 - 40 - 16 = 480 at 192 dpi.
        ButtonStats1.Top = PanelStats.ClientSize.Height - ButtonStats1.Height - ButtonOffset
        ' Bottom-right corner, mirrored: Left = panel width - button width - offset.
        ButtonStats2.Left = PanelStats.ClientSize.Width - ButtonStats2.Width - ButtonOffset
        ButtonStats2.Top = PanelStats.ClientSize.Height - ButtonStats2.Height - ButtonOffset
        'Logbucheinträge den Button-Position anpassen
        StatCmd1.Left = PanelStats.ClientSize.Width - StatCmd1.Width - ButtonOffset
        StatCmd2.Left = PanelStats.ClientSize.Width - StatCmd2.Width - ButtonOffset
        StatCmd3.Left = PanelStats.ClientSize.Width - StatCmd3.Width - ButtonOffset
        StatCmd4.Left = PanelStats.ClientSize.Width - StatCmd4.Width - ButtonOffset
        ' Stats2 is narrowed only on panels 480 wide or less, leaving one offset on each side. For
        ' example, 240 - 2*8 = 224.
        If PanelStats.ClientSize.Width <= 480 Then
            Stats2.Width = PanelStats.ClientSize.Width - 2 * ButtonOffset
        End If
        If PanelStats.ClientSize.Height <= 640 Then
            ' On panels 640 high or less, Stats2 ends one offset above the bottom buttons. This
            ' relies on ButtonStats1.Top being set above.
            Stats2.Height = ButtonStats1.Top - Stats2.Top - ButtonOffset
        End If

        'Suchen
        PanelSearch.Left = 0
        PanelSearch.Top = 0
        PanelSearch.Width = Me.ClientSize.Width
        PanelSearch.Height = Me.ClientSize.Height
        ButtonSearch3.Top = PanelSearch.ClientSize.Height - ButtonSearch3.Height - ButtonOffset

        'Info
        PanelInfo.Left = 0
        PanelInfo.Top = 0
        PanelInfo.Width = Me.ClientSize.Width
        PanelInfo.Height = Me.ClientSize.Height
        ButtonInfo2.Top = PanelInfo.ClientSize.Height - ButtonInfo2.Height - ButtonOffset

        Dim CurVer As Version = Assembly.GetExecutingAssembly().GetName().Version
        Label27.Text = CurVer.Major & "." & CurVer.Minor & "." & CurVer.Build

        ' Reg receives the same version text shown in Label27, plus the running runtime's version
        ' string.
        Reg.Version = Label27.Text
        Reg.CFVersion = System.Environment.Version.ToString

        'File Open
        PanelOpen.Left = 0
        PanelOpen.Top = 0
        PanelOpen.Width = Me.ClientSize.Width
        PanelOpen.Height = Me.ClientSize.Height
        PfadTxt.Left = 2
        PfadTxt.Top = 2
        ' The path box starts 2 px from the left and ends 2 px before the button, which itself
        ' ends 2 px before the right edge. With width 240 and button width 60, the box covers
        ' 2..176 and the button 178..238.
        PfadTxt.Width = PanelOpen.ClientSize.Width - ButtonOpen1.Width - 6
        ButtonOpen1.Left = PfadTxt.Width + 4
        ButtonOpen1.Top = 2
        ListViewOpen.Left = 0
        ' The file list starts 4 px below the path row and fills the rest of the panel's height.
        ListViewOpen.Top = PfadTxt.Height + 4
        ListViewOpen.Width = PanelOpen.ClientSize.Width
        ListViewOpen.Height = PanelOpen.ClientSize.Height - ListViewOpen.Top

        'Options
        PanelOptions.Left = 0
        PanelOptions.Top = 0
        PanelOptions.Width = Me.ClientSize.Width
        PanelOptions.Height = Me.ClientSize.Height
        ButtonOptions1.Top = PanelOptions.ClientSize.Height - ButtonOptions1.Height - ButtonOffset
        ButtonOptions2.Top = PanelOptions.ClientSize.Height - ButtonOptions2.Height - ButtonOffset

        'Units
        PanelUnits.Left = 0
        PanelUnits.Top = 0
        PanelUnits.Width = Me.ClientSize.Width
        PanelUnits.Height = Me.ClientSize.Height
        ButtonUnits3.Top = PanelUnits.ClientSize.Height - ButtonUnits3.Height - ButtonOffset

        'Nitrox
        PanelNitrox.Left = 0
        PanelNitrox.Top = 0
        PanelNitrox.Width = Me.ClientSize.Width
        PanelNitrox.Height = Me.ClientSize.Height
        btnNitrox1.Top = PanelNitrox.ClientSize.Height - btnNitrox1.Height - ButtonOffset

    End Sub

    'Übersetzungen und Texte
    Private Sub Translate()
        ' Sets every user-visible string from lngDLL.LoadText by numeric id. Texts that appear
        ' more than once reuse the same id, such as 1007 for each cancel button. Every list filled
        ' here is cleared first, so running it again does not pile up entries.
        Dim itm As Resco.Controls.DetailView.ItemComboBox
        Dim x As Integer

        With lngDLL
            TabControl1.TabPages(0).Text = .LoadText(1000)
            TabControl1.TabPages(1).Text = .LoadText(1001)
            TabControl1.TabPages(2).Text = .LoadText(1002)
            TabControl1.TabPages(3).Text = .LoadText(1003)

            '===========================================================================
            '// Menüs
            '===========================================================================
            MenuItem1.Text = .LoadText(1020) '"Datei"
            MenuItem3.Text = .LoadText(1021) '"Öffnen"
            MenuItem19.Text = .LoadText(1022) '"Global öffnen"

            MenuItem14.Text = .LoadText(1023) '"Neue Datenbank"
            MenuItem15.Text = .LoadText(1024) '"Einträge übertragen"
            MenuItem16.Text = .LoadText(1025) '"Komprimieren"
            MenuItem17.Text = .LoadText(1026) '"Registrieren"

            MenuItem2.Text = .LoadText(1027) '"Einstellungen"

            MenuItem8.Text = .LoadText(1028) '"Neuer Eintrag"
            MenuItem9.Text = .LoadText(1029) '"Einträge suchen"
            MenuItem11.Text = .LoadText(1030) '"Statistik"

            MenuItem5.Text = .LoadText(1031) '"Bearbeiten"
            MenuItem6.Text = .LoadText(1032) '"Löschen"

            MenuItem4.Text = .LoadText(1033) '"Beenden"

            MenuItem20.Text = .LoadText(1034) '"Info"
            MenuItem21.Text = .LoadText(1035) '"Hilfe"

            MenuItem24.Text = .LoadText(1752)

            '===========================================================================
            '// Toolbar
            '===========================================================================
            ToolBarButton1.ToolTipText = .LoadText(1028) '"Neu"
            ToolBarButton2.ToolTipText = .LoadText(1031) '"Bearbeiten"
            ToolBarButton3.ToolTipText = .LoadText(1033) '"Löschen"

            '===========================================================================
            '// Liste-Header
            '===========================================================================
            AdvList1.HeaderRow(0) = .LoadText(1100) '"ID"
            AdvList1.HeaderRow(1) = .LoadText(1101) '"Icon"
            AdvList1.HeaderRow(2) = .LoadText(1102) '"Nummer"
            AdvList1.HeaderRow(3) = .LoadText(1103) '"Datum"
            AdvList1.HeaderRow(4) = .LoadText(1104) '"Zeit"
            AdvList1.HeaderRow(5) = .LoadText(1105) '"Tiefe"

            '===========================================================================
            '// DetailView Felder
            '===========================================================================
            For x = 1 To 29
                ' Item x gets text id 1199 + x, so items 1 to 29 take ids 1200 to 1228. Item 0
                ' keeps its designer label. This depends on the item order in DetView1.
                DetView1.Items(x).Label = .LoadText(1199 + x)
            Next

            itm = DetView1.Items("Water")
            itm.Clear()
            ' Each of these four lists starts with an empty entry so the field can be left unset,
            ' followed by the localized choices.
            itm.Add("")
            itm.Add(.LoadText(1250))
            itm.Add(.LoadText(1251))
            itm.Add(.LoadText(1252))

            itm = DetView1.Items("Entry")
            itm.Clear()
            itm.Add("")
            itm.Add(.LoadText(1253))
            itm.Add(.LoadText(1254))

            itm = DetView1.Items("Visibility")
            itm.Clear()
            itm.Add("")
            itm.Add(.LoadText(1255))
            itm.Add(.LoadText(1256))
            itm.Add(.LoadText(1257))

            itm = DetView1.Items("Tanktype")
            itm.Clear()
            itm.Add("")
            itm.Add(.LoadText(1258))
            itm.Add(.LoadText(1259))
            itm.Add(.LoadText(1260))

            '===========================================================================
            '// Panels
            '===========================================================================
            '"OK"
            SigOK.Text = .LoadText(1010)
            '"Neuer Eintrag"
            SigNew.Text = .LoadText(1011)
            '"Öffnen"
            ButtonOpen1.Text = .LoadText(1008)
            '"Pfad"
            ListViewOpen.Columns(0).Text = .LoadText(1300)
            '"Datenbank"
            ListViewOpen.Columns(1).Text = .LoadText(1301)
            '"Letzte Änderung"
            ListViewOpen.Columns(2).Text = .LoadText(1302)

            '"Bearbeiten"
            LabelSearch1.Text = .LoadText(1031)
            '"Suchfeld:"
            Label17.Text = .LoadText(1400)
            '"Suchart:"
            Label18.Text = .LoadText(1401)
            '"Suchbegriff:"
            Label19.Text = .LoadText(1402)
            '"Feld auswählen"
            ButtonSearch1.Text = .LoadText(1403)
            '"Suchart auswählen"
            ButtonSearch2.Text = .LoadText(1404)
            '"Abbrechen"
            ButtonSearch3.Text = .LoadText(1007)

            'Suchfeld
            Suchfeld.Items.Clear()
            ' The search field names reuse the DetailView label texts with their colons removed.
            ' The order of these Add calls sets each entry's index in Suchfeld.
            Suchfeld.Items.Add(Replace(.LoadText(1202), ":", ""))
            Suchfeld.Items.Add(Replace(.LoadText(1203), ":", ""))
            Suchfeld.Items.Add(Replace(.LoadText(1204), ":", ""))
            Suchfeld.Items.Add(Replace(.LoadText(1207), ":", ""))
            Suchfeld.Items.Add(.LoadText(1002))
            Suchfeld.Items.Add(Replace(.LoadText(1205), ":", ""))
            Suchfeld.Items.Add(Replace(.LoadText(1206), ":", ""))

            Suchart.Items.Clear()
            ' Twelve search kinds, ids 1405 through 1416 inclusive.
            For x = 1405 To 1416
                Suchart.Items.Add(.LoadText(x))
            Next

            '"Löschen"
            Label1.Text = .LoadText(1033)

            '"Statistik"
            Label2.Text = .LoadText(1500)
            '"Anzahl Tauchgänge:"
            Label3.Text = .LoadText(1501)
            '"Gesamttauchzeit:"
            Label4.Text = .LoadText(1502)
            '"Durchschnittstiefe:"
            Label5.Text = .LoadText(1503)
            '"Durchschnitts-TG:"
            Label6.Text = .LoadText(1504)
            '"Durchschnittszeit:"
            Label7.Text = .LoadText(1505)
            '"Absolute maximale Tiefe:"
            Label8.Text = .LoadText(1506)

            'Tiefenbereich
            ' "TG" is replaced in the designer text, kept from the first call, so each call shows
            ' the current language for Label9 and Label15.
            If Label9Base Is Nothing Then Label9Base = Label9.Text
            If Label15Base Is Nothing Then Label15Base = Label15.Text
            Label9.Text = Replace(Label9Base, "TG", .LoadText(1509))

            'Entried an einem Tauchplatz
            Label10.Text = .LoadText(1510)
            ' Built from Label15's own saved base text, with the same "TG" substitution as Label9.
            Label15.Text = Replace(Label15Base, "TG", .LoadText(1509))

            '"Weiter"
            ButtonStats1.Text = .LoadText(1508)
            '"Abbrechen"
            ButtonStats2.Text = .LoadText(1007)

            'Variable DetView-Felder
            Stats2.Items("Water1").Label = .LoadText(1250) & ":"
            Stats2.Items("Water2").Label = .LoadText(1251) & ":"
            Stats2.Items("Water3").Label = .LoadText(1252) & ":"
            Stats2.Items("Entry1").Label = .LoadText(1253) & ":"
            Stats2.Items("Entry2").Label = .LoadText(1254) & ":"
            Stats2.Items("Rep").Label = .LoadText(1225)
            Stats2.Items("Deco").Label = .LoadText(1223)

            '"Info"
            Label16.Text = .LoadText(1600)
            '"Version:"
            Label20.Text = .LoadText(1601)
            '"Datenbank öffnen"
            ButtonInfo1.Text = .LoadText(1602)
            '"Abbrechen"
            ButtonInfo2.Text = .LoadText(1007)

            TextInfo1.Text = .LoadText(1603)
            TextInfo2.Text = .LoadText(1604)

            '"Registrieren"
            Label31.Text = .LoadText(1026)

            '"Einstellungen"
            Label30.Text = .LoadText(1700)

            '"Standart Suche:"
            Label28.Text = .LoadText(1704)
            ' Three entries in the first options list and two in the second, both cleared before
            ' filling.
            ComboOptions1.Items.Clear()
            ComboOptions1.Items.Add(.LoadText(1701))
            ComboOptions1.Items.Add(.LoadText(1702))
            ComboOptions1.Items.Add(.LoadText(1703))

            ComboOptions2.Items.Clear()
            ComboOptions2.Items.Add(.LoadText(1705))
            ComboOptions2.Items.Add(.LoadText(1706))

            '"Speichern"
            ButtonOptions1.Text = .LoadText(1010)
            '"Abbrechen"
            ButtonOptions2.Text = .LoadText(1007)

            chkOptions1.Text = .LoadText(1707)
            chkOptions2.Text = .LoadText(1708)

            '"Einheiten"
            Label34.Text = .LoadText(1034)
            '"Metrische Einheiten"
            ButtonUnits1.Text = .LoadText(1750)
            '"Imperiale Einheiten"
            ButtonUnits2.Text = .LoadText(1751)
            '"Abbrechen"
            ButtonUnits3.Text = .LoadText(1007)

            '"Abbrechen"
            btnNitrox1.Text = .LoadText(1007)
            '"Einheiten ändern"
            btnNitrox2.Text = .LoadText(1751)

            '"Eigenschaften"
            Label29.Text = .LoadText(1752)

            '"Minimale Nitrox-Einheit: (x 0,1%)"
            Label35.Text = .LoadText(1753)

        End With

    End Sub

#End Region

    ''' <summary>
    ''' Lists the database's tables and counts matches against four expected names. It returns True
    ''' only when all four are present; other tables do not matter. On failure it clears
    ''' Logbook.LogFile and Reg.LogFile, closes the database and shows a message, so the caller only
    ''' has to check the result.
    ''' </summary>
    Private Function IsAlrevoDB() As Boolean

        Dim countTables As Integer = 0
        Dim dbName As String

        'We need to check four tables
        Logbook.LoadData("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='TABLE'")
        While Logbook.LogReader.Read
            dbName = Logbook.LogReader(0).ToString
            If dbName = "Logbook" Then
                countTables += 1
            ElseIf dbName = "Equipment" Then
                countTables += 1
            ElseIf dbName = "Personal" Then
                countTables += 1
            ElseIf dbName = "DBInfo" Then
                countTables += 1
            End If
        End While
        If countTables = 4 Then
            Return True
        Else
            Logbook.LogFile = ""
            Logbook.CloseDB()
            Reg.LogFile = ""
            MsgBox("Unknown Database Format!", MsgBoxStyle.Exclamation, "Diving Log")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the rows of SQLstr into AdvList1 and selects one, but only while the Logbook
    ''' connection is open. SelID is an index into AdvList1.DataRows, not a record ID, and -1 means
    ''' the last row. The default lists every Logbook row ordered by Number.
    ''' </summary>
    Private Sub TGListe(Optional ByVal SQLstr As String = "SELECT * FROM Logbook ORDER BY Number", Optional ByVal SelID As Integer = -1)

        Dim errMsg As String
        Dim Errnr As Integer
        Dim mapFields() As String = New String(7) {}
        Dim rowValues() As String = New String(7) {}


        If Logbook.ConnState = ConnectionState.Open Then

            Logbook.LoadData(SQLstr)

            Errnr = 0
            errMsg = ""
            ' Icon values are passed as text: "3" and "4" at normal DPI, replaced by "8" and "9"
            ' at 192 dpi.
            Dim IcoGrau As String = "3"
            Dim IcoRot As String = "4"
            mapFields(0) = "ID"
            mapFields(1) = "Icon"
            mapFields(2) = "Nr"
            mapFields(3) = "Datum"
            mapFields(4) = "Zeit"
            mapFields(5) = "Tiefe"
            mapFields(6) = "Ort"
            mapFields(7) = "Platz"

            'high resolution
            If formGraphics.DpiX = 192 Then
                IcoGrau = "8"
                IcoRot = "9"
            End If

            ' The eight names in mapFields line up with rowValues indexes 0 to 7. Changing a
            ' column means changing both arrays at the same index.
            Dim rowMapping As Mapping = New Resco.Controls.AdvancedList.Mapping(mapFields)

            ' BeginInit and EndInit bracket the clearing and bulk adding of rows.
            AdvList1.BeginInit()

            AdvList1.DataRows.Clear()

            If Not Logbook.LogReader.IsClosed Then
                Do While Logbook.LogReader.Read
                    ' A failing row, for example one whose Divedate DateTime.Parse cannot read, is
                    ' skipped. The loop keeps going, counting failures and keeping only the last
                    ' message. With three bad rows the box shows "3: " followed by the last error.
                    Try
                        rowValues(0) = Logbook.LogReader("ID").ToString
                        ' IcoGrau for rows with an empty Profile, IcoRot for rows with one.
                        If NullCheck(Logbook.LogReader("Profile"), FTyp.Text).ToString = "" Then
                            rowValues(1) = IcoGrau
                        Else
                            rowValues(1) = IcoRot
                        End If
                        rowValues(2) = NullCheck(Logbook.LogReader("Number"), FTyp.Text).ToString
                        ' Re-formats the stored date with the current culture's short date pattern
                        ' "d".
                        rowValues(3) = DateTime.Parse(Logbook.LogReader("Divedate").ToString).ToString("d")
                        rowValues(4) = NullCheck(Logbook.LogReader("Divetime"), FTyp.Text).ToString
                        If Units.UnitFeet = False Then
                            rowValues(5) = NullCheck(Logbook.LogReader("Depth"), FTyp.Text).ToString
                        Else
                            ' With Units.UnitFeet set, the stored depth is converted through
                            ' Units.impConv using MeterToFeet before display.
                            rowValues(5) = Units.impConv(NullCheck(Logbook.LogReader("Depth"), FTyp.Text), impConvert.MeterToFeet, 1, False).ToString
                        End If
                        rowValues(6) = NullCheck(Logbook.LogReader("City"), FTyp.Text).ToString
                        rowValues(7) = NullCheck(Logbook.LogReader("Place"), FTyp.Text).ToString
                        Dim row As Resco.Controls.AdvancedList.Row = New Resco.Controls.AdvancedList.Row(CType(3, Byte), CType(2, Byte), rowValues, rowMapping)
                        AdvList1.DataRows.Add(row)
                    Catch ex As Exception
                        Errnr = Errnr + 1
                        errMsg = ex.Message
                    End Try
                Loop
            End If

            AdvList1.EndInit()
            'wenn beim einlesen Fehler dann Meldung anzeigen
            If Errnr > 0 Then
                MsgBox(Errnr & ": " & errMsg, MsgBoxStyle.Critical)
            End If

            Try
                ' -1 becomes the last index. With 10 rows it is 9. With an empty list it is -1, so
                ' DataRows(-1) throws and the fallback selects nothing. An out-of-range SelID such
                ' as 15 also throws and falls back to row 0.
                If SelID = -1 Then SelID = AdvList1.DataRows.Count - 1
                AdvList1.SelectedRow = AdvList1.DataRows(SelID)
            Catch ex As Exception
                If AdvList1.DataRows.Count > 0 Then AdvList1.SelectedRow = AdvList1.DataRows(0)
            End Try

        End If


    End Sub

End Class
End Namespace
