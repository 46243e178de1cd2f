' Handles the logbook window's ribbon commands for the comments editor, the dive photos and the
' dive profiles, passing each click to an editor, the photo list or a shared routine such as
' ExportProfileData or RemovePhotos. Comment commands act on whichever editor is visible:
' txtCommentsRTF when it is visible, txtCommentsText otherwise. Formatting commands write
' dependency properties on the rich-text selection, and the font combos and color pickers skip
' that work while their Tag is set. Photo navigation keeps lstPhotoThumbs' selection and scroll
' position in step, while print, open and folder commands act on the Photo selected in
' cmbPhotoDropdown. Profile buttons only choose an eExportFormat or profile type and hand it on.
Imports System.Windows
Imports System.Windows.Media
Imports GMap.NET.WindowsPresentation
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Ribbon
Imports Alrevo.Calculations
Imports Alrevo.Controls
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Customization
Imports Alrevo.Printing
Imports Alrevo.Tools
Imports Alrevo.Translation
Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DXRibbonWindow

#Region "Comments"

    Private Sub tbbCommentsOpen_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsOpen.ItemClick
        Dim sfidDialog As New Microsoft.Win32.OpenFileDialog
        ' The second filter entry's label comes from the language text table, and its pattern
        ' accepts any file.
        sfidDialog.Filter = "Rich-Text & Text (*.rtf;*.txt)|*.rtf;*.txt|" & Common.lngDLL.LoadText(18543) & " (*.*)|*.*"
        If sfidDialog.ShowDialog = True Then
            ' The extension test ignores case through ToLower, so "NOTES.RTF" loads as rich text.
            ' Anything else, including a .txt file or a file picked through the all-files filter,
            ' is loaded as plain text.
            If sfidDialog.FileName.ToLower.EndsWith(".rtf") = True Then
                LoadCommentsFromFile(sfidDialog.FileName, DataFormats.Rtf)
            Else
                LoadCommentsFromFile(sfidDialog.FileName, DataFormats.Text)
            End If
        End If
    End Sub

    Private Sub tbbCommentsSave_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsSave.ItemClick
        Dim sfidDialog As New Microsoft.Win32.SaveFileDialog
        sfidDialog.Filter = "Rich-Text (*.rtf)|*.rtf|Text (*.txt)|*.txt"
        ' FilterIndex is 1-based, so 2 preselects the Text entry whenever the plain editor is
        ' showing. The rich-text entry stays the default otherwise.
        If txtCommentsText.Visibility = Visibility.Visible Then sfidDialog.FilterIndex = 2

        If sfidDialog.ShowDialog = True Then
            ' The chosen filter decides the format, not the typed extension. A file named
            ' "notes.rtf" saved with the Text filter selected is written as plain text.
            If sfidDialog.FilterIndex = 1 Then
                SaveCommentsToFile(sfidDialog.FileName, DataFormats.Rtf)
            Else
                SaveCommentsToFile(sfidDialog.FileName, DataFormats.Text)
            End If
        End If
    End Sub

    Private Sub tbbCommentsPrint_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsPrint.ItemClick
        ' The visible editor decides the print path. The rich document is printed with its
        ' formatting, while the plain editor prints only its string. Both get a title made of a
        ' loaded text and the current dive number.
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            Print.RichTextBox(txtCommentsRTF, Common.lngDLL.LoadText(18001) & " " & txtNumber.Text)
        Else
            Print.Text(txtCommentsText.Text, Common.lngDLL.LoadText(18001) & " " & txtNumber.Text)
        End If
    End Sub

    ''' <summary>
    ''' Group 3, group 4, image insertion and link insertion are enabled only while the toggle is
    ''' checked, because they only act on txtCommentsRTF.
    ''' </summary>
    Private Sub tbbCommentsRTFText_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsRTFText.CheckedChanged
        'Disable/Enable certain buttons of this group
        If tbbCommentsRTFText.IsChecked = False Then
            RibbonCommentsGroup3.IsEnabled = False
            RibbonCommentsGroup4.IsEnabled = False
            tbbCommentsInsertImage.IsEnabled = False
            tbbCommentsInsertLink.IsEnabled = False
        Else
            RibbonCommentsGroup3.IsEnabled = True
            RibbonCommentsGroup4.IsEnabled = True
            tbbCommentsInsertImage.IsEnabled = True
            tbbCommentsInsertLink.IsEnabled = True
        End If
    End Sub

    Private Sub tbbCommentsRTFText_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsRTFText.ItemClick
        If tbbCommentsRTFText.IsChecked = False Then
            ' The current comments are first saved to a string with SaveCommentsToString(True),
            ' then loaded back through LoadCommentsFromString. The checked state of the toggle is
            ' passed as the second argument, so the content carries over to the mode being
            ' switched to.
            LoadCommentsFromString(SaveCommentsToString(True), False)
        Else
            LoadCommentsFromString(SaveCommentsToString(True), True)
        End If
    End Sub

    Private Sub tbbCommentsUndo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsUndo.ItemClick
        ' The Undo, Redo, Paste, Cut, Copy and Select All handlers below all pick their editor the
        ' same way: txtCommentsRTF when it is visible, otherwise txtCommentsText. The CanUndo and
        ' CanRedo checks keep an empty history from being called.
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            If txtCommentsRTF.CanUndo = True Then txtCommentsRTF.Undo()
        Else
            If txtCommentsText.CanUndo = True Then txtCommentsText.Undo()
        End If
    End Sub

    Private Sub tbbCommentsRedo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsRedo.ItemClick
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            If txtCommentsRTF.CanRedo = True Then txtCommentsRTF.Redo()
        Else
            If txtCommentsText.CanRedo = True Then txtCommentsText.Redo()
        End If
    End Sub

    Private Sub tbbCommentsSpellCheck_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsSpellCheck.ItemClick
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            ' Only the visible editor follows the toggle. The hidden editor keeps whatever
            ' spell-check setting it had, so switching modes can leave the two editors out of step
            ' with the button.
            If tbbCommentsSpellCheck.IsChecked = True Then txtCommentsRTF.SpellCheck.IsEnabled = True Else txtCommentsRTF.SpellCheck.IsEnabled = False
        Else
            If tbbCommentsSpellCheck.IsChecked = True Then txtCommentsText.SpellCheck.IsEnabled = True Else txtCommentsText.SpellCheck.IsEnabled = False
        End If
    End Sub

    Private Sub tbbCommentsPaste_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsPaste.ItemClick
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            txtCommentsRTF.Paste()
        Else
            txtCommentsText.Paste()
        End If
    End Sub

    Private Sub tbbCommentsCut_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsCut.ItemClick
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            txtCommentsRTF.Cut()
        Else
            txtCommentsText.Cut()
        End If
    End Sub

    Private Sub tbbCommentsCopy_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsCopy.ItemClick
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            txtCommentsRTF.Copy()
        Else
            txtCommentsText.Copy()
        End If
    End Sub

    Private Sub tbbCommentsSelectAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsSelectAll.ItemClick
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            txtCommentsRTF.SelectAll()
        Else
            txtCommentsText.SelectAll()
        End If
    End Sub

    Private Sub cmbFontsize_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles cmbFontsize.EditValueChanged
        ' A non-Nothing Tag suppresses the apply. Code that sets EditValue while Tag is set
        ' therefore updates the combo without restyling the selection. A cleared value is ignored
        ' as well.
        If cmbFontsize.EditValue Is Nothing OrElse cmbFontsize.Tag IsNot Nothing Then Exit Sub
        txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.FontSizeProperty, cmbFontsize.EditValue)
    End Sub

    Private Sub tbbFontIncrease_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontIncrease.ItemClick
        ChangeFontSize(2)
    End Sub

    Private Sub tbbFontDecrease_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontDecrease.ItemClick
        ChangeFontSize(-2)
    End Sub

    ''' <summary>
    ''' Steps the font size of the selected comments through cmbFontsize; a selection of mixed
    ''' sizes is left as it is.
    ''' </summary>
    Private Sub ChangeFontSize(Delta As Double)
        ' For a selection with mixed sizes, WPF returns DependencyProperty.UnsetValue instead of a
        ' Double, so nothing changes. With a uniform size the new value goes into
        ' cmbFontsize.EditValue, whose change handler applies it. For example, 12 + 2 gives 14,
        ' and 2 - 2 gives 0, which Math.Max raises to 1.
        Dim Size As Object = txtCommentsRTF.Selection.GetPropertyValue(Documents.TextElement.FontSizeProperty)
        If TypeOf Size Is Double Then cmbFontsize.EditValue = Math.Max(1, CDbl(Size) + Delta)
    End Sub

    Private Sub cmbFontfamily_EditValueChanged(sender As Object, e As RoutedEventArgs) Handles cmbFontfamily.EditValueChanged
        ' The same guards as the font size combo apply: a cleared value or a set Tag skips
        ' restyling the selection.
        If cmbFontfamily.EditValue Is Nothing OrElse cmbFontfamily.Tag IsNot Nothing Then Exit Sub
        txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.FontFamilyProperty, cmbFontfamily.EditValue)
    End Sub

    Private Sub tbbFontBold_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontBold.ItemClick
        ' The checked state is read after the click and decides between Bold and Normal for the
        ' whole selection. A partly bold selection becomes uniform.
        If tbbFontBold.IsChecked = True Then
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.FontWeightProperty, FontWeights.Bold)
        Else
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.FontWeightProperty, FontWeights.Normal)
        End If
    End Sub

    Private Sub tbbFontItalic_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontItalic.ItemClick
        If tbbFontItalic.IsChecked = True Then
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.FontStyleProperty, FontStyles.Italic)
        Else
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.FontStyleProperty, FontStyles.Normal)
        End If
    End Sub

    Private Sub tbbFontUnderline_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontUnderline.ItemClick
        SetCommentsDecorations(txtCommentsRTF.Selection, TextDecorations.Underline)
    End Sub

    Private Sub tbbFontStrikethrough_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontStrikethrough.ItemClick
        SetCommentsDecorations(txtCommentsRTF.Selection, TextDecorations.Strikethrough)
    End Sub

    Private Sub tbbFontSubscript_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontSubscript.ItemClick
        ' Subscript and superscript both write Typography.Variants, so turning one on replaces the
        ' other. Unchecking either button resets the selection to Normal, even when the other
        ' variant had been applied.
        If tbbFontSubscript.IsChecked = True Then
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Typography.VariantsProperty, FontVariants.Subscript)
        Else
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Typography.VariantsProperty, FontVariants.Normal)
        End If
    End Sub

    Private Sub tbbFontSuperscript_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontSuperscript.ItemClick
        If tbbFontSuperscript.IsChecked = True Then
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Typography.VariantsProperty, FontVariants.Superscript)
        Else
            txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Typography.VariantsProperty, FontVariants.Normal)
        End If
    End Sub

    Private Sub FontColor_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles FontColor.EditValueChanged
        ' A set Tag or an empty value skips the apply. Otherwise a new SolidColorBrush is built
        ' from the picker's Color for the selection's text.
        If FontColor.EditValue Is Nothing OrElse FontColor.Tag <> Nothing Then Exit Sub
        txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.ForegroundProperty, New SolidColorBrush(FontColor.Color))
    End Sub

    Private Sub FontBackcolor_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles FontBackcolor.EditValueChanged
        ' Same guards as the text color, applied to the background of the selection's text.
        If FontBackcolor.EditValue Is Nothing OrElse FontBackcolor.Tag <> Nothing Then Exit Sub
        txtCommentsRTF.Selection.ApplyPropertyValue(Documents.TextElement.BackgroundProperty, New SolidColorBrush(FontBackcolor.Color))
    End Sub

    Private Sub tbbFontIndentDec_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontIndentDec.ItemClick
        ' Indents change in steps of 40 device-independent units. For paragraphs with different
        ' indents the value is UnsetValue, and the button does nothing.
        Dim value = txtCommentsRTF.Selection.GetPropertyValue(Documents.Paragraph.TextIndentProperty)
        ' A decrease only happens from 40 upward, so the indent never goes below zero. For
        ' example, 60 becomes 20, and a further click leaves 20 as it is.
        If value IsNot DependencyProperty.UnsetValue AndAlso value IsNot Nothing AndAlso value >= 40 Then txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Paragraph.TextIndentProperty, CDbl(value) - 40)
    End Sub

    Private Sub tbbFontIndentInc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontIndentInc.ItemClick
        Dim value = txtCommentsRTF.Selection.GetPropertyValue(Documents.Paragraph.TextIndentProperty)
        ' An increase has no upper bound: each click adds 40 to the common indent of the selected
        ' paragraphs.
        If value IsNot DependencyProperty.UnsetValue AndAlso value IsNot Nothing Then txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Paragraph.TextIndentProperty, CDbl(value) + 40)
    End Sub

    Private Sub tbbFontBullets_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontBullets.ItemClick
        ' The built-in ToggleBullets command switches the bullet list on or off for the paragraphs
        ' touched by the selection.
        Documents.EditingCommands.ToggleBullets.Execute(Nothing, txtCommentsRTF)
    End Sub

    Private Sub tbbFontAlignLeft_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontAlignLeft.ItemClick
        ' The alignment is applied only when the click leaves the button checked. Clicking an
        ' already-checked button to uncheck it changes nothing.
        If tbbFontAlignLeft.IsChecked = True Then txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Block.TextAlignmentProperty, TextAlignment.Left)
    End Sub

    Private Sub tbbFontAlignCenter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontAlignCenter.ItemClick
        If tbbFontAlignCenter.IsChecked = True Then txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Block.TextAlignmentProperty, TextAlignment.Center)
    End Sub

    Private Sub tbbFontAlignRight_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbFontAlignRight.ItemClick
        If tbbFontAlignRight.IsChecked = True Then txtCommentsRTF.Selection.ApplyPropertyValue(Documents.Block.TextAlignmentProperty, TextAlignment.Right)
    End Sub

    Private Sub tbbCommentsInsertImage_ItemClick(sender As System.Object, e As ItemClickEventArgs) Handles tbbCommentsInsertImage.ItemClick
        Dim sfidDialog As New Microsoft.Win32.OpenFileDialog
        sfidDialog.Filter = Graphic.GetImageExtensions()

        If sfidDialog.ShowDialog = True Then
            ' The picked file is loaded as a bitmap and put on the system clipboard, then pasted
            ' into the rich editor. Whatever the clipboard held before is replaced. An unreadable
            ' image file throws from the Bitmap constructor.
            Clipboard.SetDataObject(New System.Drawing.Bitmap(sfidDialog.FileName))
            txtCommentsRTF.Paste()
        End If
    End Sub

    Private Sub tbbCommentsInsertDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsInsertDate.ItemClick
        ' The current date in the culture's short format replaces the selected text in whichever
        ' editor is visible. With no selection, it is inserted at the caret.
        If txtCommentsRTF.Visibility = Visibility.Visible Then
            txtCommentsRTF.Selection.Text = Date.Now.ToShortDateString
        Else
            txtCommentsText.SelectedText = Date.Now.ToShortDateString
        End If
    End Sub

    Private Sub tbbCommentsInsertLink_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbCommentsInsertLink.ItemClick, tbbCommentsInsertURL.ItemClick, tbbCommentsInsertEmail.ItemClick, tbbCommentsInsertFile.ItemClick
        Dim sText As String = "", sURI As String = ""

        ' Select Case True runs the first branch whose condition is True, which tells apart the
        ' four buttons sharing this handler.
        Select Case True
            Case sender Is tbbCommentsInsertLink Or sender Is tbbCommentsInsertURL 'URL
                Dim d As New frmTaskDialog
                d.Owner = Me
                d.Height = 230
                d.picIcon.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Link32x32.png")
                d.Title = Common.lngDLL.LoadText(21021)
                d.lblHeader.Text = Common.lngDLL.LoadText(18736)
                d.lblMessage.Text = Common.lngDLL.LoadText(18737) & ":"
                ' The input box starts with this prefix. Confirming it unchanged counts as no
                ' input, so no link is built.
                d.txtInput.Text = "https://www."
                d.txtInput.TextHint = "URL"
                d.txtInput2.Visibility = Visibility.Visible
                d.txtInput2.TextHint = "Link Text (optional)"

                If d.ShowDialog = True AndAlso d.txtInput.Text <> "https://www." Then
                    ' The visible link text is taken from the second box unless that box's text
                    ' equals its hint. In that case the URL itself is shown.
                    sText = IIf(d.txtInput2.Text <> d.txtInput2.TextHint, d.txtInput2.Text, d.txtInput.Text)
                    sURI = d.txtInput.Text
                End If

            Case sender Is tbbCommentsInsertEmail 'E-Mail
                Dim d As New frmTaskDialog
                d.Owner = Me
                d.Height = 230
                d.picIcon.Source = Tools.SystemTools.GetImageFromResource("Controls/Images/Email32x32.png")
                d.Title = Common.lngDLL.LoadText(21021)
                d.lblHeader.Text = Common.lngDLL.LoadText(4539, True)
                d.lblMessage.Text = Common.lngDLL.LoadText(18738) & ":"
                d.txtInput.TextHint = Common.lngDLL.LoadText(6103)
                d.txtInput2.Visibility = Visibility.Visible
                d.txtInput2.TextHint = Common.lngDLL.LoadText(4539, True)

                ' Here the address is in txtInput2 and the display text in txtInput. An address
                ' without "@" is rejected, which leaves both strings empty.
                If d.ShowDialog = True AndAlso d.txtInput2.Text.Contains("@") Then
                    sText = IIf(d.txtInput.Text <> d.txtInput.TextHint, d.txtInput.Text, d.txtInput2.Text)
                    ' The link target is the address with "mailto:" in front of it, and the
                    ' display text falls back to the address when the first box still equals its
                    ' hint.
                    sURI = "mailto:" & d.txtInput2.Text
                End If

            Case sender Is tbbCommentsInsertFile 'File
                Dim sfidDialog As New Microsoft.Win32.OpenFileDialog
                If sfidDialog.ShowDialog = True Then
                    ' The link shows only the file name returned by File.FileOnly, while the
                    ' target is the full path. A rooted Windows path is an absolute URI, so it
                    ' passes the check below.
                    sText = File.FileOnly(sfidDialog.FileName)
                    sURI = sfidDialog.FileName
                End If
        End Select

        ' A cancelled or rejected dialog leaves both strings empty, so nothing is inserted. Nor is
        ' anything inserted for a string that is not an absolute URI, such as an address without
        ' its scheme.
        If sText <> "" AndAlso sURI <> "" AndAlso Uri.TryCreate(sURI, UriKind.Absolute, Nothing) Then
            ' The Hyperlink constructor that takes a TextPointer inserts the new link at the start
            ' of the selection. Any selected text stays in place rather than being replaced.
            Dim lnkLink As New Documents.Hyperlink(New Documents.Run(sText), txtCommentsRTF.Selection.Start) With {.NavigateUri = New Uri(sURI)}
            ' The tooltip shows the target, then on a new line the Ctrl+0 shortcut string with its
            ' "0" removed, followed by a loaded text.
            lnkLink.ToolTip = lnkLink.NavigateUri.ToString & vbNewLine & SystemTools.GetShortcutString(Forms.Shortcut.Ctrl0).Replace("0", "") & Common.lngDLL.LoadText(18739)
            ' The link's navigation request is routed to txtCommentsRTF_RequestNavigate.
            AddHandler lnkLink.RequestNavigate, AddressOf txtCommentsRTF_RequestNavigate
        End If
    End Sub

