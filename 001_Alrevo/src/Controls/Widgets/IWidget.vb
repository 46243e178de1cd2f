' Contract for widgets that raise RemoveWidget and can refresh and save settings.
Namespace Alrevo.Controls.Widgets

    Public Interface IWidget

        Event RemoveWidget(sender As Object)
        Sub Refresh()
        Sub SaveSettings()

    End Interface

End Namespace
