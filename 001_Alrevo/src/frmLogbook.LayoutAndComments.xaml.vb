' Handles ribbon commands and editor events for the logbook window in four areas: dive profile
' tools, screen layout management, the comments editor and the photo viewer. The profile commands
' need a selected dive in lstDives and work on the shared LogID, Profile1 and ProfileB, reloading
' the dive after a child window changes it. The layout commands share CurrentLayout,
' DefaultLayouts and SelectedLayoutItem, and keep the defaults from being overwritten by routing
' their saves through a file dialog. Comments live in either a rich text box or a plain text box;
' whichever is visible marks the active mode, which the load methods set and the save methods
' read.
Imports Alrevo.Tools.SystemTools
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports Microsoft.Win32
Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Linq
Imports System.Text
Imports DevExpress.Xpf.Charts
Imports System.Windows.Input
Imports System.Web
Imports System.Windows.Media.Imaging
Imports Alrevo.Tools
Imports System.Windows.Navigation
Imports Alrevo.Logbook
Imports Alrevo.Library
Imports Alrevo.Converter

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    Private Sub tbbProfileCompare_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileCompare.ItemClick
        ' Every profile command that works on a dive returns with an information message when no
        ' dive is selected.
        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18302), MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' This instance only supplies its type to FormIsOpen; when no compare window is open, a
        ' fresh one is built below.
        Dim ic As New frmProfileCompare
        ic = FormIsOpen(ic.GetType)

        ' The new window is shown before AddProfile is called. Both branches add Profile1 with the
        ' dive number as its label, so repeated clicks add more profiles to the same compare
        ' window.
        If ic Is Nothing Then
            ic = New frmProfileCompare
            ic.Owner = MainForm
            ic.Show()
            ic.AddProfile(Profile1, txtNumber.Text)
        Else
            If ic.WindowState = WindowState.Minimized Then
                ic.WindowState = WindowState.Normal
            End If
            ic.Activate()
            ic.AddProfile(Profile1, txtNumber.Text)
        End If
    End Sub

    Private Sub tbbProfileTank_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileTank.ItemClick
        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18270), MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' ShowDialog blocks until the tank window closes, so the reload of the combo items and of
        ' LogID afterwards picks up anything the dialog changed.
        PromptToSave()
        Dim ic As New frmTank
        ic.Owner = Me
        ic.DiveID = LogID
        ic.ShowDialog()
        LoadComboItems()
        LoadDive(LogID)
    End Sub

    Private Sub tbbProfileEditor_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileEditor.ItemClick
        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18291), MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        PromptToSave()

        ' The editor is modeless, so the form cannot reload after a dialog closes; instead the
        ' editor's DataHasChanged event calls LoadDive whenever the editor reports a change.
        Dim ic As New frmProfileEditor

        AddHandler ic.DataHasChanged, AddressOf LoadDive
        ic.Owner = Me
        ic.DiveID = LogID

        ic.Show()

    End Sub

    Private Sub tbbProfileBookmark_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileBookmark.ItemClick
        UpdateBookmark(True, True)
    End Sub

    Private Sub tbbProfileInterval_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileInterval.ItemClick
        ChangeInterval()
    End Sub

    Private Sub tbbProfileGasReset_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileGasReset.ItemClick
        ' Reset and switch pass opposite flag pairs to SetGasChange: (True, False) for reset and
        ' (False, True) for switch.
        SetGasChange(True, False)
    End Sub

    Private Sub tbbProfileGasSwitch_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileGasSwitch.ItemClick
        SetGasChange(False, True)
    End Sub

    Private Sub tbbProfileDelete_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileDelete.ItemClick
        ' The profile builder is emptied and its derived values recalculated before being applied.
        ' DataChanged marks the dive as edited.
        ProfileB.Clear()
        ProfileB.CalcValues()
        ApplyProfileBuilder()
        DataChanged = True
    End Sub

    Private Sub tbbProfileMerge_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileMerge.ItemClick
        MergeProfile()
    End Sub

    Private Sub tbbProfileSplit_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileSplit.ItemClick
        SplitProfile()
    End Sub

    Private Sub tbbLayoutOpen_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutOpen.ItemClick
        Dim ofd As New OpenFileDialog
        ofd.Filter = "Layout Files (*.lay)|*.lay"
        ofd.InitialDirectory = AppLayoutPath

        ' The file is read first so that content starting with the "<XtraSerializer" marker is
        ' rejected with an error and not loaded. A read failure is ignored, and LoadLayout still
        ' runs on the chosen file.
        If ofd.ShowDialog = True Then
            Try
                Dim s As String
                s = IO.File.ReadAllText(ofd.FileName)
                If s.StartsWith("<XtraSerializer") Then
                    MessageBox.Show(lngDLL.LoadText(18286), lngDLL.LoadText(18239), MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            Catch ex As Exception

            End Try

            LoadLayout(ofd.FileName)
        End If
    End Sub

    Private Sub tbbLayoutSave_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutSave.ItemClick
        Dim sfd As New Windows.Forms.SaveFileDialog
        Dim s As String
        ' The proposed name comes from the current layout file. If it matches a built-in default,
        ' "2" is appended, so a current layout named X proposes X2.
        s = Tools.File.FileOnly(CurrentLayout)

        If DefaultLayouts.Contains(s) Then
            s += "2"
        End If

        sfd.Filter = "Layout Files (*.lay)|*.lay"
        sfd.FileName = s
        sfd.InitialDirectory = AppLayoutPath
        ' This is the WinForms dialog, so its result is compared with Forms.DialogResult.OK and
        ' not with True.
        If sfd.ShowDialog = Forms.DialogResult.OK Then
            If DefaultLayouts.Contains(Tools.File.FileOnly(sfd.FileName)) Then
                MessageBox.Show(lngDLL.LoadText(18305), lngDLL.LoadText(18306), MessageBoxButton.OK, MessageBoxImage.Error)
                ' Picking a default layout name shows an error and reopens this dialog by clicking
                ' the button again. This repeats until the user picks another name or cancels.
                tbbLayoutSave.PerformClick()
                Return
            End If

            SaveLayout(sfd.FileName)
        End If
    End Sub

    Private Sub tbbLayoutListColums_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutListColums.ItemClick
        MainForm.OpenSettingsForm(frmSettings.eListIndex.Divelist)
    End Sub

    Private Sub tbbLayoutCustomize_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutCustomize.ItemClick
        ' The toggle state directly drives customization mode. Leaving the mode disables the
        ' sizing, label and group tools; entering it does not enable them here.
        LayoutCtrl.IsCustomization = tbbLayoutCustomize.IsChecked.Value
        If LayoutCtrl.IsCustomization = False Then
            chkLayoutSizingHor.IsEnabled = False
            chkLayoutSizingVer.IsEnabled = False
            tbbLayoutLabel.IsEnabled = False
            tbbLayoutGroup.IsEnabled = False
            If MessageBox.Show(lngDLL.LoadText(18109), lngDLL.LoadText(18239), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                Dim s As String
                s = Tools.File.FileOnly(CurrentLayout)

                ' An unnamed layout (empty after Restore) or a default one goes through the save
                ' dialog, which refuses default names. Any other layout is overwritten in place.
                If DefaultLayouts.Contains(s) OrElse s = "" Then
                    tbbLayoutSave.PerformClick()
                Else
                    SaveLayout(CurrentLayout)
                End If

            End If
        End If

    End Sub

    Private Sub tbbLayoutRestore_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutRestore.ItemClick
        LoadLayout(DefaultLayoutFile)
        ' Clearing CurrentLayout makes a later save from customization go through the save dialog.
        CurrentLayout = ""
    End Sub

    Private Sub chkLayoutSizingHor_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles chkLayoutSizingHor.EditValueChanged
        ' Without a selected layout item the checkbox change is ignored. Otherwise the attached
        ' sizing property is set on that item.
        If SelectedLayoutItem Is Nothing Then Return

        If chkLayoutSizingHor.EditValue = True Then
            LayoutControl.SetAllowHorizontalSizing(SelectedLayoutItem, True)
        Else
            LayoutControl.SetAllowHorizontalSizing(SelectedLayoutItem, False)
        End If
    End Sub

    Private Sub chkLayoutSizingVer_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles chkLayoutSizingVer.EditValueChanged
        If SelectedLayoutItem Is Nothing Then Return

        If chkLayoutSizingVer.EditValue = True Then
            LayoutControl.SetAllowVerticalSizing(SelectedLayoutItem, True)
        Else
            LayoutControl.SetAllowVerticalSizing(SelectedLayoutItem, False)
        End If
    End Sub

    Private Sub tbbLayoutLabelLeft_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutLabelLeft.ItemClick
        ' Label position applies only to LayoutItem selections. The Left and Top buttons are kept
        ' mutually exclusive by hand.
        If TypeOf SelectedLayoutItem Is LayoutItem Then
            tbbLayoutLabelTop.IsChecked = False
            tbbLayoutLabelLeft.IsChecked = True
            CType(SelectedLayoutItem, LayoutItem).LabelPosition = LayoutItemLabelPosition.Left
        End If
    End Sub

    Private Sub tbbLayoutLabelTop_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutLabelTop.ItemClick
        If TypeOf SelectedLayoutItem Is LayoutItem Then
            tbbLayoutLabelTop.IsChecked = True
            tbbLayoutLabelLeft.IsChecked = False
            CType(SelectedLayoutItem, LayoutItem).LabelPosition = LayoutItemLabelPosition.Top
        End If
    End Sub

    Private Sub tbbLayoutGroupNone_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutGroupNone.ItemClick
        ' The three group view buttons are kept mutually exclusive by hand, and the view changes
        ' only when a LayoutGroup is selected.
        If TypeOf SelectedLayoutItem Is LayoutGroup Then
            tbbLayoutGroupNone.IsChecked = True
            tbbLayoutGroupBox.IsChecked = False
            tbbLayoutGroupTab.IsChecked = False
            CType(SelectedLayoutItem, LayoutGroup).View = LayoutGroupView.Group
        End If
    End Sub

    Private Sub tbbLayoutGroupBox_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutGroupBox.ItemClick
        If TypeOf SelectedLayoutItem Is LayoutGroup Then
            tbbLayoutGroupNone.IsChecked = False
            tbbLayoutGroupBox.IsChecked = True
            tbbLayoutGroupTab.IsChecked = False
            CType(SelectedLayoutItem, LayoutGroup).View = LayoutGroupView.GroupBox
        End If
    End Sub

    Private Sub tbbLayoutGroupTab_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutGroupTab.ItemClick
        If TypeOf SelectedLayoutItem Is LayoutGroup Then
            tbbLayoutGroupNone.IsChecked = False
            tbbLayoutGroupBox.IsChecked = False
            tbbLayoutGroupTab.IsChecked = True
            CType(SelectedLayoutItem, LayoutGroup).View = LayoutGroupView.Tabs
        End If
    End Sub

    Private Sub tbbLayoutRefresh_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutRefresh.ItemClick
        LoadLayouts()
    End Sub

    Private Sub tbbLayoutFolder_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutFolder.ItemClick
        Tools.File.OpenFolder(AppLayoutPath)
    End Sub

    Private Sub tbbLayoutDownload_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbLayoutDownload.ItemClick
        ' The redirect id depends on the UI language: German gets one page and every other
        ' language gets the other.
        If lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(145))
        Else
            Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(146))
        End If
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause and is attached at runtime. Each gallery item's Tag holds
    ''' the layout file path to load.
    ''' </summary>
    Private Sub LayoutItem_Click(sender As Object, e As EventArgs)
        LoadLayout(CStr(CType(sender, GalleryItem).Tag))
    End Sub

    Private Sub LoadCommentsFromString(Comments As String, ToRichTextBox As Boolean)
        ' The visibility switch sets the mode that SaveCommentsToString and SaveCommentsToFile
        ' later read. Plain text is loaded into the rich box too, and the string is turned into
        ' UTF-8 bytes for TextRange.Load.
        If ToRichTextBox Then
            tbbCommentsRTFText.IsChecked = True
            txtCommentsRTF.Visibility = Visibility.Visible
            txtCommentsText.Visibility = Visibility.Collapsed
            Dim RTFRange As New TextRange(txtCommentsRTF.Document.ContentStart, txtCommentsRTF.Document.ContentEnd)
            Try
                If Comments <> "" Then
                    Dim rtfMemoryStream As New MemoryStream(Encoding.UTF8.GetBytes(Comments))

                    If RTF.IsRTF(Comments) Then
                        RTFRange.Load(rtfMemoryStream, DataFormats.Rtf)
                    Else
                        RTFRange.Load(rtfMemoryStream, DataFormats.Text)
                    End If

                    rtfMemoryStream.Close()
                    rtfMemoryStream.Dispose()
                Else
                    ' An empty string clears the rich box and skips the stream.
                    RTFRange.Text = ""
                End If

                ' After loading, each hyperlink gets a tooltip with its URL and a shortcut hint,
                ' and a RequestNavigate handler that opens it. The hint strips "0" from the Ctrl+0
                ' shortcut string so only the modifier part stays in front of the text.
                For Each link In GetVisuals(txtCommentsRTF.Document).OfType(Of Hyperlink)()
                    link.ToolTip = link.NavigateUri.ToString & vbNewLine & GetShortcutString(Forms.Shortcut.Ctrl0).Replace("0", "") & lngDLL.LoadText(18739)
                    AddHandler link.RequestNavigate, New RequestNavigateEventHandler(AddressOf txtCommentsRTF_RequestNavigate)
                Next
            Catch ex As Exception
                ' If loading fails, for example on malformed RTF, the raw string is shown as plain
                ' text in the rich box so the content is not lost.
                RTFRange.Text = Comments
            End Try
        Else
            tbbCommentsRTFText.IsChecked = False
            txtCommentsRTF.Visibility = Visibility.Collapsed
            txtCommentsText.Visibility = Visibility.Visible
            txtCommentsText.Text = Comments
        End If
    End Sub

    Private Sub LoadCommentsFromFile(Filename As String, DataFormat As String)
        ' In RTF mode a missing file or a failed load leaves the rich box empty. In text mode a
        ' missing file leaves the current text unchanged.
        If DataFormat = DataFormats.Rtf Then
            tbbCommentsRTFText.IsChecked = True
            txtCommentsRTF.Visibility = Visibility.Visible
            txtCommentsText.Visibility = Visibility.Collapsed
            Dim RTFRange As New TextRange(txtCommentsRTF.Document.ContentStart, txtCommentsRTF.Document.ContentEnd)

            Try
                If IO.File.Exists(Filename) Then
                    Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)
                        RTFRange.Load(fs, DataFormat)
                        fs.Close()
                        fs.Dispose()
                    End Using
                Else
                    RTFRange.Text = ""
                End If
            Catch ex As Exception
                RTFRange.Text = ""
            End Try
        Else
            tbbCommentsRTFText.IsChecked = False
            txtCommentsRTF.Visibility = Visibility.Collapsed
            txtCommentsText.Visibility = Visibility.Visible

            If IO.File.Exists(Filename) Then
                ' Plain text files are read with Encoding.Default, the system ANSI code page, not
                ' the UTF-8 used for strings; SaveCommentsToFile writes with the same encoding.
                txtCommentsText.Text = IO.File.ReadAllText(Filename, System.Text.Encoding.Default)
            End If
        End If
    End Sub

    Private Function SaveCommentsToString(RTFasText As Boolean) As String
        ' The visible editor decides the source. With RTFasText the rich box gives plain text;
        ' without it, RTF markup. The plain box returns its text whatever the flag.
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            Dim RTFRange As New TextRange(txtCommentsRTF.Document.ContentStart, txtCommentsRTF.Document.ContentEnd)
            Dim rtfMemoryStream As New MemoryStream()
            If RTFasText Then
                RTFRange.Save(rtfMemoryStream, DataFormats.Text)
            Else
                RTFRange.Save(rtfMemoryStream, DataFormats.Rtf)
            End If
            ' The bytes are decoded as UTF-8, the same encoding LoadCommentsFromString uses, so a
            ' saved string can be loaded back.
            Dim rtfText As String = Encoding.UTF8.GetString(rtfMemoryStream.ToArray())

            rtfMemoryStream.Close()
            rtfMemoryStream.Dispose()

            SaveCommentsToString = rtfText
        Else
            SaveCommentsToString = txtCommentsText.Text
        End If
    End Function

    Private Sub SaveCommentsToFile(Filename As String, DataFormat As String)
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            Dim RTFRange As New TextRange(txtCommentsRTF.Document.ContentStart, txtCommentsRTF.Document.ContentEnd)
            ' FileMode.Create replaces any existing file. In plain text mode the DataFormat
            ' argument is not used.
            Dim fs As New FileStream(Filename, FileMode.Create)
            RTFRange.Save(fs, DataFormat)
            fs.Close()
            fs.Dispose()
        Else
            IO.File.WriteAllText(Filename, txtCommentsText.Text, System.Text.Encoding.Default)
        End If
    End Sub

    Private Sub txtCommentsRTF_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles txtCommentsRTF.SelectionChanged
        ' find the font properties at the caret position
        ' from http://stackoverflow.com/questions/6884290/getting-the-font-properties-of-the-word-at-the-caret-position
        tbbFontBold.IsChecked = GetCommentsCheckedState(txtCommentsRTF.Selection.GetPropertyValue(TextElement.FontWeightProperty), FontWeights.Bold)
        tbbFontItalic.IsChecked = GetCommentsCheckedState(txtCommentsRTF.Selection.GetPropertyValue(TextElement.FontStyleProperty), FontStyles.Italic)
        ' Subscript and superscript both read the same Typography.Variants value and compare it
        ' with different variants.
        tbbFontSubscript.IsChecked = GetCommentsCheckedState(txtCommentsRTF.Selection.GetPropertyValue(Typography.VariantsProperty), FontVariants.Subscript)
        tbbFontSuperscript.IsChecked = GetCommentsCheckedState(txtCommentsRTF.Selection.GetPropertyValue(Typography.VariantsProperty), FontVariants.Superscript)

        ' Tag is "1" only while the value is written from the selection and is cleared right
        ' after, which marks this assignment as coming from the selection and not from the user.
        cmbFontsize.Tag = "1"
        cmbFontsize.EditValue = txtCommentsRTF.Selection.GetPropertyValue(TextElement.FontSizeProperty)
        cmbFontsize.Tag = Nothing

        cmbFontfamily.Tag = "1"
        cmbFontfamily.EditValue = txtCommentsRTF.Selection.GetPropertyValue(TextElement.FontFamilyProperty)
        cmbFontfamily.Tag = Nothing

        Dim obj As SolidColorBrush
        obj = GetCommentsProperty(txtCommentsRTF.Selection.GetPropertyValue(TextElement.ForegroundProperty))
        FontColor.Tag = "1"
        ' A missing or mixed colour shows as Transparent.
        If obj IsNot Nothing Then FontColor.Color = obj.Color Else FontColor.Color = Colors.Transparent
        FontColor.Tag = Nothing

        obj = GetCommentsProperty(txtCommentsRTF.Selection.GetPropertyValue(TextElement.BackgroundProperty))
        FontBackcolor.Tag = "1"
        If obj IsNot Nothing Then FontBackcolor.Color = obj.Color Else FontBackcolor.Color = Colors.Transparent
        FontBackcolor.Tag = Nothing

        ' Deal with the font decoration
        Dim fs = txtCommentsRTF.CaretPosition
        ' Decorations are read from the caret and not the selection. The caret must be in a
        ' top-level Block that is a Paragraph; a list or table block gives Nothing. The first
        ' inline containing the caret is then used.
        Dim decorations As TextDecorationCollection = Nothing
        Dim para = TryCast(txtCommentsRTF.Document.Blocks.FirstOrDefault(Function(y As Block) y.ContentStart.CompareTo(fs) <= 0 AndAlso y.ContentEnd.CompareTo(fs) >= 0), Paragraph)

        If para IsNot Nothing Then
            Dim currentInline = para.Inlines.FirstOrDefault(Function(y As Inline) y.ContentStart.CompareTo(fs) <= 0 AndAlso y.ContentEnd.CompareTo(fs) >= 0)

            ' When no paragraph or inline is found, the underline and strikethrough buttons keep
            ' their previous state.
            If currentInline IsNot Nothing Then
                decorations = currentInline.TextDecorations

                ' Contains is checked against the first entry of each built-in decoration
                ' collection.
                tbbFontUnderline.IsChecked = decorations IsNot DependencyProperty.UnsetValue AndAlso decorations IsNot Nothing AndAlso decorations.Contains(TextDecorations.Underline(0))
                tbbFontStrikethrough.IsChecked = decorations IsNot DependencyProperty.UnsetValue AndAlso decorations IsNot Nothing AndAlso decorations.Contains(TextDecorations.Strikethrough(0))
            End If
        End If
    End Sub

    Private Sub txtCommentsRTF_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        ' Opens the link's absolute URI with the system's default handler.
        Process.Start(e.Uri.AbsoluteUri)
    End Sub

    Private Function GetCommentsCheckedState(Value As Object, Comparer As Object) As Boolean
        ' UnsetValue or Nothing gives False; otherwise a late-bound equality test is used, so a
        ' Bold weight compared with FontWeights.Bold gives True.
        If Value IsNot DependencyProperty.UnsetValue AndAlso Value IsNot Nothing Then
            Return Value = Comparer
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns UnsetValue into Nothing so callers need only one null check.
    ''' </summary>
    Private Function GetCommentsProperty(Value As Object) As Object
        If Value IsNot DependencyProperty.UnsetValue AndAlso Value IsNot Nothing Then
            Return Value
        Else
            Return Nothing
        End If
    End Function

    Private Sub SetCommentsDecorations(TextRange As TextRange, Decoration As TextDecorationCollection)
        ' Toggles a decoration on the range. If the first entry of Decoration is present, all of
        ' Decoration is removed; otherwise it is added. A mixed range reads as UnsetValue, so
        ' TryCast gives Nothing and the whole range gets the decoration.
        Dim tdc = TryCast(TextRange.GetPropertyValue(Inline.TextDecorationsProperty), TextDecorationCollection)
        If tdc Is Nothing Then tdc = New TextDecorationCollection()
        ' Removing underline from a range with underline and strikethrough leaves only the
        ' strikethrough.
        If tdc.Contains(Decoration(0)) Then
            tdc = New TextDecorationCollection(tdc.Except(Decoration))
        Else
            tdc = New TextDecorationCollection(tdc.Union(Decoration))
        End If
        TextRange.ApplyPropertyValue(Inline.TextDecorationsProperty, tdc)
    End Sub

    Private Sub cmbPhotoDropdown_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbPhotoDropdown.SelectionChanged
        If cmbPhotoDropdown.SelectedItem IsNot Nothing Then
            Dim ph As Photo
            ph = CType(cmbPhotoDropdown.SelectedItem, Photo)

            If ph IsNot Nothing Then
                txtPhotoDesc.Text = ph.Description
                Dim iSource As BitmapSource = ph.GetImageSource(1000)
                If iSource IsNot Nothing Then
                    ' A loaded image is limited to its pixel size so it is not enlarged. While it
                    ' is still downloading its size is unknown, so the limits are removed.
                    If Not iSource.IsDownloading Then

                        imgPhoto.MaxWidth = iSource.PixelWidth
                        imgPhoto.MaxHeight = iSource.PixelHeight
                    Else
                        imgPhoto.MaxWidth = Double.PositiveInfinity
                        imgPhoto.MaxHeight = Double.PositiveInfinity
                    End If

                    imgPhoto.Source = iSource
                    imgPhoto.Cursor = Cursors.Hand

                    ' EXIF data is read only for local photo files. Online items and non-photos
                    ' clear both EXIF fields and disable the details button.
                    If Not ph.IsOnlinePhoto AndAlso ph.IsPhoto Then
                        Using ex As New Exif(ph.AbsolutePath)
                            txtPhotoExif.Text = ex.ToOneLineString
                            txtPhotoExif2.Text = ex.ToString
                        End Using
                        txtPhotoExif.tbbButton.IsEnabled = True
                    Else
                        txtPhotoExif.Text = ""
                        txtPhotoExif2.Text = ""
                        txtPhotoExif.tbbButton.IsEnabled = False
                    End If
                Else
                    ' Each fallback branch resets the cursor and EXIF fields the same way.
                    imgPhoto.Cursor = Nothing
                    txtPhotoExif.Text = ""
                    txtPhotoExif2.Text = ""
                    txtPhotoExif.tbbButton.IsEnabled = False
                End If
            Else
                imgPhoto.Cursor = Nothing
                txtPhotoExif.Text = ""
                txtPhotoExif2.Text = ""
                txtPhotoExif.tbbButton.IsEnabled = False
            End If
        Else
            imgPhoto.Cursor = Nothing
            txtPhotoExif.Text = ""
            txtPhotoExif2.Text = ""
            txtPhotoExif.tbbButton.IsEnabled = False
        End If
    End Sub

    Private Sub lstPhotoThumbs_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstPhotoThumbs.SelectionChanged
        ' The thumbnail list and the dropdown are matched by index, so both must list the photos
        ' in the same order. The bounds check skips a deselection (-1) or an index the dropdown
        ' lacks.
        If lstPhotoThumbs.SelectedIndex >= 0 And lstPhotoThumbs.SelectedIndex < cmbPhotoDropdown.Items.Count Then
            cmbPhotoDropdown.SelectedIndex = lstPhotoThumbs.SelectedIndex
        End If
    End Sub

    Private Sub lstPhotoThumbs_PreviewDragOver(sender As Object, e As DragEventArgs) Handles lstPhotoThumbs.PreviewDragOver
        ' Only dropped files and HTML content are accepted, as a copy. Anything else is refused
        ' and marked handled.
        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If
    End Sub

    Private Sub lstPhotoThumbs_Drop(sender As Object, e As DragEventArgs) Handles lstPhotoThumbs.Drop
        ' HTML is checked before file drops. The image source is pulled from the HTML and added as
        ' a link, so the relative-path option is not used; dropped files honour UseRelativePath.
        If e.Data.GetDataPresent("text/html") Then
            Dim link As String = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
            AddPhotos(New String() {link}, False)
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim filenames() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            AddPhotos(filenames, UseRelativePath)
        End If
    End Sub

    Private Sub lstPhotoThumbs_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' A double-click reuses the open-with-default-program command, passing no sender or
        ' arguments.
        tbbPhotoOpenDefault_ItemClick(Nothing, Nothing)
    End Sub

End Class
End Namespace
