' Settings window that loads stored options into its controls when it opens, lets the user edit
' them on pages picked from a navigation list, and writes them back when OK is pressed. The Loaded
' handler fixes the order: localize the captions, build the navigation list, fill the fixed combo
' lists, then LoadSettings, which selects many entries by index and so needs those lists to exist
' first. Background, accent colour and theme choices are pushed to MainForm and the application
' resources as soon as they are picked, while most other values reach the store only in
' SaveSettings. Small private item classes back the dive-list columns, the language list and the
' widget lists, and sidebar entries are cloned from one tree into another. The equipment reminder
' interval and the data folder are saved as soon as they change, outside the OK path.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alrevo.Controls
Imports Microsoft.WindowsAPICodePack.Shell

Namespace Alrevo
Public Class frmSettings

#Region "Declarations"

    ''' <summary>
    ''' Page shown when the window loads. LoadMenu applies it to lstNav, and lstNav_SelectionChanged
    ''' writes the chosen index back, so a caller can read the last page through ListIndex after the
    ''' window closes. It is an Integer so it can be given straight to SelectedIndex.
    ''' </summary>
    Private m_ListIndex As Integer = 0

    ''' <summary>
    ''' The values follow the order in which LoadMenu adds the navigation entries, so Units is 0 and
    ''' Proxy is 8. The file-type page, which LoadMenu adds at index 9 only on some systems, has no
    ''' member here. Reordering either side changes which page a ListIndex value opens.
    ''' </summary>
    Enum eListIndex
        Units
        Appearance
        Autostart
        Sidebar
        Divelist
        Logbook
        Widgets
        Folders
        Proxy
    End Enum

    ''' <summary>
    ''' Setting this before the window loads chooses the start page, because m_ListIndex is applied
    ''' to lstNav only inside LoadMenu during Loaded. Setting it later changes only the field and
    ''' does not move the current selection.
    ''' </summary>
    Public Property ListIndex As eListIndex
        Set(value As eListIndex)
            m_ListIndex = value
        End Set
        Get
            Return CType(m_ListIndex, eListIndex)
        End Get
    End Property

    ' Kann in Optionen oder Darstellung geändert werden
    Private DefaultAccentColor As Color = Color.FromArgb(255, 64, 131, 178)
    ''' <summary>
    ''' Opaque default colours, used in two places: as the GetString fallbacks in LoadSettings,
    ''' after conversion through ColorToArgb, and by btnDefaultAppearance_Click. Changing them
    ''' changes both what a missing key resolves to and what the reset button applies.
    ''' </summary>
    Private DefaultBackgroundColor As Color = Color.FromArgb(255, 211, 211, 211)

#End Region


