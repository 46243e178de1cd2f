' Shows a start window where the user picks a task, a recent logbook file or an equipment item due
' for revision, and hands the choice back through Result and ResultID. Loaded adjusts the layout
' for the OS and theme, wires the shared handlers, translates captions, fills in registration
' details and may add one button per equipment entry. All task buttons share one click handler
' that maps the button's Name to an eResult. Recent-file links write the chosen path into LogFile
' themselves. Closing saves the "show at start" checkbox on every exit path, so the caller only
' needs to read Result, ResultID and LogFile after the dialog returns.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Alrevo.Tools

Namespace Alrevo
Public Class frmWelcomecenter
    Inherits System.Windows.Window

    ''' <summary>
    ''' Height in pixels of the top glass band and the top grid row. ModifyForXP and ModifyFor10
    ''' reset it to 0, so the later sizing in the equipment branch adds nothing on those systems.
    ''' </summary>
    Private GlassSizeTop As Integer = 30
    Private GlassSizeBottom As Integer = 25
    Public Enum eResult
        Closed
        OpenLogbook
        OpenLogbookFile
        NewDive
        Configure
        ShowLogbook
        Website
        SupportCenter
        Order
        Equipment
    End Enum
    ''' <summary>
    ''' Starts as Closed, the first enum member, and stays that way when the window is left with
    ''' Escape or the close button.
    ''' </summary>
    Private m_Result As eResult
    ''' <summary>
    ''' -1 means no ID. It is only replaced when the clicked button's Tag is numeric, as it is for
    ''' the equipment buttons built in Loaded.
    ''' </summary>
    Private m_ResultID As Integer = -1

#Region "Properties"
    Public ReadOnly Property Result As eResult
        Get
            Return m_Result
        End Get
    End Property
    Public ReadOnly Property ResultID As Integer
        Get
            Return m_ResultID
        End Get
    End Property
#End Region