#End Region

#Region "Photos"

    Private Sub tbbPhotoAdd_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoAdd.ItemClick
        AddPhotoFiles()
    End Sub

    Private Sub tbbPhotoAddURL_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoAddURL.ItemClick
        AddPhotoURL()
    End Sub

    Private Sub tbbPhotoRemove_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoRemove.ItemClick
        RemovePhotos()
    End Sub

    Private Sub tbbPhotoManager_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoManager.ItemClick
        Dim frmPM As New frmPhotoManager
        ' FormIsOpen is looked up by type and returns the open photo manager, or Nothing. This
        ' keeps a single manager window: a new one is created and shown only when none is found.
        frmPM = SystemTools.FormIsOpen(frmPM.GetType)
        If frmPM Is Nothing Then
            frmPM = New frmPhotoManager With {.Owner = Me}
            frmPM.Show()
        Else
            ' An existing manager that is minimized is restored first, so it can be seen.
            If frmPM.WindowState = WindowState.Minimized Then frmPM.WindowState = WindowState.Normal
            frmPM.BringIntoView()
        End If
    End Sub

    Private Sub tbbPhotoRemoveAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoRemoveAll.ItemClick
        'Remove all photos
        lstPhotoThumbs.SelectAll()
        ' Every thumbnail is selected before the same RemovePhotos routine used by the
        ' single-remove button runs.
        RemovePhotos()
    End Sub

    Private Sub tbbPhotoPrint_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoPrint.ItemClick
        ' Nothing happens without a selected photo. Otherwise the Photo's image is printed under a
        ' title made of a loaded text and the dive number.
        If cmbPhotoDropdown.SelectedItem IsNot Nothing Then Print.Image(CType(cmbPhotoDropdown.SelectedItem, Photo).GetImage("TempPhoto", 1000), Common.lngDLL.LoadText(18344) & " " & txtNumber.Text)
    End Sub

    Private Sub tbbPhotoFirst_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoFirst.ItemClick
        If lstPhotoThumbs.Items.Count > 0 Then
            lstPhotoThumbs.SelectedIndex = 0
            lstPhotoThumbs.ScrollIntoView(lstPhotoThumbs.Items(0))
        End If
    End Sub

    Private Sub tbbPhotoPrevious_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoPrevious.ItemClick
        ' With no selection SelectedIndex is -1, so this test fails and Previous does nothing.
        If lstPhotoThumbs.SelectedIndex > 0 Then
            lstPhotoThumbs.SelectedIndex -= 1
            lstPhotoThumbs.ScrollIntoView(lstPhotoThumbs.Items(lstPhotoThumbs.SelectedIndex))
        End If
    End Sub

    Private Sub tbbPhotoNext_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoNext.ItemClick
        ' With no selection, -1 is below Count - 1 whenever the list has items, so Next selects
        ' index 0. With 3 items and index 2 selected, 2 < 2 fails and the selection stays. An
        ' empty list gives -1 < -1, which also does nothing.
        If lstPhotoThumbs.SelectedIndex < lstPhotoThumbs.Items.Count - 1 Then
            lstPhotoThumbs.SelectedIndex += 1
            lstPhotoThumbs.ScrollIntoView(lstPhotoThumbs.Items(lstPhotoThumbs.SelectedIndex))
        End If
    End Sub

    Private Sub tbbPhotoLast_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoLast.ItemClick
        ' First and Last guard on an empty list, and they scroll the chosen thumbnail into view
        ' after selecting it.
        If lstPhotoThumbs.Items.Count > 0 Then
            lstPhotoThumbs.SelectedIndex = lstPhotoThumbs.Items.Count - 1
            lstPhotoThumbs.ScrollIntoView(lstPhotoThumbs.Items(lstPhotoThumbs.Items.Count - 1))
        End If
    End Sub

    Private Sub tbbShareDive_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbShareDive.ItemClick
        ' The share window is only opened where Tools.Share reports support. Otherwise an error
        ' box is shown.
        If Tools.Share.IsSupported() = True Then
            Dim s As New frmShareDive With {
                .Owner = Me,
                .Photos = cmbPhotoDropdown.ItemsSource,
                .Profiles = {Profile1, Profile2, Profile3}.ToList
            }
            ' The message reads as date, label and dive number, then depth with its unit, then
            ' dive time in minutes. The depth unit follows Common.UnitFeet.
            s.txtMessage.Text = String.Format("{0}: {1} {2} | {3} {4} / {5} min",
                Format.ToDateString(cmbDivedate.EditValue),
                Common.lngDLL.LoadText(13273),
                txtNumber.Text,
                txtDepth.Text,
                Units.GetDepthString(Common.UnitFeet),
                txtDivetime.Text)
            ' The share window is shown modally, and it receives the photo list and all three
            ' profile controls.
            s.ShowDialog()
        Else
            MessageBox.Show("Sharing is only supported on Windows 8 or higher.", "Share", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub tbbPhotoOpen_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoOpen.ItemClick, tbbPhotoOpenImageViewer.ItemClick
        OpenPhotoInViewer(Nothing)
    End Sub

    Private Sub tbbPhotoOpenDefault_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoOpenDefault.ItemClick
        If cmbPhotoDropdown.SelectedItem IsNot Nothing Then
            Dim atPath As String = CType(cmbPhotoDropdown.SelectedItem, Photo).AbsolutePath
            ' Online photos are opened as a website, and local files with File.OpenFile.
            If Photo.IsOnlinePhoto(atPath) Then
                Tools.Web.OpenWebsite(atPath)
            Else
                File.OpenFile(atPath)
            End If
        End If
    End Sub

    Private Sub tbbPhotoOpenFolder_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoOpenFolder.ItemClick
        If cmbPhotoDropdown.SelectedItem IsNot Nothing Then File.OpenFolder(CType(cmbPhotoDropdown.SelectedItem, Photo).AbsolutePath)
    End Sub

    Private Sub tbbPhotoSlideshow_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPhotoSlideshow.ItemClick
        StartSlideShow(5000)
    End Sub

#End Region

#Region "Profiles"

    Private Sub tbbProfileToClipboard_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileToClipboard.ItemClick, tbbProfileDataExport.ItemClick
        ' Both the clipboard button and the general data-export button send the data to the
        ' clipboard format. The buttons below likewise only choose the eExportFormat.
        ExportProfileData(eExportFormat.ClipboardData)
    End Sub

    Private Sub tbbProfileToText_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileToText.ItemClick
        ExportProfileData(eExportFormat.Text)
    End Sub

    Private Sub tbbProfileToCSV_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileToCSV.ItemClick
        ExportProfileData(eExportFormat.CSV)
    End Sub

    Private Sub tbbProfileToExcel_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileToExcel.ItemClick
        ExportProfileData(eExportFormat.Excel)
    End Sub

    Private Sub tbbProfileToPrint_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileToPrint.ItemClick
        ExportProfileData(eExportFormat.PrintData)
    End Sub

    Private Sub tbbProfileGToClipboard_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileGToClipboard.ItemClick, tbbProfileGraphicExport.ItemClick
        ' The general graphic-export button shares this handler and exports the graphic to the
        ' clipboard.
        ExportProfileGraphic(eExportFormat.ClipboardGraphic)
    End Sub

    Private Sub tbbProfileGToImage_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileGToImage.ItemClick
        ExportProfileGraphic(eExportFormat.Image)
    End Sub

    Private Sub tbbProfileGToPrint_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileGToPrint.ItemClick
        ExportProfileGraphic(eExportFormat.PrintGraphic)
    End Sub

    Private Sub tbbProfileDataImport_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileDataImport.ItemClick
        ImportProfile()
    End Sub

    Private Sub tbbProfileCopy_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfileCopy.ItemClick
        ProfileB.CopyToClipboard()
    End Sub

    Private Sub tbbProfilePaste_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfilePaste.ItemClick
        PasteProfile()
    End Sub

    Private Sub tbbProfileOptions_ItemClick(sender As Object, e As ItemClickEventArgs)
        SetupProfileOptions()
    End Sub

    Private Sub tbbProfilePhotos_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbProfilePhotos.ItemClick
        ' The profile options are set up first. Photos are then loaded only when the toggle has
        ' been turned on.
        SetupProfileOptions()
        If tbbProfilePhotos.IsChecked = True Then LoadPhotos()
    End Sub

    Private Sub tbbProfile2_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' The clicked item's Tag must hold an eProfileType member name or numeric value. Anything
        ' else makes Enum.Parse throw ArgumentException.
        ChangeProfileType("Profile2", [Enum].Parse(GetType(Controls.Profile.eProfileType), CType(sender, BarCheckItem).Tag.ToString))
    End Sub

    Private Sub tbbProfile3_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' The same Tag-to-eProfileType parsing as the handler above, passed to ChangeStatusType
        ' instead of ChangeProfileType.
        ChangeStatusType([Enum].Parse(GetType(Controls.Profile.eProfileType), CType(sender, BarCheckItem).Tag.ToString))
    End Sub

    Private Sub tbbDecoCalc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbDecoCalc.ItemClick
        ' The calculator needs a selected dive. Without one, only an information box is shown.
        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(Common.lngDLL.LoadText(18098), Common.lngDLL.LoadText(18298), MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            ' PromptToSave runs before the calculator opens with the current LogID. The calculator
            ' is shown modeless with this window as its owner.
            PromptToSave()

            Dim DK As New frmDeco With {
                .Owner = Me,
                .DiveID = LogID
            }
            DK.Show()
        End If
    End Sub

#End Region

End Class
End Namespace
