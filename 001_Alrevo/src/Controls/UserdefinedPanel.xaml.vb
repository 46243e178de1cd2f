' Builds and runs a panel of ten user-defined log fields, each a row with an editable label and an
' editable combo box, bound to the Userdefined table row of one log entry. LoadGrid must run
' first: it creates the controls in label/combo pairs, and every accessor finds a row's controls
' by that child order. LoadData fills the labels from the table's column names and the combos from
' the row, then offers each column's distinct stored values as choices, while SaveData writes the
' combo texts back. Renaming a label calls an external program to rename the column and keeps the
' new name only if it succeeds. Texts that look like web or e-mail addresses are styled as links
' and open on Ctrl+click.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Alrevo.Controls

Public Class UserdefinedPanel

    ''' <summary>
    ''' Raised with the panel as sender after every text change in any value combo box, once link
    ''' styling has been refreshed.
    ''' </summary>
    Public Event DataChanged(sender As Object, e As TextChangedEventArgs)

    ''' <summary>
    ''' Number of field rows; it sets both how many control pairs are built and how many table
    ''' columns are read and written.
    ''' </summary>
    Private FieldCount As Integer = 10
    ''' <summary>
    ''' Set by LoadGrid, so a label rename only finds the helper program after LoadGrid has run.
    ''' </summary>
    Private UserDefExe As String

    ''' <summary>
    ''' Adds children strictly as label then combo per row, so row i's label is child i*2 and its
    ''' combo child i*2+1; the Get/Set helpers and focus handlers depend on this order.
    ''' </summary>
    Public Sub LoadGrid()
        UserDefExe = Common.AppPath & "Userdef.exe"

        grdFields.Children.Clear()
        grdFields.RowDefinitions.Clear()

        For index = 0 To FieldCount - 1
            grdFields.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1.0, GridUnitType.Auto)})

            Dim cmbLabel As New TextBox
            AddHandler cmbLabel.LostFocus, AddressOf LabelLostFocus
            cmbLabel.Text = "Field " & index + 1
            cmbLabel.BorderBrush = Brushes.Transparent
            cmbLabel.IsTabStop = False
            cmbLabel.Style = CType(Me.Resources("TextBoxStyle"), Style)
            cmbLabel.MaxLength = 64
            Grid.SetRow(cmbLabel, index)
            grdFields.Children.Add(cmbLabel)

            Dim cmbText As New EditableComboBox
            AddHandler cmbText.TextChanged, AddressOf TextChanged
            AddHandler cmbText.GotFocus, AddressOf TextGotFocus
            AddHandler cmbText.LostFocus, AddressOf TextLostFocus
            AddHandler cmbText.TemplateApplied, AddressOf TextTemplateApplied
            AddHandler cmbText.PreviewMouseLeftButtonUp, AddressOf TextMouseLeftButtonUp
            AddHandler cmbText.MouseMove, AddressOf TextMouseMove
            cmbText.Style = CType(Resources("ComboBoxStyle"), Style)
            cmbText.MaxLength = 255
            Grid.SetRow(cmbText, index)
            Grid.SetColumn(cmbText, 1)
            grdFields.Children.Add(cmbText)
        Next
    End Sub

    ''' <summary>
    ''' The field values sit in table columns 2 through FieldCount+1, so with FieldCount 10, field 0
    ''' maps to column 2 and field 9 to column 11, and each column's name becomes its label.
    ''' </summary>
    Public Sub LoadData(ByVal DiveID As Integer)
        Dim FieldNames As New List(Of String)
        Dim sSql = String.Format("SELECT * FROM Userdefined WHERE LogID={0}", DiveID)

        LogDB.LoadData(sSql, "Userdefined")

        Dim r As DataRow
        ' With no single matching row, a new unattached row supplies the blank values, so the
        ' combos are cleared instead of keeping the previous entry's text.
        If LogDB.DBTable.Rows.Count = 1 Then
            r = LogDB.DBTable.Rows(0)
        Else
            r = LogDB.DBTable.NewRow
        End If

        For index = 0 To FieldCount - 1
            FieldNames.Add(LogDB.DBTable.Columns(index + 2).ColumnName)
            SetFieldName(index, LogDB.DBTable.Columns(index + 2).ColumnName)
            SetFieldValue(index, Converter.Format.ToNormalString(r(index + 2)))
        Next

        LoadComboItems(FieldNames)
    End Sub

    ''' <summary>
    ''' Updates the entry's existing row, or builds one with the next ID, a new UUID and the
    ''' timestamp, and then writes the table back.
    ''' </summary>
    Public Sub SaveData(ByVal DiveID As Integer)
        Dim sSql = "SELECT * FROM Userdefined WHERE LogID=" & DiveID
        Dim r As DataRow

        LogDB.LoadData(sSql, "Userdef")

        If LogDB.DBTable.Rows.Count > 0 Then
            r = LogDB.DBTable.Rows(0)
            r.Item("Updated") = DateTime.UtcNow
            r.Item("LogID") = DiveID
            For Index = 0 To FieldCount - 1
                ' Uses the same column offset of 2 as LoadData, so each field goes back to the
                ' column it was read from.
                r.Item(Index + 2) = GetFieldValue(Index)
            Next
        Else
            r = LogDB.DBTable.NewRow()
            r("ID") = LogDB.GetNextID("Userdefined")
            r("UUID") = System.Guid.NewGuid()
            r("Updated") = DateTime.UtcNow
            r("LogID") = DiveID
            For Index = 0 To FieldCount - 1
                r.Item(Index + 2) = GetFieldValue(Index)
            Next
            LogDB.DBTable.Rows.Add(r)
        End If

        LogDB.UpdateData(LogDB.DBTable)
    End Sub

    Public Function GetFieldValue(ByVal Index As Integer) As Object
        Dim cTxt As EditableComboBox = grdFields.Children(Index * 2 + 1)
        Return cTxt.Text
    End Function

    Public Sub SetFieldValue(ByVal Index As Integer, ByVal Value As Object)
        Dim cTxt As EditableComboBox = grdFields.Children(Index * 2 + 1)
        cTxt.Text = Value
    End Sub

    Public Sub SetFieldList(ByVal Index As Integer, ByVal Value As Object)
        Dim cTxt As EditableComboBox = grdFields.Children(Index * 2 + 1)
        cTxt.ItemsSource = Value
    End Sub

    ''' <summary>
    ''' Returns the Tag, which is the last accepted name and not text the user may still be editing.
    ''' </summary>
    Public Function GetFieldName(ByVal Index As Integer) As String
        Dim txtLabel As TextBox = grdFields.Children(Index * 2)
        Return txtLabel.Tag.ToString
    End Function

    ''' <summary>
    ''' Setting Text and Tag together marks the name as accepted; LabelLostFocus treats any later
    ''' difference between them as a pending rename.
    ''' </summary>
    Public Sub SetFieldName(ByVal Index As Integer, ByVal Value As String)
        Dim txtLabel As TextBox = grdFields.Children(Index * 2)
        txtLabel.Text = Value
        txtLabel.Tag = Value
    End Sub

    Private Sub TextChanged(sender As Object, e As TextChangedEventArgs)
        CheckForLinks(sender)
        RaiseEvent DataChanged(Me, e)
    End Sub

    Private Sub TextGotFocus(sender As Object, e As RoutedEventArgs)
        ' The sender's grid row equals its field index, which finds the matching label child at
        ' Index*2.
        Dim Index = Grid.GetRow(CType(sender, Control))
        Dim txtLabel As TextBox = grdFields.Children.Item(Index * 2)
        txtLabel.Foreground = Application.Current.Resources("AccentBrush")
    End Sub

    Private Sub TextLostFocus(sender As Object, e As RoutedEventArgs)
        Dim Index = Grid.GetRow(CType(sender, Control))
        Dim txtLabel As TextBox = grdFields.Children.Item(Index * 2)
        ' Clearing the local value lets the foreground from the style apply again, which undoes
        ' the accent set on focus.
        txtLabel.ClearValue(Control.ForegroundProperty)
    End Sub

    ''' <summary>
    ''' EditBox is only usable once the template is applied, so link styling is checked again here
    ''' for text set earlier.
    ''' </summary>
    Private Sub TextTemplateApplied(sender As Object)
        Dim cmb As EditableComboBox = sender
        Dim txtBox As TextBox = cmb.EditBox
        txtBox.TextWrapping = TextWrapping.Wrap
        txtBox.Margin = New Thickness(0, 0, 1, 0)
        txtBox.Style = CType(Me.Resources("TextBoxStyle"), Style)
        CheckForLinks(cmb)
    End Sub

    Private Sub TextMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim txtBox As TextBox = CType(sender, EditableComboBox).EditBox
        ' A non-null TextDecorations is the link marker set by CheckForLinks.
        If txtBox.TextDecorations IsNot Nothing Then
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                If Tools.Web.IsEmail(txtBox.Text) Then
                    System.Diagnostics.Process.Start("mailto:" & txtBox.Text)
                Else
                    ' Anything that is not an e-mail address must form an http, https or ftp address.
                    ' The shell picks the handler.
                    Dim target As String = txtBox.Text
                    If target.ToLower().StartsWith("www.") Then target = "http://" & target
                    If target.ToLower().StartsWith("ftp.") Then target = "ftp://" & target
                    Dim link As Uri = Nothing
                    ' Text that does not parse as an absolute http, https or ftp URI, such as
                    ' plain "http" alone, is ignored without any message.
                    If Uri.TryCreate(target, UriKind.Absolute, link) AndAlso (link.Scheme = Uri.UriSchemeHttp OrElse link.Scheme = Uri.UriSchemeHttps OrElse link.Scheme = Uri.UriSchemeFtp) Then
                        System.Diagnostics.Process.Start(link.AbsoluteUri)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub TextMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtBox As TextBox = CType(sender, EditableComboBox).EditBox
        ' The hand cursor shows only while Ctrl is held over linked text, which matches the
        ' Ctrl+click check on release.
        If txtBox.TextDecorations IsNot Nothing Then
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                txtBox.Cursor = System.Windows.Input.Cursors.Hand
            Else
                txtBox.Cursor = Nothing
            End If
        Else
            txtBox.Cursor = Nothing
        End If
    End Sub

    Private Sub LabelLostFocus(sender As Object, e As RoutedEventArgs)
        Dim Index = Grid.GetRow(CType(sender, Control))
        Dim txtLabel As TextBox = grdFields.Children(Index * 2)

        If txtLabel.Text <> txtLabel.Tag Then
            SaveFieldName(Index, txtLabel.Text) ' Readjust label
        End If
    End Sub

    ''' <summary>
    ''' Passes the logbook file, old name and new name joined by "|" and waits for the program to
    ''' exit, which blocks the UI until the rename ends.
    ''' </summary>
    Private Sub SaveFieldName(ByVal Index As Integer, ByVal NewName As String)
        Dim fName As String = GetFieldName(Index)
        Dim ExitCode As Integer = -1
        Dim Args As String

        If File.Exists(UserDefExe) Then
            Args = LogFile & "|" & fName & "|" & NewName
            Dim Proc As New Process
            Proc.StartInfo.FileName = UserDefExe
            Proc.StartInfo.Arguments = Args
            Proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            Try
                Proc.Start()
                Proc.WaitForExit()
                ExitCode = Proc.ExitCode
            Catch emAll As Exception
                MessageBox.Show(emAll.Message, lngDLL.LoadText(18253), MessageBoxButton.OK, MessageBoxImage.Error)
                ' A failed start shows the exception and then falls into Case Else, which restores
                ' the old name.
                ExitCode = -2
            End Try
            Proc.Close()

            ' Only exit code 0 accepts the new name; any other code puts the label back to the
            ' previously accepted name.
            Select Case ExitCode
                Case 0
                    ' OK
                    SetFieldName(Index, NewName)
                Case 1
                    ' Argument error
                    SetFieldName(Index, fName)
                    MessageBox.Show("The number of parameters is not correct.", lngDLL.LoadText(18253), MessageBoxButton.OK, MessageBoxImage.Error)
                Case 2
                    ' File open error
                    SetFieldName(Index, fName)
                    MessageBox.Show("The logbook file cannot be opened.", lngDLL.LoadText(18253), MessageBoxButton.OK, MessageBoxImage.Error)
                Case 3
                    ' Name already exists
                    SetFieldName(Index, fName)
                    MessageBox.Show(lngDLL.LoadText(18186), lngDLL.LoadText(18253), MessageBoxButton.OK, MessageBoxImage.Error)
                Case 4
                    ' Rename error
                    SetFieldName(Index, fName)
                    MessageBox.Show("An error occured during rename.", lngDLL.LoadText(18253), MessageBoxButton.OK, MessageBoxImage.Error)
                Case Else
                    ' Unknown error
                    SetFieldName(Index, fName)
            End Select
        Else
            MessageBox.Show("File not found: " & UserDefExe, lngDLL.LoadText(18253), MessageBoxButton.OK, MessageBoxImage.Error)
            SetFieldName(Index, fName)
        End If
    End Sub

    Private Sub LoadComboItems(ByVal FieldNames As List(Of String))

        For index = 0 To FieldCount - 1
            ' Doubling "]" keeps a name like a]b inside its brackets as [a]]b]; GROUP BY with
            ' ORDER BY returns each distinct value once, sorted.
            Dim sSql = String.Format("SELECT [{0}] FROM Userdefined GROUP BY [{0}] ORDER BY [{0}]", FieldNames(index).Replace("]", "]]"))
            Dim cmbItems As New List(Of String)

            LogDB.LoadData(sSql, "Userdefined")
            For Each r As DataRow In LogDB.DBTable.Rows
                ' Null values are skipped so the drop-down lists only real entries.
                If Not Converter.Format.IsNull(r(0)) Then
                    cmbItems.Add(r(0))
                End If
            Next

            SetFieldList(index, cmbItems)
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when the edit box does not exist yet, which is why TextTemplateApplied calls it
    ''' again.
    ''' </summary>
    Private Sub CheckForLinks(cmb As EditableComboBox)
        Dim txtBox As TextBox = cmb.EditBox
        If txtBox IsNot Nothing Then
            ' The checks ignore case and match only prefixes, so any text beginning with "http" or
            ' "ftp" is styled as a link even when it fails to open on click.
            If txtBox.Text.ToLower().StartsWith("http") Or txtBox.Text.ToLower().StartsWith("www.") Or txtBox.Text.ToLower().StartsWith("ftp") Or Tools.Web.IsEmail(txtBox.Text) Then
                ' The tooltip is the Ctrl shortcut text with the "0" removed, followed by a
                ' localized text.
                txtBox.ToolTip = Tools.SystemTools.GetShortcutString(System.Windows.Forms.Shortcut.Ctrl0).Replace("0", "") & lngDLL.LoadText(18739)
                txtBox.TextDecorations = TextDecorations.Underline
                txtBox.Foreground = Application.Current.Resources("AccentBrush")
            Else
                txtBox.ToolTip = Nothing
                txtBox.TextDecorations = Nothing
                txtBox.ClearValue(Control.ForegroundProperty)
            End If
        End If
    End Sub
End Class
End Namespace