#Region "Form"

    Private Sub frmWelcomecenter_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' If both this and the Win10 branch run, ModifyFor10 reads GlassSizeTop as already 0 and
        ' does not shrink the window a second time.
        If Not SystemTools.RunsOnVista OrElse Not SystemTools.AppIsThemed Then
            ModifyForXP()
        End If

        If SystemTools.RunsOnWin10 AndAlso SystemTools.AppIsThemed Then
            ModifyFor10()
        End If

        ' Add Handlers
        AddHandlers()

        ' This must run before the unregistered branch appends text to chkShow.Content. Translate
        ' overwrites Content, so reversing the order would lose the suffix.
        Translate()

        If IsRegistered Then

            lblVersion.Text = ProgramTitleVersion
            lblRegname.Text = Reg.GetRegName
            lblRegnr.Text = Reg.GetRegCode
            lnkWhyBuy.Visibility = Windows.Visibility.Collapsed

            ' The setting is stored as "1" or "0". The default "1" means the window is shown when
            ' nothing has been saved yet.
            chkShow.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Start", "Welcomecenter", "1"))
            chkShow.IsEnabled = True

            btnOrder.Visibility = Windows.Visibility.Collapsed

        Else
            lblVersion.Text = ProgramTitleVersion
            lblRegname.Text = lngDLL.LoadText(6002)
            lblRegnr.Text = lngDLL.LoadText(6003)
            lnkWhyBuy.Visibility = Windows.Visibility.Visible

            ' Unregistered copies keep the box checked and locked. Because Closing saves
            ' IsChecked, these sessions always write "1".
            chkShow.IsChecked = True
            chkShow.IsEnabled = False
            chkShow.Content &= " " & lngDLL.LoadText(1804)

            btnOrder.Visibility = Windows.Visibility.Visible
        End If

        lblPath.Text = LogFile

        If Logbook.Equipment.GetRevisionWarning Then
            For Each wpButton As Controls.ToolbarButton In lstTasks.Children
                wpButton.Margin = New Thickness(10, 0, 0, 0)
            Next

            ' Height that leaves room for the equipment header and list, plus the top row when shown.
            Me.Height = 460 + GlassSizeTop
            EquipmentHeader.Visibility = Windows.Visibility.Visible
            lstEquipment.Visibility = Windows.Visibility.Visible

            TasksHeader.Visibility = Windows.Visibility.Visible

            ' This local shadows the window's Title property inside this method, so the
            ' assignments below never change the window caption.
            Dim Title As String
            Dim btnTitle As Controls.ToolbarButton
            For Each cEQ As Logbook.Equipment In Logbook.Collections.GetEquipmentList(True)
                Title = cEQ.Item
                ' For example, an item "Fins" with an empty manufacturer gives "Fins: " followed
                ' by its revision date string. A manufacturer, when present, is put in front with
                ' a space.
                If cEQ.Manufacturer <> "" Then Title = cEQ.Manufacturer & " " & Title
                Title &= ": " & cEQ.ToRevisionDateString(False)

                btnTitle = New Controls.ToolbarButton
                btnTitle.Text = Title
                ' Every equipment button shares this Name, so btnTask_Click maps them all to
                ' eResult.Equipment. The Tag is what tells them apart.
                btnTitle.Name = "btnEquipment"
                btnTitle.Tag = cEQ.ID

                btnTitle.Icon = SystemTools.GetImageFromResource("Tools/Images/Equipment.png")

                btnTitle.Margin = New Thickness(10, 0, 0, 0)
                btnTitle.Width = 210
                btnTitle.Orientation = Orientation.Horizontal

                AddHandler btnTitle.Click, AddressOf btnTask_Click
                lstEquipment.Children.Add(btnTitle)
            Next
        End If

    End Sub

    ''' <summary>
    ''' This fires before Loaded, so the glass is extended with the initial 30/25 sizes before any
    ''' Modify routine zeroes them.
    ''' </summary>
    Private Sub frmWelcomecenter_SourceInitialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized

        If AeroGlass.IsCompositionEnabled() AndAlso Not SystemTools.RunsOnWin10 Then
            AeroGlass.ExtendGlass(Me, New Thickness(0, GlassSizeTop, 0, GlassSizeBottom))
        End If

    End Sub

    Private Sub frmWelcomecenter_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        ModifyForAeroBasic(True)
    End Sub

    Private Sub frmWelcomecenter_Deactivated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        ModifyForAeroBasic(False)
    End Sub

    Private Sub frmWelcomecenter_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

        If e.Key = Key.Escape Then Me.Close()

    End Sub

    ''' <summary>
    ''' Dragging only starts when the press lands on the window itself, not on one of its child
    ''' controls.
    ''' </summary>
    Private Sub frmWelcomecenter_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If TypeOf e.Source Is Window _
            And e.Source.Name = "frmWelcomecenter" Then Me.DragMove()
    End Sub

    Private Sub frmWelcomecenter_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Uses the same "1"/"0" format that Loaded reads back.
        Settings.SaveString("Start", "Welcomecenter", Converter.Format.ToBooleanString(chkShow.IsChecked, "1", "0"))

    End Sub

    ''' <summary>
    ''' Collapses the top grid row and takes the former glass height off the window. For example, a
    ''' height of H becomes H - 30.
    ''' </summary>
    Private Sub ModifyForXP()

        ' for XP we have to reduce top margin
        ' and adjust the checkbox margin
        Dim iTemp As Integer = GlassSizeTop
        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New GridLength(0)
        Me.Height -= iTemp

        chkShow.Margin = New Thickness(10, 0, 0, 5)

    End Sub
    ''' <summary>
    ''' Same reduction as ModifyForXP, but it also zeroes the bottom band and swaps in the
    ''' WindowBackground2 resource as the grid background.
    ''' </summary>
    Private Sub ModifyFor10()

        Dim iTemp As Integer = GlassSizeTop
        GlassSizeTop = 0
        GlassSizeBottom = 0
        grdMain.RowDefinitions(0).Height = New GridLength(0)
        Me.Height -= iTemp

        chkShow.Margin = New Thickness(10, 0, 0, 5)

        grdMain.Background = TryCast(Application.Current.Resources("WindowBackground2"), Brush)

    End Sub
    ''' <summary>
    ''' Only acts when the app is themed on Vista or later but composition is off. It then tints the
    ''' background to match the caption colour for the focused or unfocused state.
    ''' </summary>
    Private Sub ModifyForAeroBasic(ByVal HasFocus As Boolean)

        If AeroGlass.IsCompositionEnabled() Then Return
        If Not SystemTools.AppIsThemed OrElse Not SystemTools.RunsOnVista Then Return

        If HasFocus Then
            Me.Background = SystemColors.GradientActiveCaptionBrush
        Else
            Me.Background = SystemColors.GradientInactiveCaptionBrush
        End If

        chkShow.Margin = New Thickness(10, 0, 0, 5)

    End Sub

    ''' <summary>
    ''' Captions come from numeric text IDs in the language resource. The support caption is fixed
    ''' text.
    ''' </summary>
    Private Sub Translate()

        Dim oLng As Language = lngDLL

        Title = oLng.LoadText(2046)


        lnkWhyBuy.Text = oLng.LoadText(1805)
        chkShow.Content = oLng.LoadText(1803)
        btnOpen.Text = oLng.LoadText(2119)
        btnNew.Text = oLng.LoadText(2027)
        btnSettings.Text = oLng.LoadText(1810)
        btnLogbook.Text = oLng.LoadText(2031)
        btnOrder.Text = oLng.LoadText(2048)
        btnWebsite.Text = oLng.LoadText(2047)
        btnSupport.Text = "Support Center"

        lblEquipment.Text = String.Format("{0} ({1})", oLng.LoadText(4542), oLng.LoadText(4571, True))

        lblTasks.Text = oLng.LoadText(7004)

        oLng = Nothing

    End Sub

    ''' <summary>
    ''' The five recent-file links share three handlers. Each link's Tag holds its file path.
    ''' </summary>
    Private Sub AddHandlers()

        AddHandler lnkLogFile1.Click, AddressOf lnkLogFile_Click
        AddHandler lnkLogFile2.Click, AddressOf lnkLogFile_Click
        AddHandler lnkLogFile3.Click, AddressOf lnkLogFile_Click
        AddHandler lnkLogFile4.Click, AddressOf lnkLogFile_Click
        AddHandler lnkLogFile5.Click, AddressOf lnkLogFile_Click
        AddHandler lnkLogFile1.MouseEnter, AddressOf lnkLogFile_MouseEnter
        AddHandler lnkLogFile2.MouseEnter, AddressOf lnkLogFile_MouseEnter
        AddHandler lnkLogFile3.MouseEnter, AddressOf lnkLogFile_MouseEnter
        AddHandler lnkLogFile4.MouseEnter, AddressOf lnkLogFile_MouseEnter
        AddHandler lnkLogFile5.MouseEnter, AddressOf lnkLogFile_MouseEnter
        AddHandler lnkLogFile1.MouseLeave, AddressOf lnkLogFile_MouseLeave
        AddHandler lnkLogFile2.MouseLeave, AddressOf lnkLogFile_MouseLeave
        AddHandler lnkLogFile3.MouseLeave, AddressOf lnkLogFile_MouseLeave
        AddHandler lnkLogFile4.MouseLeave, AddressOf lnkLogFile_MouseLeave
        AddHandler lnkLogFile5.MouseLeave, AddressOf lnkLogFile_MouseLeave

        AddHandler btnOpen.Click, AddressOf btnTask_Click
        AddHandler btnNew.Click, AddressOf btnTask_Click
        AddHandler btnSettings.Click, AddressOf btnTask_Click
        AddHandler btnLogbook.Click, AddressOf btnTask_Click
        AddHandler btnOrder.Click, AddressOf btnTask_Click
        AddHandler btnWebsite.Click, AddressOf btnTask_Click
        AddHandler btnSupport.Click, AddressOf btnTask_Click

    End Sub

#End Region

#Region "Progress"

    Private Sub lnkWhyBuy_Click(sender As Object, e As RoutedEventArgs) Handles lnkWhyBuy.Click

        ' A German UI is sent to one redirect target; every other language goes to the other.
        If lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
            Web.OpenWebsite(Web.GetRedirectURL(120))
        Else
            Web.OpenWebsite(Web.GetRedirectURL(121))
        End If

    End Sub

    ''' <summary>
    ''' The chosen path goes straight into LogFile, so the caller takes it from there rather than
    ''' from ResultID.
    ''' </summary>
    Private Sub lnkLogFile_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        LogFile = Converter.Format.ToNormalString(DirectCast(sender, Controls.LinkLabel).Tag)
        m_Result = eResult.OpenLogbookFile
        Me.DialogResult = True
        Me.Close()

    End Sub
    Private Sub lnkLogFile_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        lblPath.Text = Converter.Format.ToNormalString(DirectCast(sender, Controls.LinkLabel).Tag)

    End Sub
    ''' <summary>
    ''' Leaving a link shows the first link's path again, not necessarily the path lblPath showed at
    ''' load.
    ''' </summary>
    Private Sub lnkLogFile_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        lblPath.Text = Converter.Format.ToNormalString(lnkLogFile1.Tag)

    End Sub

    Private Sub btnTask_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim wptb As Controls.ToolbarButton = DirectCast(sender, Controls.ToolbarButton)
            ' A Name not listed here leaves m_Result unchanged, but DialogResult is still set to
            ' True.
            Select Case wptb.Name
                Case "btnOpen" : m_Result = eResult.OpenLogbook
                Case "btnNew" : m_Result = eResult.NewDive
                Case "btnSettings" : m_Result = eResult.Configure
                Case "btnLogbook" : m_Result = eResult.ShowLogbook
                Case "btnOrder" : m_Result = eResult.Order
                Case "btnWebsite" : m_Result = eResult.Website
                Case "btnSupport" : m_Result = eResult.SupportCenter
                Case "btnEquipment" : m_Result = eResult.Equipment
            End Select

            If IsNumeric(wptb.Tag) Then m_ResultID = CInt(wptb.Tag)
            Me.DialogResult = True
        Catch ex As Exception
            m_Result = eResult.Closed
            Me.DialogResult = False
        End Try

        Me.Close()

    End Sub


#End Region

End Class
End Namespace
