Namespace Alrevo.Controls
''' <summary>
''' A tree node showing an image and a text; its key is Tag.
''' </summary>
Public Class TreeViewImageItem
    Inherits TreeViewItem

    Public Property ImagePath As String
    Public Property Text As String

    Public Sub New(ImagePath As String, Text As String, Optional Tag As Object = Nothing)
        Me.ImagePath = ImagePath
        Me.Text = Text
        Me.Tag = Tag
        Dim stkHeader As New StackPanel With {.Orientation = Orientation.Horizontal}
        stkHeader.Children.Add(New Image With {.Source = Tools.SystemTools.GetImageFromResource(ImagePath), .Width = 16, .Height = 16, .Margin = New Thickness(0, 0, 4, 0)})
        stkHeader.Children.Add(New TextBlock With {.Text = Text})
        Header = stkHeader
    End Sub

    ''' <summary>
    ''' A new node with the same image, text and tag, without children.
    ''' </summary>
    Public Function Clone() As TreeViewImageItem
        Return New TreeViewImageItem(ImagePath, Text, Tag)
    End Function
End Class
End Namespace
