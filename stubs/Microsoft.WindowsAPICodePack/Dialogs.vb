' Stand-in for Microsoft.WindowsAPICodePack.Dialogs (the Windows task dialog; not served by any
' registry here): a plain WPF window with the same texts, footer links and footer check box.
Imports System.Text.RegularExpressions
Imports System.Windows.Documents

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum TaskDialogStandardIcon
        None
        Warning
        [Error]
        Information
        Shield
    End Enum

    Public Class TaskDialogHyperlinkClickedEventArgs
        Inherits EventArgs

        Public ReadOnly Property LinkText As String

        Public Sub New(linkText As String)
            Me.LinkText = linkText
        End Sub
    End Class

    Public Class TaskDialog
        Public Property OwnerWindowHandle As IntPtr
        Public Property HyperlinksEnabled As Boolean
        Public Property Caption As String
        Public Property InstructionText As String
        Public Property Text As String
        ''' <summary>
        ''' Icon is never drawn here, unlike the task dialog, which shows the standard icon chosen.
        ''' </summary>
        Public Property Icon As TaskDialogStandardIcon
        Public Property FooterText As String
        Public Property FooterCheckBoxText As String
        Public Property FooterCheckBoxChecked As Boolean?

        Public Event HyperlinkClick As EventHandler(Of TaskDialogHyperlinkClickedEventArgs)
        Public Event Opened As EventHandler

        ''' <summary>Shows the dialog and returns when it is closed.</summary>
        Public Sub Show()
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            panel.Children.Add(New TextBlock With {.Text = InstructionText, .FontWeight = FontWeights.Bold, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})
            panel.Children.Add(New TextBlock With {.Text = Text, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})
            Dim footer As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)}
            AddLinkedText(footer, FooterText)
            panel.Children.Add(footer)
            Dim check As New CheckBox With {.Content = FooterCheckBoxText, .IsChecked = FooterCheckBoxChecked}
            If Not String.IsNullOrEmpty(FooterCheckBoxText) Then panel.Children.Add(check)
            ' This OK button is the only one, and Show returns nothing, where the Code Pack's Show
            ' returns the TaskDialogResult of the button pressed.
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .IsCancel = True, .MinWidth = 75, .HorizontalAlignment = HorizontalAlignment.Right}
            panel.Children.Add(ok)
            Dim window As New Window With {.Title = Caption, .Content = panel, .SizeToContent = SizeToContent.WidthAndHeight, .MaxWidth = 500, .ResizeMode = ResizeMode.NoResize, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
            If OwnerWindowHandle <> IntPtr.Zero Then
                Dim helper As New System.Windows.Interop.WindowInteropHelper(window) With {.Owner = OwnerWindowHandle}
                window.WindowStartupLocation = WindowStartupLocation.CenterOwner
            End If
            AddHandler ok.Click, Sub() window.Close()
            AddHandler window.ContentRendered, Sub() RaiseEvent Opened(Me, EventArgs.Empty)
            window.ShowDialog()
            FooterCheckBoxChecked = check.IsChecked
        End Sub

        ''' <summary>Adds the text; with HyperlinksEnabled its &lt;a href="..."&gt; anchors become links that raise HyperlinkClick.</summary>
        Private Sub AddLinkedText(block As TextBlock, text As String)
            If String.IsNullOrEmpty(text) Then Return
            Dim last = 0
            For Each anchor As Match In Regex.Matches(text, "<a href=""([^""]*)"">(.*?)</a>", RegexOptions.IgnoreCase)
                block.Inlines.Add(New Run(text.Substring(last, anchor.Index - last)))
                If HyperlinksEnabled Then
                    Dim link As New Hyperlink(New Run(anchor.Groups(2).Value))
                    Dim target = anchor.Groups(1).Value
                    AddHandler link.Click, Sub() RaiseEvent HyperlinkClick(Me, New TaskDialogHyperlinkClickedEventArgs(target))
                    block.Inlines.Add(link)
                Else
                    block.Inlines.Add(New Run(anchor.Groups(2).Value))
                End If
                last = anchor.Index + anchor.Length
            Next
            block.Inlines.Add(New Run(text.Substring(last)))
        End Sub
    End Class

End Namespace
