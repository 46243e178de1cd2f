' Edits the open dive's profile data, exports profile data and graphics, and saves and restores
' the window layout. The profile editors share one cycle: the ProfileB builder is changed first,
' then ApplyProfileBuilder pushes it into the charts, lstProfileData.LoadData reloads the data
' list, and DataChanged marks the dive as unsaved. Split and gas-switch commands read the position
' of Profile1's cursor line, so they switch the cursor tool on first. Layout files are read and
' written through LayoutCtrl, whose per-element XML events store sizing flags and label positions.
' The customization handlers keep the layout ribbon in step with the item selected in the
' designer.
Imports Alrevo.Charts
Imports Alrevo.Controls
Imports Alrevo.Tools
Imports Alrevo.UI
Imports Alrevo.Logbook
Imports Alrevo.Calculations
Imports DevExpress.Xpf.PropertyGrid
Imports System.Drawing.Printing
Imports System.IO
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon.Customization
Imports DevExpress.Xpf.Utils
Imports DevExpress.Xpf.LayoutControl
Imports System.Xml
Imports Alrevo.Printing
Imports DevExpress.Map
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports GMap.NET

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow


#Region "Dateneditor: Profile"
    ''' <summary>
    ''' Sets the chosen chart type before Refresh, so the redraw uses the new type. The type name is
    ''' stored under the "Logbook" key named after the panel, so each of the five panels keeps its
    ''' own setting.
    ''' </summary>
    Private Sub ChangeProfileType(ByVal TargetName As String, ByVal ProfileType As Controls.Profile.eProfileType)
        Select Case TargetName
            Case "Profile2"
                SetProfileType(Profile2, ProfileType)
                Profile2.Refresh()
                SaveString("Logbook", "Profile2", ProfileType.ToString)

            Case "Profile3"
                SetProfileType(Profile3, ProfileType)
                Profile3.Refresh()
                SaveString("Logbook", "Profile3", ProfileType.ToString)

            Case "Profile4"
                SetProfileType(Profile4, ProfileType)
                Profile4.Refresh()
                SaveString("Logbook", "Profile4", ProfileType.ToString)

            Case "Profile5"
                SetProfileType(Profile5, ProfileType)
                Profile5.Refresh()
                SaveString("Logbook", "Profile5", ProfileType.ToString)

            ' Unknown target names fall through to Profile1. Only Profile1 loads bookmarks for the
            ' Depth type, and it does so before the redraw.
            Case Else
                SetProfileType(Profile1, ProfileType)
                If ProfileType = Controls.Profile.eProfileType.Depth Then LoadBookmarks()
                Profile1.Refresh()
                SaveString("Logbook", "Profile1", ProfileType.ToString)
        End Select
    End Sub
    ''' <summary>
    ''' Does the same as the "Profile3" branch of ChangeProfileType: it changes only Profile3's
    ''' type, redraws it and stores the choice.
    ''' </summary>
    Private Sub ChangeStatusType(ByVal ProfileType As Controls.Profile.eProfileType)
        SetProfileType(Profile3, ProfileType)
        Profile3.Refresh()
        SaveString("Logbook", "Profile3", ProfileType.ToString)
    End Sub
    Private Sub PasteProfile()
        Dim dlgPaste As frmProfilePaste

        ' Slot 1 decides whether anything can be pasted. If it is empty, only an information
        ' message is shown, even if other slots hold data.
        If ProfileB.ClipboardContains(1) Then
            dlgPaste = New frmProfilePaste
            ' Each box starts checked only when the clipboard holds that profile. The user can
            ' then uncheck profiles they don't want pasted.
            dlgPaste.chkProfile1.IsChecked = ProfileB.ClipboardContains(1)
            dlgPaste.chkProfile2.IsChecked = ProfileB.ClipboardContains(2)
            dlgPaste.chkProfile3.IsChecked = ProfileB.ClipboardContains(3)
            dlgPaste.chkProfile4.IsChecked = ProfileB.ClipboardContains(4)
            dlgPaste.chkProfile5.IsChecked = ProfileB.ClipboardContains(5)

            dlgPaste.Owner = Me
            If dlgPaste.ShowDialog Then
                ' The paste goes into the builder at the position picked in the dialog. The usual
                ' cycle then follows: apply to the charts, reload the list, mark the dive changed.
                ProfileB.PasteFromClipboard(dlgPaste.PastePosition, dlgPaste.chkProfile1.IsChecked, dlgPaste.chkProfile2.IsChecked, dlgPaste.chkProfile3.IsChecked, dlgPaste.chkProfile4.IsChecked, dlgPaste.chkProfile5.IsChecked)
                ApplyProfileBuilder()
                lstProfileData.LoadData(ProfileB)
                DataChanged = True
            End If
        Else
            MessageBox.Show(lngDLL.LoadText(17609), lngDLL.LoadText(18190), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub
    ''' <summary>
    ''' A profile selector comes first, and its ReturnValue picks which profiles are exported. Only
    ''' the file-based formats then open a save dialog.
    ''' </summary>
    Private Sub ExportProfileData(ByVal ExportFormat As eExportFormat)
        Dim dlg As frmProfileSelector
        Dim dlgSave As Microsoft.Win32.SaveFileDialog

        dlg = New frmProfileSelector
        dlgSave = New Microsoft.Win32.SaveFileDialog
        dlg.Owner = Me

        If dlg.ShowDialog Then
            ' The default name joins a localized label with the dive number. Print also uses it as
            ' the document title.
            dlgSave.FileName = lngDLL.LoadText(18004) & " " & txtNumber.Text

            Select Case ExportFormat
                Case eExportFormat.ClipboardData
                    ' Clipboard and print exports write no file, so no save dialog is shown.
                    lstProfileData.CopyToClipboard(dlg.ReturnValue)

                Case eExportFormat.PrintData
                    lstProfileData.Print(dlg.ReturnValue, dlgSave.FileName)

                Case eExportFormat.CSV
                    dlgSave.Filter = "Comma Separated (*.csv)|*.csv"
                    If dlgSave.ShowDialog Then
                        lstProfileData.ExportToCSV(dlg.ReturnValue, dlgSave.FileName)
                    End If

                Case eExportFormat.Excel
                    dlgSave.Filter = "Excel 97-2003 (*.xls)|*.xls|Excel 2007 (*.xlsx)|*.xlsx"
                    If dlgSave.ShowDialog Then
                        lstProfileData.ExportToExcel(dlg.ReturnValue, dlgSave.FileName)
                    End If

                Case eExportFormat.Text
                    dlgSave.Filter = "Text (*.txt)|*.txt"
                    If dlgSave.ShowDialog Then
                        lstProfileData.ExportToText(dlg.ReturnValue, dlgSave.FileName)
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Printing always uses Profile1 and skips the format dialog. The clipboard and image exports
    ''' combine the checked profiles into one bitmap of the chosen size.
    ''' </summary>
    Private Sub ExportProfileGraphic(ByVal ExportFormat As eExportFormat)
        Dim ProfileWidth As Integer = 800
        Dim ProfileHeight As Integer = 600
        Dim dlg As frmProfileFormat
        Dim Profiles As List(Of Controls.Profile)

        If ExportFormat = eExportFormat.PrintGraphic Then
            Printing.Print.Profile(Profile1, lngDLL.LoadText(18004) & " " & txtNumber.Text)
        Else
            dlg = New frmProfileFormat
            Profiles = New List(Of Controls.Profile)
            ' Starts at 800 x 600 with the first three profiles checked. Boxes 4 and 5 keep
            ' whatever state the dialog gives them.
            dlg.txtWidth.Text = ProfileWidth
            dlg.txtHeight.Text = ProfileHeight
            dlg.chkProfile1.IsChecked = True
            dlg.chkProfile2.IsChecked = True
            dlg.chkProfile3.IsChecked = True

            dlg.Owner = Me
            If dlg.ShowDialog Then
                ' A size is taken only when it is numeric and at most 5000. For example, "6000" or
                ' "abc" leaves the width at 800.
                If IsNumeric(dlg.txtWidth.Text) AndAlso CInt(dlg.txtWidth.Text) <= 5000 Then ProfileWidth = CInt(dlg.txtWidth.Text)
                If IsNumeric(dlg.txtHeight.Text) AndAlso CInt(dlg.txtHeight.Text) <= 5000 Then ProfileHeight = CInt(dlg.txtHeight.Text)
                If dlg.chkProfile1.IsChecked Then Profiles.Add(Profile1)
                If dlg.chkProfile2.IsChecked Then Profiles.Add(Profile2)
                If dlg.chkProfile3.IsChecked Then Profiles.Add(Profile3)
                If dlg.chkProfile4.IsChecked Then Profiles.Add(Profile4)
                If dlg.chkProfile5.IsChecked Then Profiles.Add(Profile5)

                Select Case ExportFormat
                    Case eExportFormat.ClipboardGraphic
                        ' The profiles are combined in the order they were added (1 to 5),
                        ' skipping unchecked ones. An empty list still reaches
                        ' CombineProfileImages.
                        Clipboard.SetImage(Graphic.CombineProfileImages(New System.Drawing.Size(ProfileWidth, ProfileHeight), Profiles))

                    Case eExportFormat.Image
                        Graphic.SaveImage(Graphic.CombineProfileImages(New System.Drawing.Size(ProfileWidth, ProfileHeight), Profiles))
                End Select
            End If
        End If
    End Sub
    Private Sub ChangeInterval()
        Dim dlg As frmTaskDialog

        dlg = New frmTaskDialog
        dlg.Title = lngDLL.LoadText(18539)
        dlg.picIcon.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Time32x32.png")
        dlg.Owner = Me
        dlg.lblHeader.Text = lngDLL.LoadText(18539)
        dlg.lblMessage.Text = lngDLL.LoadText(18195)
        ' Shows the current sampling interval as the default input.
        dlg.txtInput.Text = ProfileB.Interval.ToString

        If dlg.ShowDialog Then
            ' Input that is not numeric, or a cancelled dialog, leaves the profile untouched.
            If IsNumeric(dlg.txtInput.Text) Then
                ProfileB.Interval = dlg.txtInput.Text
                ' CalcValues recomputes the derived values for the new interval before the charts
                ' and list are rebuilt from the builder.
                ProfileB.CalcValues()
                ApplyProfileBuilder()
                lstProfileData.LoadData(ProfileB)
                DataChanged = True
            End If
        End If
    End Sub
    Private Sub ImportProfile()
        Dim dlg As Microsoft.Win32.OpenFileDialog

        dlg = New Microsoft.Win32.OpenFileDialog
        dlg.Filter = "Comma Separated (*.csv)|*.csv"

        If dlg.ShowDialog Then
            ' The CSV import replaces or extends the builder's data, and then the same refresh
            ' cycle as the other editors follows.
            ProfileB.ImportFromCSV(dlg.FileName)
            ApplyProfileBuilder()
            lstProfileData.LoadData(ProfileB)
            DataChanged = True
        End If
    End Sub
#End Region

    Private Sub MergeProfile()
        ' The array is sized to the number of selected dives. The loop below fills it in list
        ' order, not in the order the dives were selected.
        Dim Dives(lstDives.SelectedItems.Count - 1) As Long
        Dim idx As Integer = 0

        'Anzahl überprüfen
        If lstDives.SelectedItems.Count < 2 Then
            MessageBox.Show(lngDLL.LoadText(18154), lngDLL.LoadText(18142), MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            'Tauchgänge ermitteln
            For Each Item As CheckedListViewItem In lstDives.Items
                If lstDives.SelectedItems.Contains(Item) Then
                    ' Each list item's Tag holds the dive's ID, which is converted to Long here.
                    Dives(idx) = Item.Tag
                    idx += 1
                End If
            Next

            'Aufsteigend sortieren
            If ListDesc Then Array.Reverse(Dives)
            Logbook.Data.MergeDives(Dives, Me)

            LoadDive(Dives(0))
        End If
    End Sub
    Private Sub SplitProfile()
        ' Turns the cursor tool on only when it is explicitly unchecked. A null (indeterminate)
        ' state is left as it is. SetupProfileOptions applies the change to the charts.
        If tbbProfileCursor.IsChecked.HasValue AndAlso tbbProfileCursor.IsChecked.Value = False Then
            tbbProfileCursor.IsChecked = True
            SetupProfileOptions()
        End If

        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18141), MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            ' A split needs exactly one selected dive. Zero or several dives each get their own
            ' message.
            If lstDives.SelectedItems.Count > 1 Then
                MessageBox.Show(lngDLL.LoadText(18147), lngDLL.LoadText(18141), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                If Not Profile1.IsWithinProfile(Profile1.CursorLinePosition) Then
                    ' When the cursor is outside the plotted data, the gauges are refreshed for
                    ' the horizontal middle of Profile1 before the hint is shown, and nothing is
                    ' split.
                    RefreshGauges(New Point(Profile1.ActualWidth / 2, 0))
                    MessageBox.Show(lngDLL.LoadText(18148), lngDLL.LoadText(18141), MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    ' The confirmation shows the dive number and the cursor's X value with one
                    ' decimal. The split point handed to SplitDive is the data index under the
                    ' cursor, not that time value.
                    If MessageBox.Show(lngDLL.LoadText(18149, txtNumber.Text, Profile1.GetRealValueX(Profile1.CursorLinePosition).ToString("0.0")), lngDLL.LoadText(18141), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        Data.SplitDive(CInt(LogID), Profile1.GetProfileIndex(Profile1.CursorLinePosition))
                        ' Reloads from the database, because SplitDive changes the stored dives
                        ' directly rather than through ProfileB.
                        RefreshData(True)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reset sets one tank for the whole profile and skips the cursor check. Without Reset, a
    ''' switch is placed at the cursor's sample index. A SwitchIdx of 0 or more edits an existing
    ''' switch at that index instead, using the tank before it and the tank at the next sample.
    ''' </summary>
    Private Sub SetGasChange(ByVal Reset As Boolean, ByVal ShowCursorLine As Boolean, Optional SwitchIdx As Integer = -1)
        Dim dlg As frmGasSwitch
        Dim IntervalIdx As Integer

        If ShowCursorLine AndAlso tbbProfileCursor.IsChecked.HasValue AndAlso tbbProfileCursor.IsChecked.Value = False Then
            tbbProfileCursor.IsChecked = True
            SetupProfileOptions()
        End If

        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18269), MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            If Not Reset AndAlso Not Profile1.IsWithinProfile(Profile1.CursorLinePosition) Then
                RefreshGauges(New Point(Profile1.ActualWidth / 2, 0))
                MessageBox.Show(lngDLL.LoadText(18299), lngDLL.LoadText(18263), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                dlg = New frmGasSwitch
                'Interval bestimmen
                IntervalIdx = Profile1.GetProfileIndex(Profile1.CursorLinePosition)
                Dim tmp As TimeSpan = TimeSpan.FromMinutes(Profile1.GetRealValueX(Profile1.CursorLinePosition))

                If SwitchIdx > -1 Then
                    'Danach
                    IntervalIdx = SwitchIdx
                    dlg.Title = lngDLL.LoadText(18339)
                    dlg.FromTankID = ProfileB.GetTankID(SwitchIdx)
                    dlg.ToTankID = ProfileB.GetTankID(SwitchIdx + 1)
                Else
                    'Zuvor
                    dlg.Title = lngDLL.LoadText(18263)
                    dlg.FromTankID = ProfileB.GetTankID(IntervalIdx)
                    ' For a new switch, both tank boxes start with the tank already in use at the
                    ' cursor sample.
                    dlg.ToTankID = ProfileB.GetTankID(IntervalIdx)
                End If

                dlg.DiveID = CInt(LogID)
                dlg.Owner = Me
                ' The displayed time comes from the sample index times the interval in seconds.
                ' For example, an interval of 10 and index 75 give 750 s, shown as "12:30".
                tmp = TimeSpan.FromSeconds(Profile1.ProfileB.Interval * IntervalIdx)

                If Reset Then
                    dlg.lblHeader.Text = lngDLL.LoadText(18268)
                    dlg.lblFromTank.IsEnabled = False
                    dlg.cmbFromTank.IsEnabled = False
                Else
                    ' The depth in the header is always read at the cursor line, even when
                    ' SwitchIdx chose the index. The unit label follows the feet/metre setting.
                    dlg.lblHeader.Text = String.Format("@ {0} min / {1} {2}", Math.Floor(tmp.TotalMinutes).ToString & ":" & tmp.Seconds.ToString("00"), Profile1.GetProfileValue(Profile1.CursorLinePosition).ToString("0.0"), Units.GetDepthString(Common.UnitFeet))
                    dlg.lblFromTank.IsEnabled = True
                    dlg.cmbFromTank.IsEnabled = True
                End If

                If dlg.ShowDialog Then
                    If Reset Then
                        ' The single-argument overload is used for Reset; the ranged overload
                        ' writes the switch at IntervalIdx with the From and To tanks.
                        ProfileB.SetTankID(dlg.ToTankID)
                    Else
                        ProfileB.SetTankID(IntervalIdx, dlg.FromTankID, dlg.ToTankID)
                    End If

                    ApplyProfileBuilder()
                    lstProfileData.LoadData(ProfileB)
                    DataChanged = True
                End If
            End If
        End If
    End Sub

#Region "Profil Kalkulationen"
    <Obsolete("ProfileBuilder.GetPressCalc verwenden")>
    Private Function InterpolatePressure(ByVal CurrentTime As Single) As Single
        Dim PresS As Single
        Dim PresE As Single

        If IsNumeric(cmbPresS.Text) AndAlso IsNumeric(cmbPresE.Text) Then
            PresS = cmbPresS.Text
            PresE = cmbPresE.Text
            Return (CurrentTime / ProfileB.DiveTime * (PresE - PresS) + PresS)
        Else
            Return 0
        End If
    End Function
#End Region

#Region "Layout: Laden u. Speichern"
    Private Sub LoadLayout(ByVal LayoutFile As String)
        Dim Stream As FileStream = Nothing
        Dim XmlReader As XmlReader = Nothing
        Dim XmlSettings As New XmlReaderSettings

        ' A missing file loads nothing and only clears CurrentLayout.
        If IO.File.Exists(LayoutFile) Then
            'Layout laden
            Cursor = Cursors.Wait
            ' BeginInit suspends layout updates while the whole XML tree is read. They are resumed
            ' by EndInit after Translate.
            LayoutCtrl.BeginInit()

            'Layoutdatei umbenennen (.lay statt .xml)
            If LayoutFile.ToLower.EndsWith(".xml") Then
                'Standardlayout
                If LayoutFile.EndsWith("LayoutDefault60.xml") Then
                    ' The old default .xml layout is not renamed. It is replaced by the
                    ' Default.lay file in the application's layout folder.
                    LayoutFile = AppLayoutPath & "Default.lay"
                Else
                    Dim notwendig As String

                    notwendig = Path.ChangeExtension(LayoutFile, "lay")
                    ' Any other .xml layout is renamed on disk to .lay, so later loads find it
                    ' under the new name.
                    Rename(LayoutFile, notwendig)
                    LayoutFile = notwendig
                End If
            End If

            Try
                Stream = New FileStream(LayoutFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' DTDs in the layout file are ignored rather than processed.
                XmlSettings.DtdProcessing = DtdProcessing.Ignore
                XmlReader = XmlReader.Create(Stream, XmlSettings)
                ' While reading, LayoutCtrl raises ReadElementFromXML for each element, which
                ' restores the custom attributes handled below.
                LayoutCtrl.ReadFromXML(XmlReader)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Load Layout", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                If XmlReader IsNot Nothing Then XmlReader.Close()
                If Stream IsNot Nothing Then Stream.Close()
                If Stream IsNot Nothing Then Stream.Dispose()
                ' Runs in Finally, so CurrentLayout names the file even when reading it failed.
                CurrentLayout = LayoutFile
            End Try

            ' Captions are applied again after loading, because the read can replace the label
            ' texts.
            Translate()
            LayoutCtrl.EndInit()
            Cursor = Nothing
        Else
            CurrentLayout = ""
        End If
    End Sub
    Private Sub SaveLayout(ByVal LayoutFile As String)
        ' FileMode.Create overwrites an existing layout file of the same name.
        Dim file As System.IO.FileStream = New System.IO.FileStream(LayoutFile, System.IO.FileMode.Create)
        Dim settings As XmlWriterSettings = New XmlWriterSettings
        Dim writer As XmlWriter
        Dim BackupItems As FrameworkElements
        Dim mItem As FrameworkElement

        settings.Indent = True
        writer = XmlWriter.Create(file, settings)

        BackupItems = New FrameworkElements
        For Each mItem In LayoutCtrl.AvailableItems
            BackupItems.Add(mItem)
        Next

        ' The items in AvailableItems are taken out so they are not written to the file. They are
        ' put back right after the write, so the open window keeps them.
        LayoutCtrl.AvailableItems.Clear()
        LayoutCtrl.WriteToXML(writer)

        For Each mItem In BackupItems
            LayoutCtrl.AvailableItems.Add(mItem)
        Next

        writer.Close()
        file.Close()
        file.Dispose()

        CurrentLayout = LayoutFile
        ' Refreshes the list of layouts so a newly saved file shows up.
        LoadLayouts()
    End Sub
    Private Sub LayoutCtrl_ReadElementFromXML(ByVal sender As Object, ByVal e As LayoutControlReadElementFromXMLEventArgs) Handles LayoutCtrl.ReadElementFromXML
        Dim el As FrameworkElement = e.Element

        ' Only LayoutItem elements carry a label position. Every element carries the two sizing
        ' flags.
        If GetType(LayoutItem).IsAssignableFrom(el.GetType) Then el.ReadPropertyFromXML(e.Xml, LayoutItem.LabelPositionProperty, "LabelPosition", GetType(LayoutItemLabelPosition))
        ' Tag is used as a temporary holder: each flag is read into Tag and then applied as the
        ' attached sizing property. The attribute names must match those written in
        ' WriteElementToXML.
        el.ReadPropertyFromXML(e.Xml, FrameworkElement.TagProperty, "HorizontalSizing", GetType(Boolean))
        LayoutControl.SetAllowHorizontalSizing(el, CBool(el.Tag))

        el.ReadPropertyFromXML(e.Xml, FrameworkElement.TagProperty, "VerticalSizing", GetType(Boolean))
        LayoutControl.SetAllowVerticalSizing(el, CBool(el.Tag))
    End Sub
    Private Sub LayoutCtrl_WriteElementToXML(ByVal sender As Object, ByVal e As LayoutControlWriteElementToXMLEventArgs) Handles LayoutCtrl.WriteElementToXML
        Dim el As FrameworkElement = e.Element

        ' Mirrors the reader: each sizing flag is copied into Tag and written under the same name.
        ' Afterwards Tag holds the vertical flag.
        If GetType(LayoutItem).IsAssignableFrom(el.GetType) Then el.WritePropertyToXML(e.Xml, LayoutItem.LabelPositionProperty, "LabelPosition")

        el.Tag = LayoutControl.GetAllowHorizontalSizing(el)
        el.WritePropertyToXML(e.Xml, FrameworkElement.TagProperty, "HorizontalSizing")

        el.Tag = LayoutControl.GetAllowVerticalSizing(el)
        el.WritePropertyToXML(e.Xml, FrameworkElement.TagProperty, "VerticalSizing")
    End Sub
#End Region

#Region "Layout: Customization Tab"
    Private Sub LayoutCtrl_IsCustomizationChanged(sender As Object, e As EventArgs)
        Dim ctrl As LayoutControl = CType(sender, LayoutControl)
        ' Subscribes only while customization is on and unsubscribes when it ends, so repeated
        ' toggling does not stack handlers.
        If ctrl.IsCustomization Then
            AddHandler ctrl.Controller.CustomizationController.SelectionChanged, AddressOf CustomizationController_SelectionChanged
        Else
            RemoveHandler ctrl.Controller.CustomizationController.SelectionChanged, AddressOf CustomizationController_SelectionChanged
        End If
    End Sub
    Private Sub CustomizationController_SelectionChanged(ByVal sender As Object, ByVal e As LayoutControlSelectionChangedEventArgs)
        ' A non-zero count is read as True. Only the first selected element drives the ribbon
        ' controls.
        If e.SelectedElements.Count Then
            SelectedLayoutItem = e.SelectedElements(0)

            chkLayoutSizingHor.EditValue = LayoutControl.GetAllowHorizontalSizing(SelectedLayoutItem)
            chkLayoutSizingHor.IsEnabled = True

            chkLayoutSizingVer.EditValue = LayoutControl.GetAllowVerticalSizing(SelectedLayoutItem)
            chkLayoutSizingVer.IsEnabled = True

            ' The label toggle works only for LayoutItem. Any position other than Top is shown as
            ' Left.
            If TypeOf SelectedLayoutItem Is LayoutItem Then
                tbbLayoutLabel.IsEnabled = True
                If CType(SelectedLayoutItem, LayoutItem).LabelPosition = LayoutItemLabelPosition.Top Then
                    tbbLayoutLabelTop.IsChecked = True
                    tbbLayoutLabelLeft.IsChecked = False
                Else
                    tbbLayoutLabelTop.IsChecked = False
                    tbbLayoutLabelLeft.IsChecked = True
                End If
            Else
                tbbLayoutLabel.IsEnabled = False
            End If

            If TypeOf SelectedLayoutItem Is LayoutGroup Then
                tbbLayoutGroup.IsEnabled = True
                ' Views other than these three leave the group toggles as they were.
                Select Case CType(SelectedLayoutItem, LayoutGroup).View
                    Case LayoutGroupView.Group
                        tbbLayoutGroupNone.IsChecked = True
                        tbbLayoutGroupBox.IsChecked = False
                        tbbLayoutGroupTab.IsChecked = False

                    Case LayoutGroupView.GroupBox
                        tbbLayoutGroupNone.IsChecked = False
                        tbbLayoutGroupBox.IsChecked = True
                        tbbLayoutGroupTab.IsChecked = False

                    Case LayoutGroupView.Tabs
                        tbbLayoutGroupNone.IsChecked = False
                        tbbLayoutGroupBox.IsChecked = False
                        tbbLayoutGroupTab.IsChecked = True

                End Select
            Else
                tbbLayoutGroup.IsEnabled = False
            End If
        Else
            ' With nothing selected, all layout tools are disabled and the stored selection is
            ' cleared.
            chkLayoutSizingHor.IsEnabled = False
            chkLayoutSizingVer.IsEnabled = False
            tbbLayoutLabel.IsEnabled = False
            tbbLayoutGroup.IsEnabled = False
            SelectedLayoutItem = Nothing
        End If
    End Sub
#End Region

End Class
End Namespace
