' Stand-in for DevExpress WPF printing (namespace DevExpress.Xpf.Printing): laying out documents is a
' renderer's work. The preview window shows the control as it is on screen and prints it through the
' WPF print dialog.
Imports System.Windows.Media.Imaging

Namespace DevExpress.Xpf.Printing

    ''' <summary>A control that can be printed.</summary>
    Public Interface IPrintableControl
    End Interface

    ''' <summary>A printable control and the title of its document.</summary>
    Public Class PrintableControlLink
        Public ReadOnly Property Control As IPrintableControl
        Public ReadOnly Property Title As String
        Public ReadOnly Property Picture As BitmapSource

        Public Sub New(control As IPrintableControl, title As String)
            Me.Control = control
            Me.Title = title
        End Sub

        ''' <summary>Takes the control's picture as it is on screen.</summary>
        Public Sub CreateDocument(buildPagesInBackground As Boolean)
            Dim visual = TryCast(Control, FrameworkElement)
            If visual Is Nothing Then Return
            Dim bitmap As New RenderTargetBitmap(Math.Max(1, CInt(visual.ActualWidth)), Math.Max(1, CInt(visual.ActualHeight)), 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(visual)
            _Picture = bitmap
        End Sub
    End Class

    Public Class DocumentPreviewControl
        Inherits ContentControl

        Private SourceValue As PrintableControlLink

        Public Property DocumentSource As PrintableControlLink
            Get
                Return SourceValue
            End Get
            Set(value As PrintableControlLink)
                SourceValue = value
                Content = New Image With {.Source = value?.Picture, .Stretch = Stretch.Uniform}
            End Set
        End Property

        Friend Sub Refresh()
            DocumentSource = SourceValue
        End Sub
    End Class

    ''' <summary>Shows the document's picture, with a button that prints it.</summary>
    Public Class DocumentPreviewWindow
        Inherits Window

        Public ReadOnly Property PreviewControl As New DocumentPreviewControl

        Public Sub New()
            Width = 800
            Height = 600
            Dim print As New Button With {.Content = "Print", .Margin = New Thickness(4), .HorizontalAlignment = HorizontalAlignment.Left}
            AddHandler print.Click,
                Sub()
                    Dim dialog As New PrintDialog
                    If dialog.ShowDialog() = True Then dialog.PrintVisual(PreviewControl, Title)
                End Sub
            Dim panel As New DockPanel
            DockPanel.SetDock(print, Dock.Top)
            panel.Children.Add(print)
            panel.Children.Add(PreviewControl)
            Content = panel
            AddHandler Loaded, Sub()
                                   PreviewControl.Refresh()
                                   Title = PreviewControl.DocumentSource?.Title
                               End Sub
        End Sub
    End Class

End Namespace