#Region "Form"

    ''' <summary>
    ''' Window loaded
    ''' </summary>
    Private Sub frmSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' ModifyFor10 runs first so the toggle styles are in place before any values are loaded.
        ' Translate must run before LoadSettings, because LoadSettings may replace
        ' lnkSelImage.Text with a file name and LoadDiveList needs the cmbSortOrder entries that
        ' Translate adds. LoadComboItems must also run before LoadSettings, because the stored
        ' values are applied as positions in those lists.
        If Tools.SystemTools.RunsOnWin10() Then ModifyFor10()
        Translate()
        LoadMenu()
        LoadComboItems()
        LoadSettings()

    End Sub

    ''' <summary>
    ''' Gives focus back to the main window however the dialog closes: through OK, Cancel or the
    ''' title bar.
    ''' </summary>
    Private Sub frmSettings_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        MainForm.Focus()

    End Sub

    ''' <summary>
    ''' UI mit aktueller Sprache versehen
    ''' </summary>
    Private Sub Translate()

        ' Every caption comes from lngDLL.LoadText by a numeric id. The ids are fixed keys into
        ' the language texts, so the same id, such as 20048 for both default buttons, shows the
        ' same text in each place that uses it.
        With lngDLL

            Title = .LoadText(7000)

            btnOK.Content = .LoadText(7065)                                                     '&OK
            btnCancel.Content = .LoadText(7066)                                                 'Abbrechen

            ' Units / Language
            lblLanguage.Text = .LoadText(7091)                                                  'Sprache
            ' The plain caption is also kept in Tag. cmbLanguage_SelectionChanged rebuilds the
            ' label from Tag with a debug suffix, so the suffix is replaced on each language
            ' change rather than added again.
            lblLanguage.Tag = .LoadText(7091)
            lblUnitSpeed.Text = .LoadText(7119)                                                 'Geschwindigkeit
            lblUnitFeet.Text = .LoadText(7069)                                                  'Höhen und Tiefen
            lblUnitPsi.Text = .LoadText(7070)                                                   'Druck (PSI/BAR)
            lblUnitLbs.Text = .LoadText(7071)                                                   'Gewicht (Pound)
            lblUnitFahrenh.Text = .LoadText(7072)                                               'Temperatur
            lblUnitCuft.Text = .LoadText(7073)                                                  'Volumen
            optUnitFeet1.Content = .LoadText(7074)                                              'Ft
            optUnitFeet2.Content = .LoadText(7075)                                              'M
            optUnitPsi1.Content = .LoadText(7076)                                               'Metrisch
            optUnitPsi2.Content = .LoadText(7077)                                               'Imperial
            optUnitLbs1.Content = .LoadText(7078)                                               'kg
            optUnitLbs2.Content = .LoadText(7079)                                               'Lbs
            optUnitFahrenh1.Content = .LoadText(7080)                                           '°C
            optUnitFahrenh2.Content = .LoadText(7081)                                           '°F
            optUnitCuft1.Content = .LoadText(7082)                                              'Liter
            optUnitCuft2.Content = .LoadText(7083)                                              'Kubik Fuß
            btnUnitMetric.Content = .LoadText(17444)                                            'Metrisch
            btnUnitImperial.Content = .LoadText(17445)                                          'Imperial

            ' Appearance
            lblTheme1.Text = .LoadText(7092)                                                    'Thema
            lblTheme2.Text = .LoadText(7103)                                                    '(ab Win Vista)
            lblAccentColor.Text = .LoadText(7104)                                               'Akzentfarbe
            lblBackground.Text = .LoadText(7095)                                                'Hintergrund
            ' The trailing dots show that the link opens a file picker. LoadSettings replaces this
            ' text with the file name when a stored background image still exists.
            lnkSelImage.Text = .LoadText(7096) & "..."                                          '...auswählen
            btnDefaultAppearance.Content = .LoadText(20048)                                     'Standardwerte

            ' Autostart
            chkAutostart.Content = .LoadText(7110)                                              'Automatisch starten
            optAutoLogbook.Content = .LoadText(18000)                                           'Logbuch
            optAutoImport.Content = .LoadText(2012)                                             'Importieren
            optAutoDownload.Content = .LoadText(20013)                                          'Herunterladen
            optAutoSync.Content = .LoadText(12300)                                              'Synchronisieren

            optAutoStatistics.Content = .LoadText(11000)                                        'Statistiken

            ' Sidebar
            lblSidebar.Text = .LoadText(7098)                                                   'Steuerung

            ' Widgets
            lblWidgets.Text = .LoadText(7111)                                                   'Vorhandene Widgets

            ' File Types
            lblFileType.Text = .LoadText(7113)                                                  'Standartapplikation
            btnFileTypeLabel.Text = .LoadText(7114)

            ' Dive List
            lblDiveListColumns.Text = .LoadText(7102)                                           'Spalten
            ' Entry order is a rule here: index 0 means descending and index 1 ascending.
            ' LoadDiveList and SaveDiveList rely on that when they map the SortDesc setting to
            ' SelectedIndex and back.
            cmbSortOrder.Items.Clear()
            cmbSortOrder.Items.Add(.LoadText(7101))                                             'Absteigend
            cmbSortOrder.Items.Add(.LoadText(7100))                                             'Aufsteigend

            ' Logbook
            lblLogLists.Text = .LoadText(7115)                                                  'Logbuch (Seite 1)
            chkLogShowUnlinked.Content = .LoadText(7116)                                        'Immernoch verbundene Tauchgänge anzeigen
            chkLogShowDefault.Content = .LoadText(7117)                                         'Standartanzeigen
            chkLogHideEquipment.Content = .LoadText(7118)                                       'Inaktive Ausrüstung verbergen
            lblLogRevision.Text = .LoadText(2066) & ": " & .LoadText(7131)                      'Ausrüstung / Wartung
            chkLogRevision.Content = .LoadText(4572)                                            'Intervall für Wartungsabschluss anzeigen
            ' Uses the LoadText overload with a parameter to put the current EquipmentNotification
            ' day count into the link text. chkLogRevision_Checked rebuilds the text the same way
            ' after the interval changes.
            lnkLogRevision.Text = lngDLL.LoadText(4573, EquipmentNotification.ToString)
            lblLogRelativePath.Text = .LoadText(7138)                                           'Relativer Pfad für die Datenspeicherung
            chkLogRelativePath.Content = .LoadText(7139)
            lblMiscellaneous.Text = .LoadText(7004) & ":"                                       'Sonstiges
            chkDiveTimeSeconds.Content = .LoadText(18510) & " [mm:ss]"                          'Tauchzeit

            ' Ordner
            lblFolder1.Text = .LoadText(7141)                                                   'Hauptordner für Datentabelle und benutzerdefinierte Dateien
            btnDefaultFolder.Content = .LoadText(20048)                                         'Standartwerte

        End With

    End Sub

    ''' <summary>
    ''' Anpassung der UI bei Windows 10
    ''' </summary>
    Private Sub ModifyFor10()
        ' Only the look changes here. IsChecked values set later by LoadSettings and by the
        ' autostart handlers work the same with either style.
        TopBorder.Visibility = Windows.Visibility.Visible
        chkAutostart.Style = CType(Application.Current.Resources("ToggleSwitch"), Style)
        chkSSL.Style = CType(Application.Current.Resources("ToggleSwitch"), Style)
    End Sub

    ''' <summary>
    ''' Struktur für Menu aufbauen
    ''' </summary>
    Private Sub LoadMenu()

        ' The list is cleared and rebuilt from scratch. Each item's position is the page number
        ' that lstNav_SelectionChanged switches on, so this order must match both eListIndex and
        ' the Select Case there.
        lstNav.Items.Clear()
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Units16x16.png"), lngDLL.LoadText(7089)))                  ' Metrisch / Imperial
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Appearance16x16.png"), lngDLL.LoadText(7090)))             ' Darstellung
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Windows16x16.png"), lngDLL.LoadText(7043)))                ' Autostart
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Sidebar16x16.png"), lngDLL.LoadText(3014)))                ' Steuerung
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/DiveList.png"), lngDLL.LoadText(7099)))                    ' Tauchgangsliste
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/Logbook16x16.png"), lngDLL.LoadText(2068)))                 ' Logbuch
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Widgets16x16.png"), lngDLL.LoadText(2146)))               ' Widgets
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Images/Main/Open16x16.png"), lngDLL.LoadText(7140)))                    ' Verzeichnis
        ' The proxy entry has a fixed caption that is not translated.
        lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Proxy16x16.png"), "Proxy"))        ' Proxy
        ' The file-type entry is added only when RunsOnWin8 is true, and it then becomes index 9.
        ' On other systems, case 9 in lstNav_SelectionChanged cannot be selected. The large shield
        ' stock icon from the shell API is loaded for the file-type button at the same time.
        If Tools.SystemTools.RunsOnWin8 Then
            lstNav.Items.Add(New NavListBoxItem(Tools.SystemTools.GetImageFromResource("Tools/Images/FileType.png"), lngDLL.LoadText(7112)))           ' Dateitypen
            Dim Icon = New StockIcon(StockIconIdentifier.Shield) With {.CurrentSize = StockIconSize.Large}
            btnFileTypeIcon.Source = Icon.BitmapSource
        End If

        ' This is applied after all items exist. Changing the index from the -1 left by Clear
        ' raises lstNav_SelectionChanged, which shows the matching panel and sets the header.
        lstNav.SelectedIndex = m_ListIndex

    End Sub

    ''' <summary>
    ''' Fills the fixed choice lists whose positions are stored as numbers. UnitSpeed is the index
    ''' into cmbUnitSpeed, and Theme1 and Background are indexes into cmbTheme1 and cmbBackground.
    ''' Inserting or reordering entries therefore changes the meaning of values that are already
    ''' saved.
    ''' </summary>
    Private Sub LoadComboItems()

        ' UnitSpeed
        cmbUnitSpeed.Items.Clear()
        cmbUnitSpeed.Items.Add("km/h")
        cmbUnitSpeed.Items.Add("m/sec")
        cmbUnitSpeed.Items.Add("mph")
        cmbUnitSpeed.Items.Add("kn")
        cmbUnitSpeed.Items.Add("ft/sec")

        ' Themes
        cmbTheme1.Items.Clear()
        ' Index 0 means no theme and matches Case 0 in cmbTheme1_SelectionChanged, which removes
        ' every theme dictionary. Indexes 1 to 4 are the themes handled by the other cases there.
        cmbTheme1.Items.Add(lngDLL.LoadText(7105))          ' Keine
        cmbTheme1.Items.Add("Office2010Silver")
        cmbTheme1.Items.Add("Office2010Blue")
        cmbTheme1.Items.Add("Office2010Black")
        cmbTheme1.Items.Add("Diving Log 5.0")

        ' cmbTheme2 is stored by its text rather than by index. Each text is passed to DevExpress
        ' Theme.FindTheme, so every entry must be a theme name known to that library.
        cmbTheme2.Items.Clear()
        cmbTheme2.Items.Add("Office2010Silver")
        cmbTheme2.Items.Add("Office2010Blue")
        cmbTheme2.Items.Add("Office2010Black")
        cmbTheme2.Items.Add("Office2013")
        cmbTheme2.Items.Add("Office2013LightGray")
        cmbTheme2.Items.Add("Office2013DarkGray")
        cmbTheme2.Items.Add("Office2016Colorful")
        cmbTheme2.Items.Add("Office2016White")
        cmbTheme2.Items.Add("Office2016Black")
        cmbTheme2.Items.Add("Seven")

        ' Background
        cmbBackground.Items.Clear()
        ' Positions 0 to 4 are the background modes that SetMainBackground handles: none, solid
        ' colour, gradient, built-in picture and own picture. SaveSettings keeps the image path
        ' only for index 4.
        cmbBackground.Items.Add(lngDLL.LoadText(7105))          ' Keine
        cmbBackground.Items.Add(lngDLL.LoadText(7106))          ' Solid
        cmbBackground.Items.Add(lngDLL.LoadText(7006))          ' Gradient
        cmbBackground.Items.Add(lngDLL.LoadText(7107))          ' Standardbild
        cmbBackground.Items.Add(lngDLL.LoadText(7108))          ' Eigenes Bild

    End Sub

    ''' <summary>
    ''' Einstellungen aus der ini Datei setzen
    ''' </summary>
    Private Sub LoadSettings()

        ' itm is reused for the three sidebar roots, for the download entries and for the results
        ' of the import and export lookups.
        Dim itm As TreeViewImageItem
        Dim LangList As New List(Of String)

        ' Language names are sorted before they are added, so the combo is alphabetical. The
        ' current language is selected inside the loop by taking the index of the item just added.
        LangList.AddRange(lngDLL.GetLanguageArray())
        cmbLanguage.Items.Clear()

        LangList.Sort()
        For Each l As String In LangList

            Select Case l
                ' This name matches a case that adds nothing, so it does not appear in the combo.
                Case "Icelandic"
                    ' disabled
                Case "English"
                    ' English gets a different flag picture depending on whether the current
                    ' culture name is exactly en-US.
                    If System.Globalization.CultureInfo.CurrentCulture.Name = "en-US" Then
                        cmbLanguage.Items.Add(New LangItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Flags/EnglishUS.png"), l))
                    Else
                        cmbLanguage.Items.Add(New LangItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Flags/English.png"), l))
                    End If
                Case Else
                    ' Other languages expect a flag file named after the language text. For
                    ' example, German loads Tools/Images/Flags/German.png.
                    cmbLanguage.Items.Add(New LangItem(Tools.SystemTools.GetImageFromResource("Tools/Images/Flags/" & l & ".png"), l))
            End Select

            ' Selecting here already raises cmbLanguage_SelectionChanged while the window is
            ' loading. The selected text equals the current language, so that handler does not
            ' call SetLanguage or reload the dive list.
            If l = lngDLL.SelectedLanguage.ToString Then cmbLanguage.SelectedIndex = cmbLanguage.Items.Count - 1
        Next

        ' Units | unit speed
        cmbUnitSpeed.SelectedIndex = CInt(GetString("Start", "UnitSpeed", "0"))
        ' The speed setting is the list index, so the default 0 picks km/h, and CInt fails on
        ' stored text that is not a number. Each unit flag below checks the second button of its
        ' pair when true and the first when false.
        SetRadioButton(UnitFeet, optUnitFeet2, optUnitFeet1)                                            ' Units | feet
        SetRadioButton(UnitPsi, optUnitPsi2, optUnitPsi1)                                               ' Units | PSI
        SetRadioButton(UnitLbs, optUnitLbs2, optUnitLbs1)                                               ' Units | Lbs
        SetRadioButton(UnitFahrenh, optUnitFahrenh2, optUnitFahrenh1)                                   ' Units | Fahrenh
        SetRadioButton(UnitCuft, optUnitCuft2, optUnitCuft1)                                            ' Units | Cuft

        ' Appearance | theme
        If Tools.SystemTools.RunsOnVista AndAlso Tools.SystemTools.AppIsThemed Then
            ' Setting the stored index raises cmbTheme1_SelectionChanged, so the saved theme
            ' dictionaries are merged as the window opens.
            cmbTheme1.SelectedIndex = ToNumericInt(GetString("Mainwindow", "Theme1", "0"))
        Else
            ' Without styling, the combo is reduced to one disabled Classic entry. SaveSettings
            ' then stores Theme1 as 0.
            cmbTheme1.Items.Clear()
            cmbTheme1.Items.Add("Classic")
            cmbTheme1.SelectedIndex = 0
            cmbTheme1.IsEnabled = False
        End If

        ' Selecting by text raises cmbTheme2_SelectionChanged, which applies the theme at once. A
        ' selection happens only when the stored text matches an entry exactly.
        cmbTheme2.SelectedItem = GetString("Mainwindow", "Theme2", "Office2010Silver")  ' DevExpress theme

        ' Appearance | mainwindow
        cmbBackground.SelectedIndex = CInt(GetString("Mainwindow", "Background", "0"))                 ' background
        ' A colour is stored as one integer. When the key is missing, the default colour is turned
        ' into its ARGB integer as text, parsed by CInt and turned back into a colour, which gives
        ' the default again. cmbAccentColor's handler is bound with Handles, so this assignment
        ' also runs SetAccentColor.
        cmbAccentColor.SelectedColor = Tools.Graphic.ColorFromArgb(CInt(GetString("Mainwindow", "AccentColor", Tools.Graphic.ColorToArgb(DefaultAccentColor).ToString)))      ' AccentColor
        cmbBackColor1.SelectedColor = Tools.Graphic.ColorFromArgb(CInt(GetString("Mainwindow", "BackgroundColor1", Tools.Graphic.ColorToArgb(DefaultBackgroundColor).ToString)))      ' BackColor1
        cmbBackColor2.SelectedColor = Tools.Graphic.ColorFromArgb(CInt(GetString("Mainwindow", "BackgroundColor2", Tools.Graphic.ColorToArgb(DefaultBackgroundColor).ToString)))      ' BackColor2

        ' The path is kept in lnkSelImage.Tag, which SetMainBackground and SaveSettings read. When
        ' the file no longer exists, the link goes back to its select text and Tag becomes empty.
        Dim BackgroundImage As String = GetString("Mainwindow", "BackgroundImage", "")      ' background image
        If File.Exists(BackgroundImage) Then
            lnkSelImage.Text = Tools.File.FileOnly(BackgroundImage)
            lnkSelImage.Tag = BackgroundImage
            lnkSelImage.ToolTip = BackgroundImage
        Else
            lnkSelImage.Text = lngDLL.LoadText(7096) & "..." ' ...auswählen
            lnkSelImage.Tag = ""
            lnkSelImage.ToolTip = Nothing
        End If

        ' EventHandler verknüpfen, da current nur im loaded gesetzt wird
        AddHandler cmbBackground.SelectionChanged, AddressOf cmbBackground_SelectionChanged
        ' Attaching the three handlers only now means the background index and the two colours set
        ' above do not each call SetMainBackground while the other values are not yet in place.
        AddHandler cmbBackColor1.SelectedColorChanged, AddressOf cmbBackColor1_SelectedColorChanged
        AddHandler cmbBackColor2.SelectedColorChanged, AddressOf cmbBackColor2_SelectedColorChanged

        ' Applies the loaded background to MainForm once and shows only the colour pickers or the
        ' image link that the chosen mode uses.
        SetMainBackground()

        ' Autostart
        Select Case GetString("Start", "Autostart", "")
            ' An empty value means autostart is off. The Unchecked handler is called directly so
            ' the options are disabled even when setting IsChecked to False raises no Unchecked
            ' event because the box was already clear.
            Case "" : chkAutostart.IsChecked = False : chkAutostart_Unchecked(Nothing, Nothing)
            Case Else
                ' Setting IsChecked raises chkAutostart_Checked, which first checks the logbook
                ' option. The inner Select then overrides that with the stored choice, and an
                ' unrecognised stored value keeps the logbook option.
                chkAutostart.IsChecked = True
                Select Case GetString("Start", "Autostart", "")
                    Case "Logbook" : optAutoLogbook.IsChecked = True
                    Case "Import" : optAutoImport.IsChecked = True
                    Case "Download" : optAutoDownload.IsChecked = True
                    Case "Sync" : optAutoSync.IsChecked = True
                    Case "Statistics" : optAutoStatistics.IsChecked = True
                End Select
        End Select

        ' Sidebar 2
        itm = New TreeViewImageItem("/Images/Sidebar/Downloader.png", "Downloader")
        ' treeSidebar2 gets three roots in this order: downloader at 0, import at 1 and export at
        ' 2. The loops below and SaveSettings address them by these positions. The downloader root
        ' is collapsed when nothing is stored under its section, but it still takes index 0.
        If GetAllStrings("Sidebar\Home\Download").Length > 0 Then
            itm.IsExpanded = True
        Else
            itm.Visibility = Visibility.Collapsed
        End If
        treeSidebar2.Items.Add(itm)

        itm = New TreeViewImageItem("/Images/Sidebar/Import.png", lngDLL.LoadText(2140))
        itm.IsExpanded = True
        treeSidebar2.Items.Add(itm)

        itm = New TreeViewImageItem("/Images/Sidebar/Export.png", lngDLL.LoadText(2141))
        itm.IsExpanded = True
        treeSidebar2.Items.Add(itm)

        ' Download entries are stored with their full text as the value. The names returned by
        ' GetAllStrings are used as keys to read each value back.
        For Each s As String In GetAllStrings("Sidebar\Home\Download")

            Dim MyString As String
            Dim MyValues As String()

            MyString = GetString("Sidebar\Home\Download", s)
            MyValues = MyString.Split(CChar(","))
            ' Only values with exactly three comma parts are used. The third part becomes the
            ' label and the whole string is kept as Tag. Values with any other number of parts are
            ' skipped, and SaveSettings does not write them again.
            If MyValues.Length = 3 Then
                itm = New TreeViewImageItem("/Images/Sidebar/Downloader.png", MyValues(2), MyString)
                treeSidebar2.Items(0).Items.Add(itm)
            End If

        Next

        ' Import and export entries are stored by key only. The item with the same Tag is looked
        ' up under the first root of treeSidebar1, or under the second root for exports. A key
        ' with no match there is ignored.
        For Each s As String In GetAllStrings("Sidebar\Home\Import")

            ' Importtreewie durchsuchen
            itm = (From itm3 As TreeViewImageItem In CType(treeSidebar1.Items(0), TreeViewImageItem).Items
                   Where itm3.Tag = s).FirstOrDefault()

            If Not itm Is Nothing Then
                ' A clone is added because a WPF element can have only one logical parent, and the
                ' original item must stay in treeSidebar1.
                CType(treeSidebar2.Items(1), TreeViewImageItem).Items.Add(itm.Clone())
            End If

        Next

        For Each s As String In GetAllStrings("Sidebar\Home\Export")

            ' Exporttreewie durchsuchen
            itm = (From itm3 As TreeViewImageItem In CType(treeSidebar1.Items(1), TreeViewImageItem).Items
                   Where itm3.Tag = s).FirstOrDefault()

            If Not itm Is Nothing Then
                CType(treeSidebar2.Items(2), TreeViewImageItem).Items.Add(itm.Clone())
            End If

        Next

        ' Ansicht
        Select Case GetString("Sync", "ProxySetting", "1")
            ' An unrecognised value checks none of the proxy options. SaveSettings then writes 0.
            Case "0" : optProxyDisabled.IsChecked = True
            Case "1" : optProxyAuto.IsChecked = True
            Case "2" : optProxyManual.IsChecked = True
        End Select

        ' The text boxes are filled whatever the proxy mode is. optProxyManual_Checked controls
        ' only whether they can be edited.
        txtProxyHost.Text = GetString("Sync", "ProxyHost", "")
        txtProxyPort.Text = GetString("Sync", "ProxyPort", "")
        txtProxyUsername.Text = GetString("Sync", "ProxyUsername", "")
        txtProxyPassword.Text = GetString("Sync", "ProxyPassword", "")

        ' Logbook
        chkLogShowUnlinked.IsChecked = ToBoolean(GetString("Logbook", "ShowUnlinked", "1"))
        ' The defaults show unlinked dives and default entries and keep inactive equipment visible
        ' when the keys are missing.
        chkLogShowDefault.IsChecked = ToBoolean(GetString("Logbook", "ShowDefault", "1"))
        chkLogHideEquipment.IsChecked = ToBoolean(GetString("Logbook", "HideInactiveEquip", "0"))
        ' This box follows EquipmentNotification rather than its own stored flag: any positive day
        ' count checks it. For example, 30 checks the box and 0 leaves it clear, with the link
        ' hidden.
        chkLogRevision.IsChecked = CType(IIf(EquipmentNotification > 0, True, False), Boolean?)
        If chkLogRevision.IsChecked = True Then lnkLogRevision.Visibility = Visibility.Visible
        ' Attached after IsChecked is set, so loading does not open the interval dialog. From now
        ' on, checking or unchecking the box runs chkLogRevision_Checked, which also handles
        ' clicks on lnkLogRevision.
        AddHandler chkLogRevision.Checked, AddressOf chkLogRevision_Checked
        AddHandler chkLogRevision.Unchecked, AddressOf chkLogRevision_Checked
        ' Both boxes are filled from values already held in UseRelativePath and DiveTimeSeconds
        ' rather than read from the store here, while SaveSettings writes them under the Logbook
        ' section.
        chkLogRelativePath.IsChecked = UseRelativePath
        chkDiveTimeSeconds.IsChecked = DiveTimeSeconds

        ' Dive list
        LoadDiveList()

        ' Widgets
        LoadWidgets()

        ' Ordner
        LoadFolders()

    End Sub

    ''' <summary>
    ''' Liste laden
    ''' </summary>
    Private Sub LoadDiveList()

        ' MyKey holds the catalogue position found for each stored field name.
        Dim s As String
        Dim MyValue As String
        Dim MyKey As Integer

        ' Felder und Spalten
        s = GetString("Logbook\DiveList", "Fields", "Divedate,Place")

        ' A SortDesc value that ToBoolean reads as true selects index 0, descending. Any other
        ' value selects index 1.
        If ToBoolean(GetString("Logbook\DiveList", "SortDesc", "0")) Then
            cmbSortOrder.SelectedIndex = 0
        Else
            cmbSortOrder.SelectedIndex = 1
        End If

        ' Both lists are rebuilt, so cmbLanguage_SelectionChanged can call this to refresh the
        ' labels in a new language. The selected list is rebuilt from the stored Fields value, so
        ' column choices not yet saved are replaced by the stored ones.
        lstListFields.Items.Clear()
        lstListSel.Items.Clear()

        ' Field names are the stored keys and must stay stable, while labels are translated.
        ' ColumnItem equality uses only Field, and the lookup below depends on that.
        lstListFields.Items.Add(New ColumnItem("Divedate", lngDLL.LoadText(18185)))
        lstListFields.Items.Add(New ColumnItem("Entrytime", lngDLL.LoadText(18009, True)))
        lstListFields.Items.Add(New ColumnItem("Country", lngDLL.LoadText(18012, True)))
        lstListFields.Items.Add(New ColumnItem("City", lngDLL.LoadText(18013, True)))
        lstListFields.Items.Add(New ColumnItem("Place", lngDLL.LoadText(18014, True)))
        lstListFields.Items.Add(New ColumnItem("Divetime", lngDLL.LoadText(18010, True)))
        lstListFields.Items.Add(New ColumnItem("Depth", lngDLL.LoadText(18011, True)))
        lstListFields.Items.Add(New ColumnItem("Buddy", lngDLL.LoadText(18015, True)))
        lstListFields.Items.Add(New ColumnItem("Weather", lngDLL.LoadText(18018, True)))
        lstListFields.Items.Add(New ColumnItem("UWCurrent", lngDLL.LoadText(18172, True)))
        lstListFields.Items.Add(New ColumnItem("Surface", lngDLL.LoadText(18171, True)))
        lstListFields.Items.Add(New ColumnItem("Altitude", lngDLL.LoadText(18026, True)))
        lstListFields.Items.Add(New ColumnItem("Divesuit", lngDLL.LoadText(18022, True)))
        lstListFields.Items.Add(New ColumnItem("Computer", lngDLL.LoadText(18030, True)))
        lstListFields.Items.Add(New ColumnItem("Divemaster", lngDLL.LoadText(15414)))
        lstListFields.Items.Add(New ColumnItem("Boat", lngDLL.LoadText(15415)))
        lstListFields.Items.Add(New ColumnItem("O2", "O2"))
        lstListFields.Items.Add(New ColumnItem("He", "He"))
        lstListFields.Items.Add(New ColumnItem("PresS", lngDLL.LoadText(18020, True)))
        lstListFields.Items.Add(New ColumnItem("PresE", lngDLL.LoadText(18021, True)))
        lstListFields.Items.Add(New ColumnItem("Airtemp", lngDLL.LoadText(18023, True)))
        lstListFields.Items.Add(New ColumnItem("Watertemp", lngDLL.LoadText(18534)))
        lstListFields.Items.Add(New ColumnItem("Weight", lngDLL.LoadText(18019, True)))

        ' With no stored fields, no columns are preselected.
        If s = "" Then Exit Sub
        ' For each stored name, a probe ColumnItem with an empty label is built. IndexOf finds the
        ' catalogue entry with the same Field through ColumnItem.Equals, and that same instance is
        ' added, so both lists share it. For example, 'Divedate, Place' is trimmed and gives
        ' catalogue positions 0 and 4.
        For Each MyValue In s.Split(CChar(","))
            MyKey = lstListFields.Items.IndexOf(New ColumnItem(MyValue.Trim(), ""))
            lstListSel.Items.Add(lstListFields.Items.Item(MyKey))
        Next
    End Sub

    ''' <summary>
    ''' Liste speichern
    ''' </summary>
    Private Sub SaveDiveList()

        ' Builds three comma lists that run in parallel: the field keys, their current labels and
        ' the column widths.
        Dim s As String = ""
        Dim l As String = ""
        Dim itm As ColumnItem

        ' Columns holds one extra leading width before the field widths. That first stored value
        ' is kept, or 50 is used when nothing is stored. Each selected field then takes the stored
        ' width at its position plus one, or 80 when the old list is shorter.
        Dim c As String = GetString("Logbook\DiveList", "Columns", "")
        Dim cArray() As String = Nothing
        Dim mk As Integer = 0

        If c <> "" Then cArray = c.Split(CChar(","))

        ' Example: a stored '50,120,90' with three selected fields gives '50,' and then '120',
        ' '90' and a new '80', which makes '50,120,90,80' after trimming.
        If Not cArray Is Nothing AndAlso cArray.Length > 0 Then
            c = cArray(0) & ","
        Else
            c = "50,"
        End If

        If lstListSel.Items.Count > 0 Then
            For Each itm In lstListSel.Items
                s &= itm.Field & ","
                l &= itm.Label & ","
                mk += 1
                ' Widths follow list position, not field name. Moving a selected column therefore
                ' leaves each width in its slot rather than carrying it along with the field.
                If Not cArray Is Nothing AndAlso mk < cArray.Length Then
                    c &= cArray(mk) & ","
                Else
                    c &= "80,"
                End If
            Next
        End If
        ' Removes the trailing commas. With nothing selected, Fields and Labels become empty and
        ' Columns keeps only the leading width.
        s = s.TrimEnd(CChar(","))
        l = l.TrimEnd(CChar(","))
        c = c.TrimEnd(CChar(","))


        SaveString("Logbook\DiveList", "Fields", s)
        SaveString("Logbook\DiveList", "Labels", l)
        SaveString("Logbook\DiveList", "Columns", c)

        ' Index 0 of cmbSortOrder, descending, is stored as 1, which LoadDiveList reads back
        ' through ToBoolean.
        SaveString("Logbook\DiveList", "SortDesc", ToBooleanString(cmbSortOrder.SelectedIndex = 0, "1", "0"))

    End Sub

    ''' <summary>
    ''' Einstellungen in ini Datei schreiben
    ''' </summary>
    Private Sub SaveSettings()

        ' Sprache
        SaveString("Start", "Language", cmbLanguage.SelectedItem.ToString)

        ' Units
        SaveString("Start", "UnitSpeed", cmbUnitSpeed.SelectedIndex.ToString)
        ' The second button of each pair is stored as 1 and the first as 0. These are the same
        ' pairs that SetRadioButton uses in LoadSettings, so each choice comes back as it was
        ' saved.
        SaveString("Start", "UnitFeet", ToBooleanString(optUnitFeet2.IsChecked, "1", "0"))
        SaveString("Start", "UnitPsi", ToBooleanString(optUnitPsi2.IsChecked, "1", "0"))
        SaveString("Start", "UnitLbs", ToBooleanString(optUnitLbs2.IsChecked, "1", "0"))
        SaveString("Start", "UnitFahrenh", ToBooleanString(optUnitFahrenh2.IsChecked, "1", "0"))
        SaveString("Start", "UnitCuft", ToBooleanString(optUnitCuft2.IsChecked, "1", "0"))

        ' Darstellung
        SaveString("Mainwindow", "Theme1", cmbTheme1.SelectedIndex.ToString)
        ' Theme2 is saved as text because LoadSettings restores it through SelectedItem rather
        ' than by index.
        SaveString("Mainwindow", "Theme2", cmbTheme2.SelectedItem.ToString)
        SaveString("Mainwindow", "Background", cmbBackground.SelectedIndex.ToString)
        SaveString("Mainwindow", "AccentColor", Tools.Graphic.ColorToArgb(cmbAccentColor.SelectedColor).ToString)
        SaveString("Mainwindow", "BackgroundColor1", Tools.Graphic.ColorToArgb(cmbBackColor1.SelectedColor).ToString)
        SaveString("Mainwindow", "BackgroundColor2", Tools.Graphic.ColorToArgb(cmbBackColor2.SelectedColor).ToString)
        ' The image path is kept only for the own-picture mode, index 4. In every other mode an
        ' empty path is written, so a picture picked earlier is not kept.
        SaveString("Mainwindow", "BackgroundImage", CStr(IIf(cmbBackground.SelectedIndex = 4, lnkSelImage.Tag, "")))

        ' Autostart
        If chkAutostart.IsChecked <> True Then
            ' IsChecked is a nullable Boolean, so comparing with True also treats an undetermined
            ' state as off.
            SaveString("Start", "Autostart", "")
        Else
            ' Each checked option writes the key in turn, so if more than one were checked, the
            ' last one in this order is what stays stored.
            If optAutoLogbook.IsChecked = True Then SaveString("Start", "Autostart", "Logbook")
            If optAutoImport.IsChecked = True Then SaveString("Start", "Autostart", "Import")
            If optAutoDownload.IsChecked = True Then SaveString("Start", "Autostart", "Download")
            If optAutoSync.IsChecked = True Then SaveString("Start", "Autostart", "Sync")
            If optAutoStatistics.IsChecked = True Then SaveString("Start", "Autostart", "Statistics")
        End If

        ' Sidebar 2
        DeleteAll("Sidebar\Home\Download")
        ' All three sidebar sections are cleared before they are rewritten, so entries removed
        ' from the tree also disappear from the store.
        DeleteAll("Sidebar\Home\Import")
        DeleteAll("Sidebar\Home\Export")

        For Each itm As TreeViewImageItem In CType(treeSidebar2.Items(0), TreeViewImageItem).Items
            ' The key is the entry text with its commas removed, and the value is the full text.
            ' For example, an entry 'a,b,c' is stored under 'abc' with value 'a,b,c', which
            ' LoadSettings splits back into three parts.
            SaveString("Sidebar\Home\Download", itm.Tag.ToString.Replace(",", ""), itm.Tag.ToString)
        Next

        For Each itm As TreeViewImageItem In CType(treeSidebar2.Items(1), TreeViewImageItem).Items
            ' Import and export entries store only the key with an empty value, because
            ' LoadSettings rebuilds each item from treeSidebar1 by its Tag.
            SaveString("Sidebar\Home\Import", CType(itm.Tag, String), "")
        Next

        For Each itm As TreeViewImageItem In CType(treeSidebar2.Items(2), TreeViewImageItem).Items
            SaveString("Sidebar\Home\Export", CType(itm.Tag, String), "")
        Next

        ' Ansicht
        If optProxyAuto.IsChecked = True Then
            ' Mapping: 1 is automatic, 2 is manual, and anything else, including no option
            ' checked, is stored as 0, disabled.
            SaveString("Sync", "ProxySetting", "1")
        ElseIf optProxyManual.IsChecked = True Then
            SaveString("Sync", "ProxySetting", "2")
        Else
            SaveString("Sync", "ProxySetting", "0")
        End If
        ' Host, port and credentials are written as typed, even when the boxes are disabled
        ' because manual mode is not chosen.
        SaveString("Sync", "ProxyHost", txtProxyHost.Text)
        SaveString("Sync", "ProxyPort", txtProxyPort.Text)
        SaveString("Sync", "ProxyUsername", txtProxyUsername.Text)
        SaveString("Sync", "ProxyPassword", txtProxyPassword.Text)

        ' Logbook
        SaveString("Logbook", "ShowUnlinked", ToBooleanString(chkLogShowUnlinked.IsChecked, "1", "0"))
        ' Each box is stored as 1 or 0. An undetermined state is passed to ToBooleanString as it
        ' is.
        SaveString("Logbook", "ShowDefault", ToBooleanString(chkLogShowDefault.IsChecked, "1", "0"))
        SaveString("Logbook", "HideInactiveEquip", ToBooleanString(chkLogHideEquipment.IsChecked, "1", "0"))
        SaveString("Logbook", "UseRelativePath", ToBooleanString(chkLogRelativePath.IsChecked, "1", "0"))
        SaveString("Logbook", "DiveTimeSeconds", ToBooleanString(chkDiveTimeSeconds.IsChecked, "1", "0"))

        ' Dive list
        SaveDiveList()

        ' Widgets
        SaveWidgets()

    End Sub

