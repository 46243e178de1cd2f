' Prepares the main form of a dive logbook application. It starts a splash screen, fills the
' detail-view combo boxes, lays out the full-screen panels for the display DPI, applies language
' texts, and loads the dive list. FillNumericDropdowns reads the Units flags. AutoComplete and
' LoadDiveList both read from LogDB, so the database must be open before either runs. Translate
' pulls every caption from lngDLL by numeric ID. Detail-view fields are looked up by item name
' throughout, so renaming an item in the designer breaks these lookups.
Imports System.Data.SQLite
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Imports System.Collections.Generic

Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Globals "
    ''' <summary>
    ''' Holds Label9's text as it was at the first Translate call, still containing the "TG"
    ''' placeholder. Later calls substitute into this copy rather than into text that was already
    ''' replaced.
    ''' </summary>
    Private Label9Base As String
    Private Label15Base As String


#End Region

#Region " Windows Form Designer generated code "


    ''' <summary>
    ''' The splash form runs its own message loop on a second thread while Form1 is constructed and
    ''' run on the main thread, so the splash stays responsive during the form's startup work.
    ''' </summary>
    Shared Sub Main()
        dim ts as New ThreadStart(AddressOf StartSplash)
        dim t as New Thread(ts)
        t.Start
        MainWindow = new Form1()
        Application.Run(MainWindow)
    End Sub

    ''' <summary>
    ''' Runs on the thread created in Main; Application.Run blocks this thread until the splash form
    ''' closes.
    ''' </summary>
    Shared Sub StartSplash()
        Splash = new Splashscreen()
        Application.Run(Splash)
    End Sub

    ''' <summary>
    ''' Rebuilds the tank size, weight and start/end pressure combos for the current unit flags.
    ''' Each combo is cleared before filling, so calling this again after a unit change replaces the
    ''' entries instead of appending to them.
    ''' </summary>
    Private Sub FillNumericDropdowns()
        Dim TankSize As Resco.Controls.DetailView.ItemComboBox
        Dim Weight As Resco.Controls.DetailView.ItemComboBox
        Dim CoinPresS As Resco.Controls.DetailView.ItemComboBox
        Dim CoinPresE As Resco.Controls.DetailView.ItemComboBox
        Dim i As Integer

        TankSize = DetView1.Items("Tanksize")
        TankSize.Clear()
        ' When UnitCuft is False, the shorter second list of six sizes is used instead of the
        ' nine-entry list.
        If Units.UnitCuft Then
            TankSize.Add("6")
            TankSize.Add("13")
            TankSize.Add("19")
            TankSize.Add("30")
            TankSize.Add("40")
            TankSize.Add("50")
            TankSize.Add("63")
            TankSize.Add("80")
            TankSize.Add("100")
        Else
            TankSize.Add("4")
            TankSize.Add("8")
            TankSize.Add("10")
            TankSize.Add("12")
            TankSize.Add("15")
            TankSize.Add("18")
        End If
        
        Weight = DetView1.Items("Weight")
        Weight.Clear()
        ' The weight choices are Integers from 1 to 30 when UnitLbs is set, otherwise from 1 to
        ' 15.
        If Units.UnitLbs Then
            For i=1 To 30
                Weight.Add(i)
            Next
        Else
            For i=1 To 15
                Weight.Add(i)
            Next
        End If

        ' With UnitPsi the start pressure runs 1500..4000 in steps of 100 (26 entries) and the end
        ' pressure 0..2000 (21 entries). Otherwise the start runs 100..300 in steps of 10 (21
        ' entries) and the end 0..150 (16 entries).
        If Units.UnitPsi Then
            CoinPresS = DetView1.Items("PresS")
            CoinPresS.Clear
            For i=1500 To 4000 step 100
                CoinPresS.Add(i)
            Next
            CoinPresE = DetView1.Items("PresE")
            CoinPresE.Clear
            For i=0 To 2000 Step 100
                CoinPresE.Add(i)
            Next
        Else
            CoinPresS = DetView1.Items("PresS")
            CoinPresS.Clear
            For i=100 To 300 Step 10
                CoinPresS.Add(i)
            Next
            CoinPresE = DetView1.Items("PresE")
            CoinPresE.Clear
            For i=0 To 150 Step 10
                CoinPresE.Add(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refills the autocomplete combos from values already stored in the logbook database. Country,
    ''' City, Place and Buddy receive Logbook objects, while the remaining four combos receive plain
    ''' strings.
    ''' </summary>
    Private Sub AutoComplete()
        Dim val As String
        Dim country As Logbook.Country
        Dim citys As Logbook.City
        Dim place As Logbook.Place
        Dim buddys As Logbook.BuddyGroup
        Dim CountryBox As Resco.Controls.DetailView.ItemComboBox
        Dim PlaceBox As Resco.Controls.DetailView.ItemComboBox
        Dim CityBox As Resco.Controls.DetailView.ItemComboBox
        Dim BuddyBox As Resco.Controls.DetailView.ItemComboBox
        
        ' A new Collections instance is built on each call from LogDB and its open state,
        ' replacing whatever LogLists held before, so the lists reflect the database at the time
        ' of the call.
        LogLists = new Logbook.Collections(LogDB.IsOpen, LogDB)
        
        CountryBox = DetView1.Items("Country")
        CountryBox.Clear
        For Each country In LogLists.GetCountryList
            CountryBox.Add(country)
        Next

        CityBox =DetView1.Items("City")
        CityBox.Clear
        For Each citys In LogLists.GetCityList
            CityBox.Add(citys)
        Next
        
        PlaceBox =DetView1.Items("Place")
        PlaceBox.Clear
        For Each place In LogLists.GetPlaceList
            PlaceBox.Add(place)
        Next
        
        BuddyBox =DetView1.Items("Buddy")
        BuddyBox.Clear
        For Each buddys In LogLists.GetBuddyList
            BuddyBox.Add(buddys)
        Next

        Dim combo As Resco.Controls.DetailView.ItemComboBox

        combo = DetView1.Items("Weather")
        combo.Clear
        For Each val In LogLists.GetWeatherList
            combo.Add(val)
        Next

        combo = DetView1.Items("Divesuit")
        combo.Clear
        For Each val In LogLists.GetDivesuitList
            combo.Add(val)
        Next

        combo = DetView1.Items("Altitude")
        combo.Clear
        For Each val In LogLists.GetAltitudeList
            combo.Add(val)
        Next

        combo = DetView1.Items("Computer")
        combo.Clear
        For Each val In LogLists.GetComputerList
            combo.Add(val)
        Next
    End Sub

    ''' <summary>
    ''' Sizes every panel to the form's full client area at position 0,0 and anchors its buttons to
    ''' the bottom edge with a margin i. The panels overlap completely, so whichever is visible
    ''' covers the others.
    ''' </summary>
    Private Sub InitPanels()
        Dim i As Integer
        
        ' The margin is 8 at 96 DPI and 16 at 192 DPI. At any other DPI, i keeps its default of 0
        ' and controls sit flush against the edges.
        If formGraphics.DpiX  = 96 Then
            i = 8
        ElseIf formGraphics.DpiX = 192 Then
            i = 16
        End If

        'Panel Statistics
        PanelStats.Left = 0
        PanelStats.Top = 0
        PanelStats.Width = Me.ClientSize.Width
        PanelStats.Height = Me.ClientSize.Height
        ButtonStats1.Left = i
        ' Bottom anchoring: with a client height of 268, a button height of 20 and i = 8, Top =
        ' 268 - 20 - 8 = 240.
        ButtonStats1.Top = PanelStats.ClientSize.Height - ButtonStats1.Height - i
        ButtonStats2.Left = PanelStats.ClientSize.Width - ButtonStats2.Width - i
        ButtonStats2.Top = PanelStats.ClientSize.Height - ButtonStats2.Height - i
        StatCmd1.Left = PanelStats.ClientSize.Width - StatCmd1.Width - i
        StatCmd2.Left = PanelStats.ClientSize.Width - StatCmd2.Width - i
        StatCmd3.Left = PanelStats.ClientSize.Width - StatCmd3.Width - i
        StatCmd4.Left = PanelStats.ClientSize.Width - StatCmd4.Width - i
        Stats2.Width = PanelStats.ClientSize.Width - (2 * i)
        ' Stats2 stretches down to one margin above the bottom buttons, so ButtonStats1.Top must
        ' be set before this line.
        Stats2.Height = ButtonStats1.Top - Stats2.Top - i
        PanelSearch.Left = 0
        PanelSearch.Top = 0
        PanelSearch.Width = Me.ClientSize.Width
        PanelSearch.Height = Me.ClientSize.Height
        ButtonSearch3.Top = PanelSearch.ClientSize.Height - ButtonSearch3.Height - i
        PanelInfo.Left = 0
        PanelInfo.Top = 0
        PanelInfo.Width = Me.ClientSize.Width
        PanelInfo.Height = Me.ClientSize.Height
        ButtonInfo2.Top = PanelInfo.ClientSize.Height - ButtonInfo2.Height - i
        
        'Get current Version and store in GLOBALS
        Dim vs As Version
        ' Only Major.Minor.Build is shown and stored in Reg.Version; the revision part of the
        ' assembly version is dropped.
        vs = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Label27.Text = vs.Major & "." & vs.Minor & "." & vs.Build
        Reg.Version = Label27.Text

        Reg.CFVersion = Environment.Version.ToString

        'Panel Open
        PanelOpen.Left = 0
        PanelOpen.Top = 0
        PanelOpen.Width = Me.ClientSize.Width
        PanelOpen.Height = Me.ClientSize.Height
        PfadTxt.Left = 2
        PfadTxt.Top = 2
        ' The path box and the button share one row with 2-pixel gaps. With a client width of 240
        ' and a button width of 50, the text box spans 2..186 and the button spans 188..238.
        PfadTxt.Width = PanelOpen.ClientSize.Width - ButtonOpen1.Width - 6
        ButtonOpen1.Left = PfadTxt.Width + 4
        ButtonOpen1.Top = 2
        ListViewOpen.Left = 0
        ' The file list starts 4 pixels below the top of the path box and takes all remaining
        ' height.
        ListViewOpen.Top = PfadTxt.Height + 4
        ListViewOpen.Width = PanelOpen.ClientSize.Width
        ListViewOpen.Height = PanelOpen.ClientSize.Height - ListViewOpen.Top

        'Panel Options
        PanelOptions.Left = 0
        PanelOptions.Top = 0
        PanelOptions.Width = Me.ClientSize.Width
        PanelOptions.Height = Me.ClientSize.Height
        ButtonOptions1.Top = PanelOptions.ClientSize.Height - ButtonOptions1.Height - i
        ButtonOptions2.Top = PanelOptions.ClientSize.Height - ButtonOptions2.Height - i

        'Panel Units
        PanelUnits.Left = 0
        PanelUnits.Top = 0
        PanelUnits.Width = Me.ClientSize.Width
        PanelUnits.Height = Me.ClientSize.Height
        ButtonUnits3.Top = PanelUnits.ClientSize.Height - ButtonUnits3.Height - i

        'Panel Nitrox
        PanelNitrox.Left = 0
        PanelNitrox.Top = 0
        PanelNitrox.Width = Me.ClientSize.Width
        PanelNitrox.Height = Me.ClientSize.Height
        btnNitrox1.Top = PanelNitrox.ClientSize.Height - btnNitrox1.Height - i

    End Sub

    ''' <summary>
    ''' Sets every visible caption from lngDLL using numeric text IDs. Combo and list items are
    ''' cleared before being re-added, so it can be called again after a language change without
    ''' duplicating entries.
    ''' </summary>
    Private Sub Translate()
        

        With lngDLL
            TabControl1.TabPages.Item(0).Text = .LoadText(1000) 'Logbuch
            TabControl1.TabPages.Item(1).Text = .LoadText(1001) 'Statistics
            TabControl1.TabPages.Item(2).Text = .LoadText(1002) 'Info
            TabControl1.TabPages.Item(3).Text = .LoadText(1003) 'Options
            'Translations of Menuentries
            MenuItem1.Text = .LoadText(1020) 'Datei
            MenuItem3.Text = .LoadText(1021) 'Über
            MenuItem19.Text = .LoadText(1022) 'Versionsinfo
            MenuItem14.Text = .LoadText(1023) 'Neu
            MenuItem15.Text = .LoadText(1024) 'Öffnen
            MenuItem16.Text = .LoadText(1025) 'Speichern
            MenuItem17.Text = .LoadText(1026) 'Drucken
            MenuItem2.Text = .LoadText(1027) 'Logbuch
            MenuItem8.Text = .LoadText(1028) 'Neuer Eintrag
            MenuItem9.Text = .LoadText(1029) 'Suchen...
            MenuItem11.Text = .LoadText(1030) 'Alle anzeigen
            MenuItem5.Text = .LoadText(1031) 'Einsteigen
            MenuItem6.Text = .LoadText(1032) 'Autoscroll
            MenuItem4.Text = .LoadText(1033) 'Optionen
            MenuItem20.Text = .LoadText(1034) 'Installation
            MenuItem21.Text = .LoadText(1035) 'Einheiten
            MenuItem24.Text = .LoadText(1752) 'Nitrox
            'Toolbar buttons
            ToolBarButton1.ToolTipText = .LoadText(1028)
            ToolBarButton2.ToolTipText = .LoadText(1031)
            ToolBarButton3.ToolTipText = .LoadText(1033)
            'Translate of Listview
            AdvList1.HeaderRow.Value(0) = .LoadText(1100)
            AdvList1.HeaderRow.Value(1) = .LoadText(1101)
            AdvList1.HeaderRow.Value(2) = .LoadText(1102)
            AdvList1.HeaderRow.Value(3) = .LoadText(1103)
            AdvList1.HeaderRow.Value(4) = .LoadText(1104)
            AdvList1.HeaderRow.Value(5) = .LoadText(1105)

            'Translate Detailview
            Dim i As Integer
            ' Detail-view items 1 to 30 take text IDs 1200 to 1229 (1199 + i), so the order of
            ' items in DetView1 must match the order of those texts.
            For i = 1 To 30
                DetView1.Items.Item(i).Label = .LoadText(1199 + i)
            Next

            Dim combo As Resco.Controls.DetailView.ItemComboBox
            ' Each fixed-choice combo starts with an empty entry so a field can be left unset; the
            ' translated choices follow at indexes 1 and up.
            combo = DetView1.Items.Item("Water")
            combo.Clear()
            combo.Add("")
            combo.Add(.LoadText(1250))
            combo.Add(.LoadText(1251))
            combo.Add(.LoadText(1252))

            combo = DetView1.Items.Item("Entry")
            combo.Clear()
            combo.Add("")
            combo.Add(.LoadText(1253))
            combo.Add(.LoadText(1254))

            combo = DetView1.Items.Item("Visibility")
            combo.Clear()
            combo.Add("")
            combo.Add(.LoadText(1255))
            combo.Add(.LoadText(1256))
            combo.Add(.LoadText(1257))

            combo = DetView1.Items.Item("Tanktype")
            combo.Clear()
            combo.Add("")
            combo.Add(.LoadText(1258))
            combo.Add(.LoadText(1259))
            combo.Add(.LoadText(1260))

            'Translates the buttons
            SigOK.Text = .LoadText(1010)
            SigNew.Text = .LoadText(1011)
            ButtonOpen1.Text = .LoadText(1008)
            ListViewOpen.Columns(0).Text = .LoadText(1300)
            ListViewOpen.Columns(1).Text = .LoadText(1301)
            ListViewOpen.Columns(2).Text = .LoadText(1302)
            'Translates Suchen...
            LabelSearch1.Text = .LoadText(1031)
            Label17.Text = .LoadText(1400)
            Label18.Text = .LoadText(1401)
            Label19.Text = .LoadText(1402)
            ButtonSearch1.Text = .LoadText(1403)
            ButtonSearch2.Text = .LoadText(1404)
            ButtonSearch3.Text = .LoadText(1007)
            Dim strar As String
            ' The search field list reuses detail-view labels with every colon removed, in a fixed
            ' order. Each entry's position is its index in the list, so reordering these lines
            ' changes which index each choice has.
            Suchfeld.Items.Clear()
            strar = Replace(.LoadText(1203), ":", "")
            Suchfeld.Items.Add(strar)
            strar = Replace(.LoadText(1204), ":", "")
            Suchfeld.Items.Add(strar)
            strar = Replace(.LoadText(1205), ":", "")
            Suchfeld.Items.Add(strar)
            strar = Replace(.LoadText(1208), ":", "")
            Suchfeld.Items.Add(strar)
            ' The Info tab title (1002) is added unchanged at position 4, between the entries
            ' built from texts 1208 and 1206.
            Suchfeld.Items.Add(.LoadText(1002))
            strar = Replace(.LoadText(1206), ":", "")
            Suchfeld.Items.Add(strar)
            strar = Replace(.LoadText(1207), ":", "")
            Suchfeld.Items.Add(strar)
            Suchart.Items.Clear()
            ' Twelve search modes, text IDs 1405 through 1416.
            For i = 1405 To 1416
                Suchart.Items.Add(.LoadText(i))
            Next
            'Info
            Label1.Text = .LoadText(1033) 'Optionen
            'Statistics
            Label2.Text = .LoadText(1500)
            Label3.Text = .LoadText(1501)
            Label4.Text = .LoadText(1502)
            Label5.Text = .LoadText(1503)
            Label6.Text = .LoadText(1504)
            Label7.Text = .LoadText(1505)
            Label8.Text = .LoadText(1506)
            ' "TG" is replaced in the label's designer text, kept from the first call, so each
            ' call shows the current language for Label9 and Label15.
            If Label9Base Is Nothing Then Label9Base = Label9.Text
            If Label15Base Is Nothing Then Label15Base = Label15.Text
            Label9.Text = Replace(Label9Base, "TG", .LoadText(1509))
            Label10.Text = .LoadText(1510)
            Label15.Text = Replace(Label15Base, "TG", .LoadText(1509))
            ButtonStats1.Text = .LoadText(1508)
            ButtonStats2.Text = .LoadText(1007)
            ' The statistics rows reuse the water and entry choice texts from the detail combos
            ' and add a colon to each.
            Stats2.Items("Water1").Label = .LoadText(1250) & ":"
            Stats2.Items("Water2").Label = .LoadText(1251) & ":"
            Stats2.Items("Water3").Label = .LoadText(1252) & ":"
            Stats2.Items("Entry1").Label = .LoadText(1253) & ":"
            Stats2.Items("Entry2").Label = .LoadText(1254) & ":"
            Stats2.Items("Rep").Label = .LoadText(1226)
            Stats2.Items("Deco").Label = .LoadText(1224)

            'Info
            Label16.Text = .LoadText(1600)
            Label20.Text = .LoadText(1601)
            ButtonInfo1.Text = .LoadText(1602)
            ButtonInfo2.Text = .LoadText(1007)
            TextInfo1.Text = .LoadText(1603)
            TextInfo2.Text = .LoadText(1604)
            Label31.Text = .LoadText(1026) 'Drucken

            'Translate Options
            Label30.Text = .LoadText(1700) 'Sprache
            Label28.Text = .LoadText(1704) 'Sicherung
            ComboOptions1.Items.Clear()
            ComboOptions1.Items.Add(.LoadText(1701)) 'Deutsch
            ComboOptions1.Items.Add(.LoadText(1702)) 'Englisch
            ComboOptions1.Items.Add(.LoadText(1703)) 'fremd
            ComboOptions2.Items.Clear()
            ComboOptions2.Items.Add(.LoadText(1705)) 'aktuell
            ComboOptions2.Items.Add(.LoadText(1706)) 'historisch
            ButtonOptions1.Text = .LoadText(1010)
            ButtonOptions2.Text = .LoadText(1007)
            chkOptions1.Text = .LoadText(1707)
            chkOptions2.Text = .LoadText(1708)

            'Translate Units
            Label34.Text = .LoadText(1034) 'Installation
            ButtonUnits1.Text = .LoadText(1750)
            ButtonUnits2.Text = .LoadText(1751)
            ButtonUnits3.Text = .LoadText(1007)
            btnNitrox1.Text = .LoadText(1007)
            btnNitrox2.Text = .LoadText(1751)
            Label29.Text = .LoadText(1752) 'Nitrox

            'Translate Registrierung
            Label35.Text = .LoadText(1753)
        End With

    End Sub

    ''' <summary>
    ''' Runs SQLstr against LogDB (by default, every dive ordered by number) and rebuilds AdvList1
    ''' from the resulting table. SelID is a row position in the list, not a database ID; -1 selects
    ''' the last row.
    ''' </summary>
    Private Sub LoadDiveList(Optional ByVal SQLstr As String = "", Optional ByVal SelID As Integer = -1)
        Dim z As Integer
        Dim f As String
        Dim value(7) As String
        Dim value2(7) As String
        Dim zi As Integer = 0
        Dim tann, icoID As String
        Dim oRow As Resco.Controls.AdvancedList.Row
        Dim oKeys As Resco.Controls.AdvancedList.Mapping
        Dim RowDelegate As DataRow
        Dim LimitDemo As Boolean = False

        z = 0
        f = ""
        ' tann and icoID are the values placed in the Icon column, chosen by whether the dive has
        ' a profile. The 192 DPI branch switches them to a second pair.
        tann = "3"
        icoID = "4"
        If SQLstr = "" Then SQLstr = "SELECT ID, Profile, Number, Divedate, Divetime, Depth, City, Place FROM Logbook ORDER BY Number"
        LogDB.LoadData(SQLstr, "Logbook")

        ' In demo state, a table with more than 10 rows is capped to its first 10 listed dives.
        ' The notice is shown only while DemoMsg is False, and DemoMsg is then set, so it appears
        ' once.
        If CheckCode.Status = RegCode.SoftState.Demo Then
            If LogDB.DBTable.Rows.Count > 10 Then
                LimitDemo = True
                If DemoMsg = False Then
                    DemoMsg = True
                    MsgBox(lngDLL.LoadText(1305), MsgBoxStyle.Exclamation, lngDLL.ProgTitle)
                End If
            End If
        End If

        value(0) = "ID"
        value(1) = "Icon"
        value(2) = "Nr"
        value(3) = "Datum"
        value(4) = "Zeit"
        value(5) = "Tiefe"
        value(6) = "Ort"
        value(7) = "Platz"
        If formGraphics.DpiX = 192 Then
            tann = "8"
            icoID = "9"
        End If
        ' The mapping names the eight columns in the same order as value2, so each value2 index
        ' feeds the column named at that index in value.
        oKeys = New Resco.Controls.AdvancedList.Mapping(value)

        ' BeginInit/EndInit wrap the clear and re-add so the list is refreshed once rather than
        ' after every added row.
        AdvList1.BeginInit()
        AdvList1.DataRows.Clear()
        For Each RowDelegate In LogDB.DBTable.Rows
            Try
                value2(0) = RowDelegate.Item("ID").ToString
                ' A dive whose Profile is empty after NullCheck gets tann; any non-empty profile
                ' gets icoID.
                If Alrevo.Main.NullCheck(RowDelegate.Item("Profile"), FTyp.Text).ToString = "" Then
                    value2(1) = tann
                Else
                    value2(1) = icoID
                End If
                value2(2) = Alrevo.Main.NullCheck(RowDelegate.Item("Number"), FTyp.Text).ToString
                ' The date is reformatted as a short date in the current culture. An unparsable
                ' date throws, which sends the row to the Catch block so it is not added.
                value2(3) = DateTime.Parse(RowDelegate.Item("Divedate").ToString).ToString("d")
                value2(4) = Alrevo.Main.NullCheck(RowDelegate.Item("Divetime"), FTyp.Text).ToString
                If Units.UnitFeet = False Then
                    value2(5) = Alrevo.Main.NullCheck(RowDelegate.Item("Depth"), FTyp.Text).ToString
                Else
                    ' In feet mode the stored depth is converted with MeterToFeet, so the database
                    ' value is used as meters.
                    value2(5) = Units.impConv(Alrevo.Main.NullCheck(RowDelegate.Item("Depth"), FTyp.Text), ImperialConvert.impConvert.MeterToFeet, 1, False).ToString
                End If
                value2(6) = Alrevo.Main.NullCheck(RowDelegate.Item("City"), FTyp.Text).ToString
                value2(7) = Alrevo.Main.NullCheck(RowDelegate.Item("Place"), FTyp.Text).ToString
                oRow = New Resco.Controls.AdvancedList.Row(3, 2, value2, oKeys)
                AdvList1.DataRows.Add(oRow)
                zi = zi + 1
                If LimitDemo = True Then
                    ' zi counts only rows that were added without error, so in demo mode the list
                    ' holds 10 good rows even if earlier rows failed.
                    If zi = 10 Then
                        Exit For
                    End If
                End If

            Catch x As Exception
                ' z counts failed rows, but f keeps only the last message. value2 is reused across
                ' rows, so a failure before Number is set reports the previous row's number.
                z = z + 1
                f = x.Message & " at dive " & value2(2)
            End Try
        Next
        AdvList1.EndInit()

        If z > 0 Then 
            MsgBox(z & " errors in dive list: " & f,MsgBoxStyle.Critical)
        End If

        ' With 5 rows and SelID = -1, row 4 is selected. An out-of-range SelID throws and falls
        ' back to row 0. With no rows, both paths leave the selection unchanged.
        Try
            If SelID = -1 Then
                SelID = AdvList1.DataRows.Count - 1
            End If
            AdvList1.SelectedRow = AdvList1.DataRows(SelID)
        Catch
            If AdvList1.DataRows.Count > 0 Then
                AdvList1.SelectedRow = AdvList1.DataRows(0)
            End If
        End Try


    End Sub

#End Region

End Class
End Namespace
