' Code-behind for an info window that shows version, registration, licensing and credits text, and
' adapts its layout to the running Windows version and theme. Loaded decides the layout, fills the
' text and appends the credits from an embedded resource. GlassSizeTop is the shared state:
' SourceInitialized reads it to extend glass into the top row, and the two layout methods set it
' to zero while collapsing that row. Activated and Deactivated recolour the background when there
' is no glass, and the credits button switches between the info panel and scrolling credits using
' storyboards.
Imports System.Windows.Media.Animation
Imports System.Windows
Imports Alrevo.Tools

Namespace Alrevo
Public Class frmInfo
    ''' <summary>
    ''' Height in device-independent units of the glass band and the top grid row; it is set to zero
    ''' once that row is collapsed.
    ''' </summary>
    Private GlassSizeTop As Integer = 30


    Private Sub frmInfo_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' If both conditions hold, ModifyFor10 runs after ModifyForXP, sees GlassSizeTop already
        ' at 0, and shrinks nothing more.
        If SystemTools.RunsOnVista = False OrElse SystemTools.AppIsThemed = False Then
            ModifyForXP()
        End If

        If SystemTools.RunsOnWin10 = True AndAlso SystemTools.AppIsThemed = True Then
            ModifyFor10()
        End If

        ' Translate must run first because it appends translated text to the credits box, and the
        ' resource text below is then placed before it.
        Translate()
        LoadRegInfo()

        lblCopyright.Text = "© 1997 - 2024 by Jane Doe"
        lblListLabel.Text = "Report-/Print engine List & Label ® Version 15:" & vbNewLine &
                            "Copyright combit® GmbH 1991-2024"

        lblVersion.Text = "Version " & My.Application.Info.Version.ToString(3)
        If My.Application.Info.Version.MinorRevision > 0 Then
                lblVersion.Text &= " (Update " & My.Application.Info.Version.MinorRevision.ToString & ")"
        End If


        ' The resource is read as UTF-8 and placed ahead of whatever the credits box already
        ' holds.
        Dim d As New System.IO.StreamReader(Tools.SystemTools.GetResourceStream("Credits.txt"), System.Text.Encoding.UTF8)
        txtCredits.Text = d.ReadToEnd & txtCredits.Text
        d.Close()
        d.Dispose()

    End Sub

    Private Sub frmInfo_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyUp
        If e.Key = System.Windows.Input.Key.R Then
            ' The registration text is reloaded only when the dialog returns True, not when it is
            ' cancelled.
            If New frmReg With {.Owner = Me}.ShowDialog = True Then LoadRegInfo()
        End If
    End Sub

    ''' <summary>
    ''' WPF raises SourceInitialized before Loaded, so this reads GlassSizeTop before either layout
    ''' method has changed it.
    ''' </summary>
    Private Sub frmInfo_SourceInitialized(sender As Object, e As System.EventArgs) Handles MyBase.SourceInitialized
        'If Aero glass is available - use it 
        If AeroGlass.IsCompositionEnabled Then
            AeroGlass.ExtendGlass(Me, New System.Windows.Thickness(0, GlassSizeTop, 0, 0))
        End If
    End Sub

    Private Sub frmInfo_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ModifyForAeroBasic(True)
    End Sub

    Private Sub frmInfo_Deactivated(sender As Object, e As System.EventArgs) Handles Me.Deactivated
        ModifyForAeroBasic(False)
    End Sub

    Private Sub frmInfo_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Dragging starts only when the window itself is the event source, so clicks on child
        ' controls keep their normal behaviour.
        If TypeOf e.Source Is Window And e.Source.Name = "frmInfo" Then DragMove()
    End Sub

    ''' <summary>
    ''' Collapses the glass row and shrinks the window to match; from 30, Height drops by 30 and
    ''' Width by 45.
    ''' </summary>
    Private Sub ModifyForXP()
        Dim temp As Integer = GlassSizeTop

        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New System.Windows.GridLength(0)

        Height -= temp
        Width -= temp * 1.5
    End Sub

    ''' <summary>
    ''' Same as ModifyForXP, but Width drops by the same amount as Height, 30 rather than 45.
    ''' </summary>
    Private Sub ModifyFor10()
        Dim temp As Integer = GlassSizeTop

        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New System.Windows.GridLength(0)

        Height -= temp
        Width -= temp

    End Sub

    Private Sub ModifyForAeroBasic(HasFocus As Boolean)
        ' This runs only on a themed system without desktop composition, where caption gradient
        ' brushes stand in for glass to show focus.
        If Not AeroGlass.IsCompositionEnabled AndAlso SystemTools.AppIsThemed AndAlso SystemTools.RunsOnVista Then
            If HasFocus Then
                Background = System.Windows.SystemColors.GradientActiveCaptionBrush
            Else
                Background = System.Windows.SystemColors.GradientInactiveCaptionBrush
            End If
        End If
    End Sub

    Private Sub Translate()
        With Common.lngDLL
            Title = .LoadText(2049)
            btnClose.Content = .LoadText(6006)
            ' Two blank-line separators sit between the text already in the box and the translated
            ' text appended here.
            txtCredits.Text &= vbNewLine & vbNewLine & .LoadText(6009)
            lblRegistered.Text = .LoadText(6001)
        End With
    End Sub

    Private Sub LoadRegInfo()
        ' A registered copy shows name and code on two lines; otherwise two translated texts are
        ' shown.
        If Common.IsRegistered Then
            lblRegname.Text = Reg.GetRegName & vbNewLine & Reg.GetRegCode
        Else
            lblRegname.Text = Common.lngDLL.LoadText(6002) & vbNewLine & Common.lngDLL.LoadText(6003)
        End If
    End Sub

    Private Sub lnkWebsite_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lnkWebsite.Click
        'website
        If Common.lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
            Alrevo.Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(106))
        Else
            Alrevo.Tools.Web.OpenWebsite(Tools.Web.GetRedirectURL(107))
        End If
    End Sub

    Private Sub lnkEmail_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lnkEmail.Click
        'email
        Tools.Web.OpenEmail("info@company.example")
    End Sub

    Private Sub btnCredits_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCredits.Click
        ' The info panel's visibility decides the direction: the scrolling animation starts with
        ' ShowCredits and stops with HideCredits.
        If stkInfo.Visibility = Visibility.Visible Then
            Dim ShowCredits As Storyboard = CType(Me.Resources("ShowCredits"), Storyboard)
            Dim ScrollCredits As Storyboard = CType(Me.Resources("ScrollCredits"), Storyboard)

            ShowCredits.Begin()
            ScrollCredits.Begin()
        Else
            Dim HideCredits As Storyboard = CType(Me.Resources("HideCredits"), Storyboard)
            Dim ScrollCredits As Storyboard = CType(Me.Resources("ScrollCredits"), Storyboard)

            HideCredits.Begin()
            ScrollCredits.Stop()
        End If
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
End Namespace