#End Region


#Region "Darstellung"

    ''' <summary>
    ''' Checks one of two option buttons from a stored flag: TrueRadio when the flag is true and
    ''' FalseRadio otherwise. Only the chosen button is set here; the other one is not touched.
    ''' </summary>
    Private Sub SetRadioButton(ByVal Value As Boolean, ByVal TrueRadio As RadioButton, ByVal FalseRadio As RadioButton)

        If Value = True Then
            TrueRadio.IsChecked = True
        Else
            FalseRadio.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Reads cmbBackground.SelectedIndex, both colour pickers and the image path in
    ''' lnkSelImage.Tag, then paints MainForm.brdBackground directly and shows only the inputs the
    ''' mode uses. It runs on load, on each mode or colour change and after a picture is picked, so
    ''' the main window previews the choice before OK.
    ''' </summary>
    Private Sub SetMainBackground()

        ' Example: index 2 with grey and white shows both colour pickers and paints a gradient.
        ' Index 1 uses only the first colour.
        Select Case cmbBackground.SelectedIndex

            Case 1
                cmbBackColor1.Visibility = Windows.Visibility.Visible
                cmbBackColor2.Visibility = Windows.Visibility.Collapsed
                lnkSelImage.Visibility = Windows.Visibility.Collapsed
                MainForm.brdBackground.Background = New SolidColorBrush(cmbBackColor1.SelectedColor)

            Case 2
                cmbBackColor1.Visibility = Windows.Visibility.Visible
                cmbBackColor2.Visibility = Windows.Visibility.Visible
                lnkSelImage.Visibility = Windows.Visibility.Collapsed
                ' An angle of 90 degrees gives a vertical gradient, from the first colour at the
                ' top to the second at the bottom.
                MainForm.brdBackground.Background = New LinearGradientBrush(cmbBackColor1.SelectedColor, cmbBackColor2.SelectedColor, 90)

            Case 3
                cmbBackColor1.Visibility = Windows.Visibility.Collapsed
                cmbBackColor2.Visibility = Windows.Visibility.Collapsed
                lnkSelImage.Visibility = Windows.Visibility.Collapsed
                ' UniformToFill scales the picture to cover the whole border and keeps its aspect
                ' ratio, so any part that does not fit is cut off.
                MainForm.brdBackground.Background = New ImageBrush(Tools.SystemTools.GetImageFromResource("Images/Background.jpg")) With {.Stretch = Stretch.UniformToFill}

            Case 4
                cmbBackColor1.Visibility = Windows.Visibility.Collapsed
                cmbBackColor2.Visibility = Windows.Visibility.Collapsed
                lnkSelImage.Visibility = Windows.Visibility.Visible
                ' The stored path must still exist. Otherwise the border gets a transparent brush,
                ' the same as mode 0, so a deleted picture shows no background instead of stopping
                ' the load.
                If File.Exists(CType(lnkSelImage.Tag, String)) Then
                    MainForm.brdBackground.Background = New ImageBrush(New BitmapImage(New Uri(CType(lnkSelImage.Tag, String)))) With {.Stretch = Stretch.UniformToFill}
                Else
                    MainForm.brdBackground.Background = New SolidColorBrush(Colors.Transparent)
                End If

            ' Index 0 and any value outside 1 to 4, including -1 when nothing is selected, clear
            ' the background to transparent.
            Case Else
                cmbBackColor1.Visibility = Windows.Visibility.Collapsed
                cmbBackColor2.Visibility = Windows.Visibility.Collapsed
                lnkSelImage.Visibility = Windows.Visibility.Collapsed
                MainForm.brdBackground.Background = New SolidColorBrush(Colors.Transparent)

        End Select

    End Sub

