' Shows a chooser of discovered devices and returns the chosen device's ID. Callers fill it
' through AddDevice and ClearDevices, switch the searching indicator with StartDiscover and
' StopDiscover, and read SelectedID afterwards. IDList runs in step with lstDevices.Items, so
' position i in one matches position i in the other; SelectedID and AddDevice rely on that.
' Ticking the unpaired box raises PairedChanged so the owner can change its search. A mouse-up
' handler on a device's Border lets the user set a friendly name, saved under the "Download"
' settings section keyed by device address.
Imports System.Windows.Interop
Imports Alrevo.Language
Imports Alrevo.Tools
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Public Class frmComputerList
    ''' <summary>
    ''' Device IDs in the same order as lstDevices.Items. Both are appended together and cleared
    ''' together, so IndexOf here gives the matching list position.
    ''' </summary>
    Private IDList As New List(Of String)
    ''' <summary>
    ''' The argument is True when the unpaired box is checked and False when it is unchecked.
    ''' </summary>
    Public Event PairedChanged(SearchUnpaired As Boolean)

    Private Sub frmComputerList_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        WindowCustomizer.SetCanMaximize(Me, False)
        WindowCustomizer.SetCanMinimize(Me, False)

        With lngDLL
            Me.Title = .LoadText(20095)
            lblSearch.Text = .LoadText(20096)
            lblMessage.Text = .LoadText(20097)
            chkUnpaired.Content = .LoadText(20098)
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)
        End With
    End Sub

    Private Sub lstDevices_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstDevices.SelectionChanged
        If lstDevices.SelectedItem Is Nothing Then
            btnOK.IsEnabled = False
        Else
            btnOK.IsEnabled = True
        End If
    End Sub

    Public ReadOnly Property SelectedID As String
        Get
            ' A SelectedIndex of -1 means nothing is selected, and the property then returns the
            ' string "0" instead of an ID.
            If lstDevices.SelectedIndex >= 0 Then
                Return IDList(lstDevices.SelectedIndex)
            Else
                Return CStr(0)
            End If
        End Get
    End Property

    Public Sub AddDevice(Name As String, DeviceID As String, IsPaired As Boolean)
        Dim NewDevice As New Device
        Dim ListDevice As Device

        ' Holds the selection to restore after the list changes. For an empty list it is 0, so the
        ' first device added becomes selected; otherwise it keeps the current index, which may be
        ' -1.
        Dim TempListIndex As Integer

        If lstDevices.Items.Count = 0 Then
            TempListIndex = 0
        Else
            TempListIndex = lstDevices.SelectedIndex
        End If

        ' The shown name gets a paired or unpaired label in parentheses. A blank Name is replaced
        ' by a localized placeholder, so the result reads "Placeholder (label)".
        If Name = "" Then
            NewDevice = New Device With {.DeviceName = lngDLL.LoadText(20099) & " (" & IIf(IsPaired, lngDLL.LoadText(20100), lngDLL.LoadText(20101)) & ")", .DeviceAddress = DeviceID}
        Else
            NewDevice = New Device With {.DeviceName = Name & " (" & IIf(IsPaired, lngDLL.LoadText(20100), lngDLL.LoadText(20101)) & ")", .DeviceAddress = DeviceID}
        End If

        ' A friendly name saved by an earlier rename is loaded here; without one, the address is
        ' shown instead.
        NewDevice.FriendlyName = GetString("Download", NewDevice.DeviceAddress, "")
        If NewDevice.FriendlyName = "" Then NewDevice.FriendlyName = NewDevice.DeviceAddress
        NewDevice.IsPaired = IsPaired

        ' A new ID is appended to both lists. A known ID keeps its position and is swapped only
        ' when the shown name differs, for example when its paired label changes. A change to the
        ' friendly name alone does not replace it.
        If Not IDList.Contains(DeviceID) Then
            IDList.Add(DeviceID)
            lstDevices.Items.Add(NewDevice)
        Else
            ListDevice = CType(lstDevices.Items(IDList.IndexOf(DeviceID)), Device)
            If NewDevice.DeviceName <> ListDevice.DeviceName Then lstDevices.Items(IDList.IndexOf(DeviceID)) = NewDevice
        End If

        ' Replacing an item can drop the selection, so the index saved above is set again.
        lstDevices.SelectedIndex = TempListIndex
        lstDevices.Focus()
    End Sub

    Public Sub ClearDevices()
        lstDevices.Items.Clear()
        IDList.Clear()
    End Sub

    Public Sub StartDiscover()
        lblSearch.Text = lngDLL.LoadText(20102)
        ProgressBar1.IsIndeterminate = True
        ProgressBar1.Visibility = System.Windows.Visibility.Visible
    End Sub

    Public Sub StopDiscover()
        lblSearch.Text = lngDLL.LoadText(20096)
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Visibility = System.Windows.Visibility.Hidden
    End Sub

    Private Sub chkUnpaired_Checked(sender As Object, e As RoutedEventArgs) Handles chkUnpaired.Checked
        StartDiscover()
        RaiseEvent PairedChanged(True)
    End Sub

    Private Sub chkUnpaired_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkUnpaired.Unchecked
        StopDiscover()
        RaiseEvent PairedChanged(False)
    End Sub

    ''' <summary>
    ''' Expects sender to be a Border whose DataContext is a Device; any other sender makes the
    ''' casts fail.
    ''' </summary>
    Private Sub Device_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        Dim ClickedDevice As Device = CType(CType(sender, System.Windows.Controls.Border).DataContext, Device)
        Dim NewDevice As New frmTaskDialog
        Dim Result As Boolean?

        NewDevice.Owner = Me
        NewDevice.Title = lngDLL.LoadText(20103)
        NewDevice.lblHeader.Text = ClickedDevice.DeviceName
        NewDevice.lblMessage.Text = lngDLL.LoadText(20104)
        ' The input box is prefilled only when a custom name exists, meaning the friendly name
        ' differs from the address.
        If ClickedDevice.FriendlyName <> ClickedDevice.DeviceAddress Then NewDevice.txtInput.Text = ClickedDevice.FriendlyName

        Result = NewDevice.ShowDialog()
        If Result.GetValueOrDefault = True Then
            ' Only a confirmed dialog changes anything. Blank input removes the saved name and
            ' falls back to the address.
            If NewDevice.txtInput.Text <> "" Then
                ClickedDevice.FriendlyName = NewDevice.txtInput.Text
                SaveString("Download", ClickedDevice.DeviceAddress, ClickedDevice.FriendlyName)
            Else
                ClickedDevice.FriendlyName = ClickedDevice.DeviceAddress
                DeleteSetting("Download", ClickedDevice.DeviceAddress)
            End If
        End If
    End Sub

    ''' <summary>
    ''' List item whose text fields are dependency properties, so bindings pick up later changes
    ''' such as a rename. IsPaired is a plain property and raises no change notice.
    ''' </summary>
    Private Class Device
        Inherits UserControl

        Public Shared ReadOnly DeviceNameProperty As DependencyProperty =
            DependencyProperty.Register("DeviceName", GetType(String), GetType(Device),
                                        New PropertyMetadata(""))

        Public Shared ReadOnly FriendlyNameProperty As DependencyProperty =
            DependencyProperty.Register("FriendlyName", GetType(String), GetType(Device),
                                        New PropertyMetadata(""))

        Public Shared ReadOnly DeviceAddressProperty As DependencyProperty =
            DependencyProperty.Register("DeviceAddress", GetType(String), GetType(Device),
                                        New PropertyMetadata(""))

        Public Property DeviceName As String
            Get
                Return CStr(GetValue(DeviceNameProperty))
            End Get
            Set(value As String)
                SetValue(DeviceNameProperty, value)
            End Set
        End Property

        Public Property FriendlyName As String
            Get
                Return CStr(GetValue(FriendlyNameProperty))
            End Get
            Set(value As String)
                SetValue(FriendlyNameProperty, value)
            End Set
        End Property

        Public Property DeviceAddress As String
            Get
                Return CStr(GetValue(DeviceAddressProperty))
            End Get
            Set(value As String)
                SetValue(DeviceAddressProperty, value)
            End Set
        End Property

        Public Property IsPaired As Boolean
    End Class


    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Setting DialogResult closes a window opened with ShowDialog, but it throws when the
        ' window was opened with Show, so Close is used in that case.
        If ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Same modal check as OK; a False result tells the caller the choice was cancelled.
        If ComponentDispatcher.IsThreadModal Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub
End Class
End Namespace
