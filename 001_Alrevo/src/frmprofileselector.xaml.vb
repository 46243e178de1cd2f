Imports System.Windows
Imports System.Windows.Interop

Namespace Alrevo
''' <summary>
''' Interaction logic for frmProfileSelector.xaml
''' </summary>
Partial Public Class frmProfileSelector
    Inherits Window

    ''' <summary>
    ''' Stays 0 unless a profile is clicked, so 0 after closing means no profile was chosen.
    ''' </summary>
    Private m_ReturnValue As Integer = 0


    ''' <summary>
    ''' Initialize the Form
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Public ReadOnly Property ReturnValue As Integer
        Get
            Return m_ReturnValue
        End Get
    End Property

    Private Sub frmProfileSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim myLng As Language = lngDLL

        Me.Title = myLng.LoadText(18245)
        lblHeader.Text = myLng.LoadText(18246)
        btnCancel.Content = myLng.LoadText(7066)
        ' Only the first three profiles get a description.
        cmlProfile1.Description = myLng.LoadText(17606)
        cmlProfile2.Description = myLng.LoadText(17607)
        cmlProfile3.Description = myLng.LoadText(17608)
        ' Each caption is the localized label plus its number, e.g. the label followed by " 3" for
        ' the third.
        cmlProfile1.Text = myLng.LoadText(18004) & " 1"
        cmlProfile2.Text = myLng.LoadText(18004) & " 2"
        cmlProfile3.Text = myLng.LoadText(18004) & " 3"
        cmlProfile4.Text = myLng.LoadText(18004) & " 4"
        cmlProfile5.Text = myLng.LoadText(18004) & " 5"
        myLng = Nothing
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' close window depending on way window was called
        If (ComponentDispatcher.IsThreadModal) Then
            ' DialogResult may only be set on a window opened with ShowDialog, so it is guarded;
            ' setting it also ends the dialog with False.
            DialogResult = False
        Else
            ' Opened without ShowDialog, there is no DialogResult to set, so the window is simply
            ' closed.
            Me.Hide
            Me.Close
        End If
    End Sub

    Private Sub cmlProfile1_Click(sender As Object, e As RoutedEventArgs) Handles cmlProfile1.Click
        m_ReturnValue = 1
        ' close window depending on way window was called
        If (ComponentDispatcher.IsThreadModal) Then
            ' True tells ShowDialog that a profile was chosen; the caller reads the number from
            ' ReturnValue.
            DialogResult = True
        End If
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub cmlProfile2_Click(sender As Object, e As RoutedEventArgs) Handles cmlProfile2.Click
        m_ReturnValue = 2
        ' close window depending on way window was called
        If (ComponentDispatcher.IsThreadModal) Then
            DialogResult = True
        End If
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub cmlProfile3_Click(sender As Object, e As RoutedEventArgs) Handles cmlProfile3.Click
        m_ReturnValue = 3
        ' close window depending on way window was called
        If (ComponentDispatcher.IsThreadModal) Then
            DialogResult = True
        End If
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub cmlProfile4_Click(sender As Object, e As RoutedEventArgs) Handles cmlProfile4.Click
        m_ReturnValue = 4
        ' close window depending on way window was called
        If (ComponentDispatcher.IsThreadModal) Then
            DialogResult = True
        End If
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub cmlProfile5_Click(sender As Object, e As RoutedEventArgs) Handles cmlProfile5.Click
        m_ReturnValue = 5
        ' close window depending on way window was called
        If (ComponentDispatcher.IsThreadModal) Then
            DialogResult = True
        End If
        Me.Hide()
        Me.Close()
    End Sub
End Class
End Namespace
