' A WPF control that pairs two checkboxes with up to four combo boxes and draws connector lines
' from each checkbox to its combos. Checking a checkbox halves its first combo's height and shows
' a second combo plus its line below it. Checking one checkbox unchecks the other, so at most one
' pair is expanded at a time. After each change, Layout redraws all four lines from measured
' positions, and it also runs on every resize.
Imports System.Windows
Imports System.Windows.Controls
Namespace Alrevo.Controls
Public Class LocationSelector

    Public Sub New()
        InitializeComponent()

        ' Both handlers run here with Nothing arguments to apply the initial checkbox state. They
        ' never read sender or e.
        chkLoc1_Checked(Nothing, Nothing)
        chkLoc2_Checked(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' The measured positions shift on resize, so the line endpoints are recomputed.
    ''' </summary>
    Private Sub LocationSelector_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Call Layout()
    End Sub
    Private Sub chkLoc1_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkLoc1.Checked, chkLoc1.Unchecked
        ' IsChecked is a nullable Boolean, so an indeterminate (Nothing) state falls to the Else
        ' branch.
        If chkLoc1.IsChecked Then
            Grid.SetRowSpan(cmbLocSel1, 1)
            cmbLocSel1.VerticalAlignment = Windows.VerticalAlignment.Bottom
            cmbLocSel1.Margin = New Thickness(0, 0, 0, 2)
            cmbLocSel2.Visibility = Windows.Visibility.Visible
            Line2.Visibility = Windows.Visibility.Visible
            ' If chkLoc2 was checked, this raises its Unchecked handler, which collapses the
            ' fourth combo and reruns Layout before this handler finishes.
            chkLoc2.IsChecked = False

        Else
            ' When unchecked, the lone combo spans both rows and is centred.
            Grid.SetRowSpan(cmbLocSel1, 2)
            cmbLocSel1.VerticalAlignment = Windows.VerticalAlignment.Center
            cmbLocSel1.Margin = New Thickness(0)
            cmbLocSel2.Visibility = Windows.Visibility.Collapsed
            Line2.Visibility = Windows.Visibility.Collapsed

        End If
        ' This forces a layout pass so Layout reads positions and sizes that reflect the new row
        ' span and visibility rather than stale ones.
        grdMain.UpdateLayout()
        Call Layout()

    End Sub

    Private Sub chkLoc2_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkLoc2.Checked, chkLoc2.Unchecked

        If chkLoc2.IsChecked Then
            Grid.SetRowSpan(cmbLocSel3, 1)
            cmbLocSel3.VerticalAlignment = Windows.VerticalAlignment.Bottom
            cmbLocSel3.Margin = New Thickness(0, 0, 0, 2)
            cmbLocSel4.Visibility = Windows.Visibility.Visible
            Line4.Visibility = Windows.Visibility.Visible
            chkLoc1.IsChecked = False
        Else
            Grid.SetRowSpan(cmbLocSel3, 2)
            cmbLocSel3.VerticalAlignment = Windows.VerticalAlignment.Center
            cmbLocSel3.Margin = New Thickness(0)
            cmbLocSel4.Visibility = Windows.Visibility.Collapsed
            Line4.Visibility = Windows.Visibility.Collapsed
        End If
        grdMain.UpdateLayout()
        Call Layout()

    End Sub
    ''' <summary>
    ''' Each line starts 10 units past a checkbox's right edge at its vertical midpoint and ends 10
    ''' units before a combo's left edge at the combo's midpoint, in grdMain coordinates. For
    ''' example, a checkbox at (0,20) with size 80 by 20 gives a start point of (90,30).
    ''' </summary>
    Private Sub Layout()
        Dim chk1pos As Point = chkLoc1.TransformToAncestor(grdMain).Transform(New Point(0, 0))
        Dim chk2pos As Point = chkLoc2.TransformToAncestor(grdMain).Transform(New Point(0, 0))
        Dim cmb1pos As Point = cmbLocSel1.TransformToAncestor(grdMain).Transform(New Point(0, 0))
        Dim cmb2pos As Point = cmbLocSel2.TransformToAncestor(grdMain).Transform(New Point(0, 0))
        Dim cmb3pos As Point = cmbLocSel3.TransformToAncestor(grdMain).Transform(New Point(0, 0))
        Dim cmb4pos As Point = cmbLocSel4.TransformToAncestor(grdMain).Transform(New Point(0, 0))

        Line1.X1 = chk1pos.X + chkLoc1.ActualWidth + 10
        Line1.Y1 = chk1pos.Y + chkLoc1.ActualHeight / 2
        Line1.X2 = cmb1pos.X - 10
        Line1.Y2 = cmb1pos.Y + cmbLocSel1.ActualHeight / 2

        Line2.X1 = chk1pos.X + chkLoc1.ActualWidth + 10
        Line2.Y1 = chk1pos.Y + chkLoc1.ActualHeight / 2
        Line2.X2 = cmb2pos.X - 10
        Line2.Y2 = cmb2pos.Y + cmbLocSel2.ActualHeight / 2

        Line3.X1 = chk2pos.X + chkLoc2.ActualWidth + 10
        Line3.Y1 = chk2pos.Y + chkLoc2.ActualHeight / 2
        Line3.X2 = cmb3pos.X - 10
        Line3.Y2 = cmb3pos.Y + cmbLocSel3.ActualHeight / 2

        Line4.X1 = chk2pos.X + chkLoc2.ActualWidth + 10
        Line4.Y1 = chk2pos.Y + chkLoc2.ActualHeight / 2
        Line4.X2 = cmb4pos.X - 10
        Line4.Y2 = cmb4pos.Y + cmbLocSel4.ActualHeight / 2
    End Sub
End Class
End Namespace
