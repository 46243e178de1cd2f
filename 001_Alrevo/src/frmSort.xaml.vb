' Confirms and runs a re-sort of the logbook dives, either by date/time or by number, passing the
' value in txtNumber to Logbook.Data.SortDives. After the sort it raises DataHasChanged and
' closes. The rest of the code adapts the window frame to the OS. Loaded can collapse the top
' glass row and zero GlassSizeTop, and SourceInitialized extends the glass frame by GlassSizeTop.
' Activation and deactivation swap the background brush as a focus cue when glass composition is
' off.
Imports System.Windows
Imports System.Windows.Input

Namespace Alrevo
Public Class frmSort
    '' Window event controls restoring focus to parent window
    Public Event DataHasChanged(SourceForm As Window)
    ''' <summary>
    ''' Height in pixels of the top glass band and of grid row 0; ModifyForXP and ModifyFor10 set it
    ''' back to 0 when they hide that row.
    ''' </summary>
    Private GlassSizeTop As Integer = 30

    Private Sub frmSort_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '' Check for Vista compatible system
        If Tools.SystemTools.RunsOnVista() = False OrElse Tools.SystemTools.AppIsThemed() = False Then
            ModifyForXP()
        End If

        '' Check for Windows 10
        If Tools.SystemTools.RunsOnWin10() AndAlso Tools.SystemTools.AppIsThemed() Then
            ' Either modification leaves GlassSizeTop at 0, so if both ran, the second would
            ' shrink the window by 0.
            ModifyFor10()
        End If

        Translate()
    End Sub

    Private Sub frmSort_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        If Tools.AeroGlass.IsCompositionEnabled Then
            Tools.AeroGlass.ExtendGlass(Me, New Thickness(0, GlassSizeTop, 0, 0))
        End If
    End Sub

    Private Sub frmSort_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ModifyForAeroBasic(True)
    End Sub

    Private Sub frmSort_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        ModifyForAeroBasic(False)
    End Sub

    Private Sub frmSort_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Dragging starts only when the click lands on the window surface itself, not on one of
        ' its child controls.
        If TypeOf e.Source Is Window And e.Source.Name = "frmSort" Then Me.DragMove()
    End Sub

#Region "Modifications"

    Private Sub ModifyForXP()
        ' The size is saved before zeroing the field: with 30, the height shrinks by 30 and the
        ' width by 45.
        Dim GlassSize As Integer = GlassSizeTop
        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New GridLength(0)
        Me.Height -= GlassSize
        Me.Width -= GlassSize * 1.5
    End Sub

    Private Sub ModifyFor10()
        Dim GlassSize As Integer = GlassSizeTop
        GlassSizeTop = 0
        grdMain.RowDefinitions(0).Height = New GridLength(0)
        Me.Height -= GlassSize
        ' Unlike the XP variant, the width shrinks by the same amount as the height, so 30 by 30.
        Me.Width -= GlassSize
    End Sub

    Private Sub ModifyForAeroBasic(HasFocus As Boolean)
        'Change form background to show if window has lost or gained focus
        If Tools.AeroGlass.IsCompositionEnabled() = False AndAlso Tools.SystemTools.AppIsThemed Then
            If Tools.SystemTools.RunsOnVista Then
                If HasFocus Then
                    Me.Background = Windows.SystemColors.GradientActiveCaptionBrush
                Else
                    Me.Background = Windows.SystemColors.GradientInactiveCaptionBrush
                End If
            End If
        End If
    End Sub

#End Region

#Region "User Interface"

    Private Sub Translate()
        Dim lngXML As Language = lngDLL
        Me.Title = lngXML.LoadText(14000)
        Me.lblInfo.Text = lngXML.LoadText(14001)
        Me.btnClose.Content = lngXML.LoadText(14010)
        Me.cmlDateTime.Text = lngXML.LoadText(14004)
        Me.cmlDateTime.Description = lngXML.LoadText(14005)
        Me.cmlNumber.Text = lngXML.LoadText(14006)
        Me.cmlNumber.Description = lngXML.LoadText(14007)
        Me.lblNumber.Text = lngXML.LoadText(14008)
        lngXML = Nothing
    End Sub

    Private Sub cmlDateTime_Click(sender As Object, e As RoutedEventArgs) Handles cmlDateTime.Click
        ' The prompt defaults to Yes. DataHasChanged is raised before Close, so handlers run while
        ' this window still exists and is passed as SourceForm.
        If MessageBox.Show(lngDLL.LoadText(14015), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
            Logbook.Data.SortDives(Logbook.Data.eSortMode.DateTime, txtNumber.Value)
            RaiseEvent DataHasChanged(Me)
            Me.Close()
        End If
    End Sub

    Private Sub cmlNumber_Click(sender As Object, e As RoutedEventArgs) Handles cmlNumber.Click
        If MessageBox.Show(lngDLL.LoadText(14015), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
            ' Same flow as the date/time sort, but it passes eSortMode.Number with the same
            ' txtNumber value.
            Logbook.Data.SortDives(Logbook.Data.eSortMode.Number, txtNumber.Value)
            RaiseEvent DataHasChanged(Me)
            Me.Close()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
#End Region
End Class
End Namespace
