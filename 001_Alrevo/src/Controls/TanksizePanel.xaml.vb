Namespace Alrevo.Controls
''' <summary>
''' The tank size: an editable list of sizes and a double-tank box, which a rebreather hides.
''' ValueChanged is raised by either.
''' </summary>
Partial Public Class TanksizePanel

    Public Event ValueChanged(sender As Object, e As RoutedEventArgs)

    Public Property Text As String
        Get
            Return cmbTanksize.Text
        End Get
        Set(value As String)
            cmbTanksize.Text = value
        End Set
    End Property

    Public Property ItemsSource As IEnumerable
        Get
            Return cmbTanksize.ItemsSource
        End Get
        Set(value As IEnumerable)
            cmbTanksize.ItemsSource = value
        End Set
    End Property

    ''' <summary>
    ''' IsChecked is a nullable Boolean, so comparing it with True makes an unticked or undetermined
    ''' box read False.
    ''' </summary>
    Public Property IsDoubleTank As Boolean
        Get
            Return chkDoubleTank.IsChecked = True
        End Get
        Set(value As Boolean)
            chkDoubleTank.IsChecked = value
        End Set
    End Property

    ''' <summary>
    ''' The panel keeps no field for this: the state is the box's visibility, with Collapsed meaning
    ''' rebreather. Hiding the box keeps its tick, so IsDoubleTank can still read True for a
    ''' rebreather.
    ''' </summary>
    Public Property IsRebreather As Boolean
        Get
            Return chkDoubleTank.Visibility <> Visibility.Visible
        End Get
        Set(value As Boolean)
            chkDoubleTank.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    Private Sub cmbTanksize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles cmbTanksize.TextChanged
        RaiseEvent ValueChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Click comes from ticking the box, not from setting IsDoubleTank, so that setter raises no
    ''' ValueChanged. Listeners get the panel as sender and either kind of event args.
    ''' </summary>
    Private Sub chkDoubleTank_Click(sender As Object, e As RoutedEventArgs) Handles chkDoubleTank.Click
        RaiseEvent ValueChanged(Me, e)
    End Sub
End Class
End Namespace