#End Region


#Region "EventHandler"

    ''' <summary>
    ''' SelectionChanged event handler for lstNav.
    ''' </summary>
    Private Sub lstNav_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstNav.SelectionChanged

        ' Nothing is selected, so the current page stays as it is
        If lstNav.SelectedIndex < 0 Then Exit Sub

        ' The page header takes the label of the navigation item, and the index is remembered so
        ' ListIndex can report the last page.
        panContent.Header = CType(lstNav.SelectedItem, NavListBoxItem).Label
        m_ListIndex = lstNav.SelectedIndex

        ' Each index from 0 to 9 makes exactly one panel visible and collapses the rest. Adding a
        ' page needs a new LoadMenu entry at the matching position, a new case here, and that
        ' panel collapsed in every other case.
        Select Case lstNav.SelectedIndex

            Case 0
                panUnitsLang.Visibility = Windows.Visibility.Visible
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 1
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Visible
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 2
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Visible
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 3
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Visible
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 4
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Visible
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed


            Case 5
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Visible
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 6
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Visible
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 7
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Visible
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Collapsed

            Case 8
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Visible
                panFileType.Visibility = Windows.Visibility.Collapsed

            ' This case can only be selected when LoadMenu added the file-type entry.
            Case 9
                panUnitsLang.Visibility = Windows.Visibility.Collapsed
                panAppearance.Visibility = Windows.Visibility.Collapsed
                panAutostart.Visibility = Windows.Visibility.Collapsed
                panSidebar.Visibility = Windows.Visibility.Collapsed
                panDiveList.Visibility = Windows.Visibility.Collapsed
                panLogbook.Visibility = Windows.Visibility.Collapsed
                panWidgets.Visibility = Windows.Visibility.Collapsed
                panFolders.Visibility = Windows.Visibility.Collapsed
                panProxy.Visibility = Windows.Visibility.Collapsed
                panFileType.Visibility = Windows.Visibility.Visible

        End Select

    End Sub

    ''' <summary>
    ''' Bei Änderung der Sprache
    ''' </summary>
    Private Sub cmbLanguage_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cmbLanguage.SelectionChanged

        ' The comparison is by the name shown, because LangItem.ToString returns the language
        ' text.
        Dim MyLanguage As String = lngDLL.SelectedLanguage.ToString

        ' Only a real change switches lngDLL and rebuilds the dive-list column lists so their
        ' labels use the new language. The other captions in this window stay as Translate set
        ' them.
        If cmbLanguage.SelectedItem.ToString <> MyLanguage Then
            lngDLL.SetLanguage(cmbLanguage.SelectedItem.ToString)
            LoadDiveList()
        End If

        ' With a debugger attached, the label shows its stored plain caption and, on a second
        ' line, text id 1 in the newly chosen language. Building from Tag keeps repeated changes
        ' from stacking suffixes.
        If Debugger.IsAttached Then lblLanguage.Text = lblLanguage.Tag & vbNewLine & "(" & lngDLL.LoadText(1) & ")" ' (intern) - Betrieb

    End Sub

    ''' <summary>
    ''' Einheiten setzen: Metrisch
    ''' </summary>
    Private Sub btnUnitMetric_Click(sender As Object, e As RoutedEventArgs) Handles btnUnitMetric.Click

        ' Checks the first button of every unit pair, which SaveSettings stores as 0.
        optUnitFeet1.IsChecked = True
        optUnitPsi1.IsChecked = True
        optUnitLbs1.IsChecked = True
        optUnitFahrenh1.IsChecked = True
        optUnitCuft1.IsChecked = True

    End Sub

    ''' <summary>
    ''' Einheiten setzen: Imperial
    ''' </summary>
    Private Sub btnUnitImperial_Click(sender As Object, e As RoutedEventArgs) Handles btnUnitImperial.Click

        ' Checks the second button of every unit pair, which SaveSettings stores as 1.
        optUnitFeet2.IsChecked = True
        optUnitPsi2.IsChecked = True
        optUnitLbs2.IsChecked = True
        optUnitFahrenh2.IsChecked = True
        optUnitCuft2.IsChecked = True

    End Sub

    ''' <summary>
    ''' EventHandler for OK button.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' Settings are written before the window closes.
        SaveSettings()
        ' When the window was opened with ShowDialog the thread is modal, and setting DialogResult
        ' closes it and returns True to the caller. Otherwise Close is used, because WPF throws
        ' when DialogResult is set on a window not shown modally.
        If Not ComponentDispatcher.IsThreadModal Then
            Close()
        Else
            DialogResult = True
        End If

    End Sub

    ''' <summary>
    ''' EventHandler for Cancel button.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        ' Nothing is saved here. Changes that were applied live, such as background, accent colour
        ' and themes, and values written at once, such as the equipment interval and the data
        ' folder, stay as they are.
        If Not ComponentDispatcher.IsThreadModal Then
            Close()
        Else
            DialogResult = False
        End If

    End Sub

    ''' <summary>
    ''' Theme wechseln
    ''' </summary>
    ''' <param name="sender">sender parameter</param>
    ''' <param name="e">e parameter</param>
    Private Sub cmbTheme1_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cmbTheme1.SelectionChanged

        ' Acts only when styling is available. Otherwise LoadSettings reduced the combo to the
        ' single Classic entry.
        If Tools.SystemTools.RunsOnVista AndAlso Tools.SystemTools.AppIsThemed Then
            Dim res As ResourceDictionary
            ' Keys are the relative URIs of the four style dictionaries. Each value is filled with
            ' the instance already merged into the application, or stays Nothing when that theme
            ' is not loaded. The cases then use this to avoid merging a dictionary twice and to
            ' remove the exact instance that is merged.
            Dim resList As New Dictionary(Of String, ResourceDictionary)
            Dim rOffice2010Blue As New ResourceDictionary() With {.Source = New Uri("Styles/Office2010Blue.xaml", UriKind.Relative)}
            Dim rOffice2010Silver As New ResourceDictionary() With {.Source = New Uri("Styles/Office2010Silver.xaml", UriKind.Relative)}
            Dim rOffice2010Black As New ResourceDictionary() With {.Source = New Uri("Styles/Office2010Black.xaml", UriKind.Relative)}
            Dim rAlrevo50 As New ResourceDictionary() With {.Source = New Uri("Styles/Alrevo50.xaml", UriKind.Relative)}

            ' Dictionary füllen
            resList.Add(rOffice2010Blue.Source.OriginalString, Nothing)
            resList.Add(rOffice2010Silver.Source.OriginalString, Nothing)
            resList.Add(rOffice2010Black.Source.OriginalString, Nothing)
            resList.Add(rAlrevo50.Source.OriginalString, Nothing)

            ' Merged dictionaries are matched by the exact relative URI text used above.
            For Each res In Application.Current.Resources.MergedDictionaries
                If resList.ContainsKey(res.Source.OriginalString) Then resList(res.Source.OriginalString) = res
            Next


            ' Each case leaves a fixed set merged: none for 0, Blue and Silver for 1, and Blue
            ' plus only Black or Alrevo50 for 3 or 4, with Blue alone for 2. New dictionaries are
            ' appended, and in WPF a later merged dictionary wins for keys it shares with earlier
            ' ones.
            Select Case cmbTheme1.SelectedIndex

                Case 0
                    ' Remove
                    If Not resList(rOffice2010Blue.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Blue.Source.OriginalString))
                    If Not resList(rOffice2010Silver.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Silver.Source.OriginalString))
                    If Not resList(rOffice2010Black.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Black.Source.OriginalString))
                    If Not resList(rAlrevo50.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rAlrevo50.Source.OriginalString))

                Case 1
                    ' Office2010Silver
                    If resList(rOffice2010Blue.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rOffice2010Blue)
                    If resList(rOffice2010Silver.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rOffice2010Silver)
                    If Not resList(rOffice2010Black.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Black.Source.OriginalString))
                    If Not resList(rAlrevo50.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rAlrevo50.Source.OriginalString))

                Case 2
                    ' Office2010Blue
                    If resList(rOffice2010Blue.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rOffice2010Blue)
                    If Not resList(rOffice2010Silver.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Silver.Source.OriginalString))
                    If Not resList(rOffice2010Black.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Black.Source.OriginalString))
                    If Not resList(rAlrevo50.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rAlrevo50.Source.OriginalString))

                Case 3
                    ' Office2010Black
                    If resList(rOffice2010Blue.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rOffice2010Blue)
                    If Not resList(rOffice2010Silver.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Silver.Source.OriginalString))
                    If resList(rOffice2010Black.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rOffice2010Black)
                    If Not resList(rAlrevo50.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rAlrevo50.Source.OriginalString))

                Case 4
                    ' Alrevo 5.0
                    If resList(rOffice2010Blue.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rOffice2010Blue)
                    If Not resList(rOffice2010Silver.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Silver.Source.OriginalString))
                    If Not resList(rOffice2010Black.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Remove(resList(rOffice2010Black.Source.OriginalString))
                    If resList(rAlrevo50.Source.OriginalString) Is Nothing Then Application.Current.Resources.MergedDictionaries.Add(rAlrevo50)

            End Select

        End If
    End Sub

    ''' <summary>
    ''' DevExpress theme
    ''' </summary>
    Private Sub cmbTheme2_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbTheme2.SelectionChanged

        ' Runs at every selection change, including the one LoadSettings causes, so
        ' DevExpressTheme always holds the lookup for the current text.
        DevExpressTheme = DevExpress.Xpf.Core.Theme.FindTheme(CStr(cmbTheme2.SelectedItem))

    End Sub

    ''' <summary>
    ''' Hintergrund ändern
    ''' </summary>
    Private Sub cmbBackground_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        ' Attached in LoadSettings rather than through Handles, so selections made while the
        ' window is loading do not repaint the background.
        SetMainBackground()

    End Sub

    Private Sub cmbAccentColor_SelectedColorChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color)) Handles cmbAccentColor.SelectedColorChanged

        ' Unlike the background handlers, this one is bound with Handles. It therefore also runs
        ' when LoadSettings sets the stored accent colour, which applies it right away.
        SetAccentColor(cmbAccentColor.SelectedColor)

    End Sub

    ''' <summary>
    ''' Both colour pickers repaint through SetMainBackground. In modes that do not use a colour, a
    ''' change to it has no visible effect.
    ''' </summary>
    Private Sub cmbBackColor1_SelectedColorChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Color))
        SetMainBackground()
    End Sub

    Private Sub cmbBackColor2_SelectedColorChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Color))
        SetMainBackground()
    End Sub

    Private Sub lnkSelImage_Click(sender As Object, e As RoutedEventArgs) Handles lnkSelImage.Click

        ' The dialog opens on the path currently in Tag, and its filter comes from
        ' Tools.Graphic.GetImageExtensions.
        Dim dlg As New Microsoft.Win32.OpenFileDialog

        dlg.Filter = Tools.Graphic.GetImageExtensions
        dlg.FileName = CType(lnkSelImage.Tag, String)
        ' Only when the user confirms are the text, Tag and tooltip replaced and the background
        ' redrawn. The picture shows only in mode 4; in other modes the path is just held for
        ' later.
        If dlg.ShowDialog = True Then
            lnkSelImage.Text = Tools.File.FileOnly(dlg.FileName)
            lnkSelImage.Tag = dlg.FileName
            lnkSelImage.ToolTip = dlg.FileName
            ' set background
            SetMainBackground()
        End If

    End Sub

    ''' <summary>
    ''' Each assignment raises its change handler, so the theme dictionaries, the DevExpress theme,
    ''' the accent colour and the background are all reapplied at once.
    ''' </summary>
    Private Sub btnDefaultAppearance_Click(sender As Object, e As RoutedEventArgs) Handles btnDefaultAppearance.Click

        cmbTheme1.SelectedIndex = 0
        cmbTheme2.SelectedItem = "Office2010Silver"
        cmbAccentColor.SelectedColor = DefaultAccentColor
        cmbBackColor1.SelectedColor = DefaultBackgroundColor
        cmbBackColor2.SelectedColor = DefaultBackgroundColor
        ' The mode is set last, so after the colour handlers have repainted, SetMainBackground
        ' ends on mode 0 with a transparent background.
        cmbBackground.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Bound to both Checked and Unchecked, so the four text boxes can be edited only while the
    ''' manual proxy option is chosen.
    ''' </summary>
    Private Sub optProxyManual_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles optProxyManual.Checked, optProxyManual.Unchecked

        txtProxyHost.IsEnabled = optProxyManual.IsChecked.Value
        txtProxyPort.IsEnabled = optProxyManual.IsChecked.Value
        txtProxyUsername.IsEnabled = optProxyManual.IsChecked.Value
        txtProxyPassword.IsEnabled = optProxyManual.IsChecked.Value

    End Sub

    ''' <summary>
    ''' Turning autostart on checks the logbook option and enables every choice. LoadSettings relies
    ''' on this and then overrides the choice with the stored one.
    ''' </summary>
    Private Sub chkAutostart_Checked(sender As Object, e As RoutedEventArgs) Handles chkAutostart.Checked

        optAutoLogbook.IsChecked = True

        optAutoLogbook.IsEnabled = True
        optAutoDownload.IsEnabled = True
        optAutoImport.IsEnabled = True
        optAutoSync.IsEnabled = True
        optAutoStatistics.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Disables and clears every option, so SaveSettings then writes an empty value. LoadSettings
    ''' also calls this directly with Nothing arguments, which the body never reads.
    ''' </summary>
    Private Sub chkAutostart_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAutostart.Unchecked

        optAutoLogbook.IsEnabled = False
        optAutoDownload.IsEnabled = False
        optAutoImport.IsEnabled = False
        optAutoSync.IsEnabled = False
        optAutoStatistics.IsEnabled = False

        optAutoLogbook.IsChecked = False
        optAutoDownload.IsChecked = False
        optAutoImport.IsChecked = False
        optAutoSync.IsChecked = False
        optAutoStatistics.IsChecked = False

    End Sub


    ''' <summary>
    ''' Runs on three triggers: the box being checked or unchecked, through the handlers attached in
    ''' LoadSettings, and clicks on lnkLogRevision through Handles. When the box is checked it asks
    ''' for a day count in frmTaskDialog. When it is clear it stores 0. The new interval is saved
    ''' under Start/EquipWarn and put into EquipmentNotification at once, not on OK.
    ''' </summary>
    Private Sub chkLogRevision_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles lnkLogRevision.Click

        Dim s As String = CStr(EquipmentNotification)
        Dim v As Integer

        ' The dialog starts with 30 when the current value is not numeric or is 0. Otherwise it
        ' starts with the current day count.
        If Not IsNumeric(s) Then s = "30"

        ' IsChecked is nullable, and an undetermined state takes the unchecked branch.
        If chkLogRevision.IsChecked Then
            If s = "0" Then s = "30"
            Dim rDlg As New frmTaskDialog

            rDlg.Title = Me.Title
            rDlg.lblHeader.Text = lngDLL.LoadText(4572)        'Hinweis nach ... Tagen in der Kopfleiste der Taucherausrüstung anzeigen
            rDlg.lblMessage.Text = lngDLL.LoadText(4574)        'Geben Sie bitte das Intervall in Tagen für die Wiedervorlage ein (Empfohlen: 30)
            rDlg.txtInput.Text = s
            rDlg.Owner = Me

            If rDlg.ShowDialog = True Then
                s = rDlg.txtInput.Text
                ' Only numeric input greater than zero is accepted. For input 45, the value 45 is
                ' saved, kept in EquipmentNotification and shown in the link text. Any other input
                ' shows an error, stores 0 and clears the box.
                If IsNumeric(s) AndAlso ToNumericInt(s) > 0 Then
                    v = CType(s, Integer)
                    If v < 0 Then v = -v
                    SaveString("Start", "EquipWarn", v.ToString)
                    EquipmentNotification = v
                    lnkLogRevision.Text = lngDLL.LoadText(4573, v.ToString)
                    If Tools.SystemTools.RunsOnWin10(19041) Then Logbook.Equipment.ShowRevisionWarning()
                Else
                    ' Ungültige werte
                    MessageBox.Show(lngDLL.LoadText(18136), lngDLL.LoadText(18539), MessageBoxButton.OK, MessageBoxImage.Error)
                    SaveString("Start", "EquipWarn", "0")
                    EquipmentNotification = 0
                    lnkLogRevision.Text = lngDLL.LoadText(4572)
                    ' Clearing the box raises Unchecked, which runs this handler again through its
                    ' else branch. That branch stores 0 again and clears scheduled notifications.
                    chkLogRevision.IsChecked = False
                End If
            Else
                ' If the dialog is cancelled, the box stays checked only when an interval was
                ' already set. With no interval it is cleared, which runs this handler again and
                ' stores 0.
                If EquipmentNotification = 0 Then
                    lnkLogRevision.Text = lngDLL.LoadText(4572)        'Hinweis nach ... Tagen in der Kopfleiste der Taucherausrüstung anzeigen
                    chkLogRevision.IsChecked = False
                End If
            End If

        Else
            ' Unchecking the box turns the reminder off by storing a zero interval.
            SaveString("Start", "EquipWarn", "0")
            EquipmentNotification = 0
            lnkLogRevision.Text = lngDLL.LoadText(4572)        'Hinweis nach ... Tagen in der Kopfleiste der Taucherausrüstung anzeigen
            If Tools.SystemTools.RunsOnWin10 Then Logbook.Equipment.ClearScheduledNotifications(True)
        End If

        ' The link is visible only while the box is checked. GetValueOrDefault treats an
        ' undetermined state as unchecked.
        lnkLogRevision.Visibility = If(chkLogRevision.IsChecked.GetValueOrDefault(), Visibility.Visible, Visibility.Collapsed)

    End Sub

#End Region


#Region "Sidebar"

    ''' <summary>
    ''' Copies the selected treeSidebar1 item into the matching root of treeSidebar2. Only child
    ''' items are handled: if the parent is not a TreeViewImageItem, for example for a root, nothing
    ''' happens.
    ''' </summary>
    Private Sub btnSidebarAdd_Click(sender As Object, e As EventArgs) Handles btnSidebarAdd.Click

        If treeSidebar1.SelectedItem Is Nothing Then Exit Sub

        Dim itm As TreeViewImageItem = CType(treeSidebar1.SelectedItem, TreeViewImageItem)
        Dim itm2 As TreeViewImageItem

        If Not TypeOf (itm.Parent) Is TreeViewImageItem Then
            Exit Sub
        End If

        ' The parent's Tag decides the target: Import goes to root 1 and Export to root 2. Any
        ' other tag adds nothing.
        Select Case CType(itm.Parent, TreeViewImageItem).Tag.ToString

            Case "Import"
                itm2 = CType(treeSidebar2.Items(1), TreeViewImageItem)
                ' Prüfen, ob schon vorhanden
                If (From itm3 As TreeViewImageItem In CType(treeSidebar2.Items(1), TreeViewImageItem).Items
                    Where itm3.Tag = itm.Tag).FirstOrDefault() Is Nothing Then
                    ' A clone is added only if no item with the same Tag is already there, so each
                    ' import or export appears at most once. The target root is then expanded to
                    ' show it.
                    itm2.Items.Add(itm.Clone())
                    itm2.IsExpanded = True
                End If

            Case "Export"
                itm2 = CType(treeSidebar2.Items(2), TreeViewImageItem)
                ' Prüfen, ob schon vorhanden
                If (From itm3 As TreeViewImageItem In CType(treeSidebar2.Items(2), TreeViewImageItem).Items
                    Where itm3.Tag = itm.Tag).FirstOrDefault() Is Nothing Then
                    itm2.Items.Add(itm.Clone())
                    itm2.IsExpanded = True
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Removes the selected item from its parent root. A root's parent is not a TreeViewImageItem,
    ''' so the three roots cannot be removed.
    ''' </summary>
    Private Sub btnSidebarRem_Click(sender As Object, e As RoutedEventArgs) Handles btnSidebarRem.Click

        Dim itm As TreeViewImageItem
        If treeSidebar2.SelectedItem Is Nothing Then Exit Sub
        itm = CType(treeSidebar2.SelectedItem, TreeViewImageItem)

        ' The removal is done on the parent item's Items collection, where child items live.
        If TypeOf (itm.Parent) Is TreeViewImageItem Then
            CType(itm.Parent, TreeViewImageItem).Items.Remove(treeSidebar2.SelectedItem)
        End If

    End Sub

    ''' <summary>
    ''' Moves the selected child one place up among its siblings. Removing and reinserting it at i -
    ''' 1 changes the order that SaveSettings writes.
    ''' </summary>
    Private Sub btnSidebarUp_Click(sender As Object, e As RoutedEventArgs) Handles btnSidebarUp.Click

        Dim itm As TreeViewImageItem
        Dim MapItem As TreeViewImageItem
        Dim i As Integer

        If treeSidebar2.SelectedItem Is Nothing Then Exit Sub
        itm = CType(treeSidebar2.SelectedItem, TreeViewImageItem)

        If TypeOf (itm.Parent) Is TreeViewImageItem Then
            MapItem = CType(itm.Parent, TreeViewImageItem)
            i = MapItem.Items.IndexOf(itm)
            ' Example: an item at index 2 goes to 1, and the first item, at 0, stays where it is.
            ' IsSelected is set again so repeated clicks keep moving the same item.
            If i > 0 Then
                MapItem.Items.Remove(itm)
                MapItem.Items.Insert(i - 1, itm)
                itm.IsSelected = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves the selected child one place down among its siblings.
    ''' </summary>
    Private Sub btnSidebarDown_Click(sender As Object, e As RoutedEventArgs) Handles btnSidebarDown.Click

        Dim itm As TreeViewImageItem
        Dim MapItem As TreeViewImageItem
        Dim i As Integer

        If treeSidebar2.SelectedItem Is Nothing Then Exit Sub
        itm = CType(treeSidebar2.SelectedItem, TreeViewImageItem)

        If TypeOf (itm.Parent) Is TreeViewImageItem Then
            MapItem = CType(itm.Parent, TreeViewImageItem)
            i = MapItem.Items.IndexOf(itm)
            ' The last child, at Count - 1, stays where it is. Any other child is removed and
            ' reinserted at i + 1, then selected again.
            If i < MapItem.Items.Count - 1 Then
                MapItem.Items.Remove(itm)
                MapItem.Items.Insert(i + 1, itm)
                itm.IsSelected = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' A double-click adds the selected item. When no suitable item is selected,
    ''' btnSidebarAdd_Click leaves the trees unchanged.
    ''' </summary>
    Private Sub treeSidebar1_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles treeSidebar1.MouseDoubleClick
        btnSidebarAdd_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A double-click removes the selected entry. Roots and an empty selection leave the tree
    ''' unchanged.
    ''' </summary>
    Private Sub treeSidebar2_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles treeSidebar2.MouseDoubleClick
        btnSidebarRem_Click(Nothing, Nothing)
    End Sub

#End Region


#Region "Dateityp"

    ''' <summary>
    ''' Dateierweiterung und Benutzereinstellungen der Applikation
    ''' </summary>
    Private Sub btnFileType_Click(sender As Object, e As RoutedEventArgs) Handles btnFileType.Click

        ' Starts FileAssociation.exe from the application folder. If the file is not there, only
        ' an error message is shown.
        Dim MyExecute As New Process
        Dim MyName As String

        MyName = Common.AppPath & "FileAssociation.exe"

        If File.Exists(MyName) = True Then
            Try
                MyExecute.StartInfo.FileName = MyName
                ' The runas verb needs UseShellExecute, and it asks Windows to run the tool with
                ' elevation. If the user declines, Start throws, and the catch below shows the
                ' message.
                MyExecute.StartInfo.UseShellExecute = True
                MyExecute.StartInfo.Verb = "runas"
                MyExecute.Start()
                'Finish
                MyExecute.WaitForExit()
                ' WaitForExit blocks this window until the tool has finished. The process object
                ' is then released.
                MyExecute.Close()
                ' The success message follows any exit, whatever exit code the tool returned.
                MessageBox.Show("File association completed!", "File Association", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "File Association", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            MessageBox.Show("FileAssociation.exe file not found!", "File Association", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub

#End Region


#Region "Tauchgangliste"

    ''' <summary>
    ''' Pairs a stored field key with a translated label. Equality and ordering use only Field, so a
    ''' probe with an empty label finds the catalogue item in LoadDiveList. The lists display Label
    ''' through ToString.
    ''' </summary>
    Private Class ColumnItem
        Implements IComparable, IEquatable(Of ColumnItem)

        Private m_Field As String
        Private m_Label As String

        Public Property Field As String
            Get
                Return m_Field
            End Get
            Set(value As String)
                m_Field = value
            End Set
        End Property

        Public Property Label As String
            Get
                Return m_Label
            End Get
            Set(value As String)
                m_Label = value
            End Set
        End Property

        Public Sub New()
            m_Field = ""
            m_Label = ""
        End Sub

        Public Sub New(pField As String, pLabel As String)
            m_Field = pField
            m_Label = pLabel
        End Sub

        ''' <summary>
        ''' Orders by Field with String.CompareTo, which is culture-sensitive. Any object that is
        ''' not a ColumnItem raises ArgumentException.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is ColumnItem Then
                Dim OtherColumn As ColumnItem = CType(obj, ColumnItem)
                Return m_Field.CompareTo(OtherColumn.m_Field)
            Else
                Throw New ArgumentException("Object is not a Column")
            End If
        End Function

        ''' <summary>
        ''' Labels are ignored, so a Depth column equals any other Depth column whatever language
        ''' its label is in.
        ''' </summary>
        Public Overloads Function Equals(other As ColumnItem) As Boolean Implements IEquatable(Of ColumnItem).Equals
            If m_Field = other.Field Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Nothing goes through Object.Equals, which gives False for a real instance. Objects of
        ''' any other type are unequal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then
                Return MyBase.Equals(obj)
            ElseIf TypeOf obj Is ColumnItem Then
                Return Equals(CType(obj, ColumnItem))
            End If
            Return False
        End Function

        ''' <summary>
        ''' Both operators call Equals on the left operand, so that operand must not be Nothing.
        ''' </summary>
        Public Shared Operator =(Column1 As ColumnItem, Column2 As ColumnItem) As Boolean
            Return Column1.Equals(Column2)
        End Operator

        Public Shared Operator <>(Column1 As ColumnItem, Column2 As ColumnItem) As Boolean
            Return Not Column1.Equals(Column2)
        End Operator

        ''' <summary>
        ''' The label is what the lists display and what SaveDiveList reads through the Label
        ''' property.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_Label
        End Function

    End Class

    Private Sub btnListAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnListAdd.Click

        If lstListFields.SelectedItem Is Nothing Then Exit Sub
        ' Contains uses ColumnItem.Equals, so the same field cannot be added twice even as a
        ' different instance.
        If lstListSel.Items.Contains(lstListFields.SelectedItem) Then Exit Sub
        lstListSel.Items.Add(lstListFields.SelectedItem)
        lstListSel.SelectedIndex = lstListSel.Items.Count - 1

    End Sub

    Private Sub btnListRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnListRemove.Click

        If lstListSel.SelectedItem Is Nothing Then Exit Sub
        lstListSel.Items.Remove(lstListSel.SelectedItem)

    End Sub

    ''' <summary>
    ''' Moves the selected column one place up. The guard stops at the first entry or when nothing
    ''' is selected.
    ''' </summary>
    Private Sub btnListUp_Click(sender As Object, e As RoutedEventArgs) Handles btnListUp.Click

        If lstListSel.SelectedItem Is Nothing OrElse lstListSel.SelectedIndex <= 0 Then Exit Sub
        Dim itm As ColumnItem = CType(lstListSel.SelectedItem, ColumnItem)
        Dim idx As Integer = lstListSel.SelectedIndex

        ' The item is removed and inserted again one place earlier. For example, SelectedIndex 3
        ' moves to 2 and stays selected.
        lstListSel.Items.Remove(lstListSel.SelectedItem)
        lstListSel.Items.Insert(idx - 1, itm)
        lstListSel.SelectedIndex = idx - 1

    End Sub

    Private Sub btnListDown_Click(sender As Object, e As RoutedEventArgs) Handles btnListDown.Click

        ' The last entry, at Count - 1, cannot move down. Otherwise the item moves to idx + 1 and
        ' stays selected.
        If lstListSel.SelectedItem Is Nothing OrElse lstListSel.SelectedIndex >= lstListSel.Items.Count - 1 Then Exit Sub
        Dim itm As ColumnItem = CType(lstListSel.SelectedItem, ColumnItem)
        Dim idx As Integer = lstListSel.SelectedIndex

        lstListSel.Items.Remove(lstListSel.SelectedItem)
        lstListSel.Items.Insert(idx + 1, itm)
        lstListSel.SelectedIndex = idx + 1

    End Sub

    ''' <summary>
    ''' A double-click on a field adds it, with the same checks as the add button.
    ''' </summary>
    Private Sub lstListFields_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        btnListAdd_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' A double-click on a selected column removes it.
    ''' </summary>
    Private Sub lstListSel_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        btnListRemove_Click(Nothing, Nothing)

    End Sub

#End Region


#Region "Sprache"

    ''' <summary>
    ''' Combo entry with a flag picture and the language name. ToString returns the name, which
    ''' cmbLanguage_SelectionChanged compares and SaveSettings stores as the language.
    ''' </summary>
    Private Class LangItem

        Public Property Flag As ImageSource
        Public Property Text As String

        Public Sub New()
            Flag = Nothing
            Text = ""
        End Sub

        Public Sub New(pFlag As ImageSource, pText As String)
            Flag = pFlag
            Text = pText
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function

    End Class

#End Region


#Region "Widgets"

    ''' <summary>
    ''' Entry in the widget lists. In lstWidgets, MaxCount is how many more instances may still be
    ''' added and CurIndex is the last instance number given out. Entries in lstWidgetsSel are
    ''' clones that keep the instance number they were given.
    ''' </summary>
    Private Class WidgetItem
        Implements ICloneable

        ''' <summary>
        ''' Default values for the empty constructor: one instance allowed and no number given out
        ''' yet.
        ''' </summary>
        Public Property Label As String = ""
        Public Property WidgetName As String = ""
        Public Property MaxCount As Integer = 1
        Public Property CurIndex As Integer = 0

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Konstruktor
        ''' </summary>
        ''' <param name="pLabel">Zieltext</param>
        ''' <param name="pWidgetName">Widget Text</param>
        ''' <param name="pMaxCount">Maximale Anzahl</param>
        Public Sub New(pLabel As String, pWidgetName As String, pMaxCount As Integer)
            Label = pLabel
            WidgetName = pWidgetName
            MaxCount = pMaxCount
            CurIndex = 0
        End Sub

        ''' <summary>
        ''' Konstruktor 
        ''' </summary>
        ''' <param name="pLabel">Zieltext</param>
        ''' <param name="pWidgetName">Widget Text</param>
        ''' <param name="pMaxCount">Maximale Anzahl</param>
        ''' <param name="pCurIndex">Aktueller Index</param>
        Public Sub New(pLabel As String, pWidgetName As String, pMaxCount As Integer, pCurIndex As Integer)
            Label = pLabel
            WidgetName = pWidgetName
            MaxCount = pMaxCount
            CurIndex = pCurIndex
        End Sub

        Public Overrides Function ToString() As String
            Return Label
        End Function

        ''' <summary>
        ''' Copies all four values into a new instance, so a selected entry keeps its number when
        ''' the catalogue entry's counters change later.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New WidgetItem(Label, WidgetName, MaxCount, CurIndex)
        End Function

    End Class

    ''' <summary>
    ''' Builds the catalogue from each widget class's MaxCount, then replays the stored Name#Index
    ''' list. Each occurrence lowers the remaining count, sets the instance number and adds a clone
    ''' to the selected list.
    ''' </summary>
    Private Sub LoadWidgets()

        Dim a As String()
        Dim mw As WidgetItem

        ' Widgetswahl
        lstWidgets.Items.Clear()
        lstWidgets.Items.Add(New WidgetItem(lngDLL.LoadText(18018, True), "Weather", Controls.Widgets.Weather.MaxCount))

        lstWidgets.Items.Add(New WidgetItem(lngDLL.LoadText(18165), "Slideshow", Controls.Widgets.Slideshow.MaxCount))

        lstWidgets.Items.Add(New WidgetItem(lngDLL.LoadText(13033), "Brevet", Controls.Widgets.Brevet.MaxCount))

        ' Ausgewählte Widgets
        For Each w As String In GetString("Mainwindow", "Widgets", "").Split(CChar(","))
            ' Example: 'Weather#1,Weather#2' lowers Weather's MaxCount by two, leaves CurIndex at
            ' 2 and adds two selected entries numbered 1 and 2. An empty stored value gives one
            ' empty name that matches no widget.
            a = w.Split(CChar("#"))
            For Each mw In lstWidgets.Items
                ' A stored count above MaxCount drives the remaining count below zero.
                ' btnWidgetAdd_Click then adds no further instance of that widget.
                If mw.WidgetName = a(0) Then
                    mw.MaxCount -= 1
                    If a.Length < 2 Then
                        mw.CurIndex += 1
                    Else
                        ' An entry without '#' takes the next number. An entry with '#' uses the
                        ' stored number, which CInt must be able to parse.
                        mw.CurIndex = CInt(a(1))
                    End If
                    lstWidgetsSel.Items.Add(mw.Clone())
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Writes each selected widget as Name#Index, joined by commas in list order, which is the
    ''' format LoadWidgets reads. An empty list stores an empty string.
    ''' </summary>
    Private Sub SaveWidgets()

        Dim s As String = ""
        Dim itm As WidgetItem

        If lstWidgetsSel.Items.Count > 0 Then
            For Each itm In lstWidgetsSel.Items
                ' CurIndex is appended through string concatenation, so it is written as plain
                ' digits.
                s &= itm.WidgetName & "#" & itm.CurIndex & ","
            Next
            s = s.TrimEnd(CChar(","))
        End If

        SaveString("Mainwindow", "Widgets", s)

    End Sub

    ''' <summary>
    ''' Adding uses up one remaining slot and gives the clone the next instance number. Example:
    ''' with MaxCount 2 and CurIndex 0, the clone is numbered 1 and one slot remains.
    ''' </summary>
    Private Sub btnWidgetAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnWidgetAdd.Click

        Dim itm As WidgetItem = CType(lstWidgets.SelectedItem, WidgetItem)

        If itm Is Nothing Then Exit Sub

        ' With MaxCount at 0 or below, nothing is added.
        If itm.MaxCount > 0 Then

            itm.MaxCount -= 1
            itm.CurIndex += 1
            lstWidgetsSel.Items.Add(itm.Clone)
            lstWidgetsSel.SelectedIndex = lstWidgetsSel.Items.Count - 1

        End If

    End Sub

    ''' <summary>
    ''' Removing gives the slot back to the catalogue entry with the same WidgetName. CurIndex is
    ''' not lowered, so the next instance added gets a higher number than the one removed.
    ''' </summary>
    Private Sub btnWidgetRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnWidgetRemove.Click

        If lstWidgetsSel.SelectedItem Is Nothing Then Exit Sub

        ' Only the first catalogue entry with that name gets its slot back.
        For Each mw As WidgetItem In lstWidgets.Items
            If mw.WidgetName = CType(lstWidgetsSel.SelectedItem, WidgetItem).WidgetName Then
                mw.MaxCount += 1
                Exit For
            End If
        Next

        ' The selection then moves to the last entry, or to -1 when the list is empty.
        lstWidgetsSel.Items.Remove(lstWidgetsSel.SelectedItem)
        lstWidgetsSel.SelectedIndex = lstWidgetsSel.Items.Count - 1

    End Sub

    ''' <summary>
    ''' Moves the selected widget one place up, which changes the order SaveWidgets writes. The
    ''' first entry stays where it is.
    ''' </summary>
    Private Sub btnWidgetUp_Click(sender As Object, e As RoutedEventArgs) Handles btnWidgetUp.Click

        Dim itm As WidgetItem
        Dim i As Integer

        If lstWidgetsSel.SelectedItem Is Nothing OrElse lstWidgetsSel.SelectedIndex <= 0 Then Exit Sub

        itm = CType(lstWidgetsSel.SelectedItem, WidgetItem)
        i = lstWidgetsSel.SelectedIndex

        lstWidgetsSel.Items.Remove(lstWidgetsSel.SelectedItem)
        lstWidgetsSel.Items.Insert(i - 1, itm)
        lstWidgetsSel.SelectedIndex = i - 1

    End Sub

    ''' <summary>
    ''' Moves the selected widget one place down. The last entry, at Count - 1, stays where it is.
    ''' </summary>
    Private Sub btnWidgetDown_Click(sender As Object, e As RoutedEventArgs) Handles btnWidgetDown.Click

        Dim itm As WidgetItem
        Dim i As Integer

        If lstWidgetsSel.SelectedItem Is Nothing OrElse lstWidgetsSel.SelectedIndex >= lstWidgetsSel.Items.Count - 1 Then Exit Sub

        itm = CType(lstWidgetsSel.SelectedItem, WidgetItem)
        i = lstWidgetsSel.SelectedIndex

        lstWidgetsSel.Items.Remove(lstWidgetsSel.SelectedItem)
        lstWidgetsSel.Items.Insert(i + 1, itm)
        lstWidgetsSel.SelectedIndex = i + 1

    End Sub

    ''' <summary>
    ''' A double-click adds the selected widget, with the same slot limit as the add button.
    ''' </summary>
    Private Sub lstWidgets_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        btnWidgetAdd_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' A double-click removes the selected widget and returns its slot.
    ''' </summary>
    Private Sub lstWidgetsSel_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        btnWidgetRemove_Click(Nothing, Nothing)

    End Sub

#End Region


#Region "Folders"

    ''' <summary>
    ''' Shows the main data folder as a link and lists the log file and the dependent folders below
    ''' it. Trailing backslashes are trimmed for display only. It runs again after each folder
    ''' change, so the list follows the current paths.
    ''' </summary>
    Private Sub LoadFolders()

        ' lnkFolder1's text is also overwritten in lnkFolder1_Click before this runs again.
        lnkFolder1.Text = Common.AppDocumentsPath
        lblFolder2.Text = LogFile & vbNewLine
        lblFolder2.Text &= AppDocumentsPath & "CSS" & vbNewLine
        lblFolder2.Text &= AppEquipmentSetPath.TrimEnd("\"c) & vbNewLine
        lblFolder2.Text &= AppFilterPath.TrimEnd("\"c) & vbNewLine
        lblFolder2.Text &= AppLayoutPath.TrimEnd("\"c) & vbNewLine
        lblFolder2.Text &= AppReportPath.TrimEnd("\"c) & vbNewLine
        lblFolder2.Text &= AppReportPath2.TrimEnd("\"c) & vbNewLine
        lblFolder2.Text &= AppTemplatePath.TrimEnd("\"c)

    End Sub

    ''' <summary>
    ''' Hauptordner für Datentabelle und benutzerdefinierte Daten
    ''' </summary>
    Private Sub lnkFolder1_Click(sender As Object, e As RoutedEventArgs) Handles lnkFolder1.Click

        ' Moves the data folder. After the user picks a folder, this closes the open log database
        ' if it sits directly in the current folder and can copy the files. It then switches the
        ' paths, creates the folders, reopens the log, downloads documents and stores the new path
        ' at once.
        Dim dlg As New Forms.FolderBrowserDialog
        Dim db As Boolean = False

        dlg.Description = lblFolder1.Text
        dlg.SelectedPath = Common.AppDocumentsPath

        If dlg.ShowDialog = Forms.DialogResult.OK Then

            Cursor = Input.Cursors.Wait
            lnkFolder1.Text = dlg.SelectedPath

            Dim ob As String = Tools.File.PathOnly(Common.LogFile)
            ' The database is closed only when the log file's folder plus a backslash equals
            ' AppDocumentsPath exactly, so its file is not open during the copy. db remembers this
            ' so the log can be reopened afterwards.
            If ob & "\" = Common.AppDocumentsPath AndAlso LogDB.IsOpen Then
                db = True
                LogDB.CloseDB()
            End If

            ' Daten kopieren?
            If MessageBox.Show(lngDLL.LoadText(7142), lngDLL.LoadText(7143), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                ' Copy files and folders, continue if any error on copy
                Try
                    ' CopyDirectory is called with overwrite set to False. Any error is shown and
                    ' the copy stops, but the folder switch below still takes place.
                    My.Computer.FileSystem.CopyDirectory(Common.AppDocumentsPath, dlg.SelectedPath, False)
                    ' LogFile is pointed at the copy in the new folder only when the database was
                    ' closed above and the copy did not throw. Otherwise LogFile keeps its old
                    ' path.
                    If db Then
                        ' set new log filename
                        LogFile = Path.Combine(dlg.SelectedPath, Tools.File.FileOnly(LogFile))
                        ' The next start opens the moved copy.
                        SaveString("Start", "History01", LogFile)
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Copy Folder", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            ' Pfade setzen
            SetFolders(dlg.SelectedPath)

            ' Ordner erstellen
            CreateFolders()
            ' The log is reopened only if it was closed above, after SetFolders and CreateFolders
            ' have run.
            If db Then OpenLogbook()
            Dim MyUpdate As New Tools.Update
            MyUpdate.DownloadDocuments()

            LoadFolders()

            ' Stored here rather than in SaveSettings, so the folder change stays even if the
            ' dialog is then cancelled.
            SaveString("Start", "AppDocumentsPath", Common.AppDocumentsPath)

            Cursor = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Hauptordner für Datentabelle und benutzerdefinierte Daten auf Standard zurück setzen
    ''' </summary>
    Private Sub btnDefaultFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnDefaultFolder.Click

        ' Resets to a folder named after ProgramTitle under My Documents, with a trailing
        ' backslash to match the form AppDocumentsPath is compared in. Nothing is copied and the
        ' open log is not touched.
        SetFolders(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ProgramTitle & "\"))
        CreateFolders()
        Dim MyUpdate As New Tools.Update
        MyUpdate.DownloadDocuments()
        LoadFolders()
        ' The stored value is cleared rather than set to the default path.
        SaveString("Start", "AppDocumentsPath", "")

    End Sub

#End Region


End Class
End Namespace
