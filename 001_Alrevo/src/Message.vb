Namespace Alrevo
    ''' <summary>
    ''' A message box over its owner window, with the caption first and the text second.
    ''' </summary>
    Public Class Message
        Public Shared Function Show(ByVal Owner As Window, ByVal Caption As String, ByVal Text As String) As MessageBoxResult
            Return MessageBox.Show(Owner, Text, Caption, MessageBoxButton.OK, MessageBoxImage.Information)
        End Function
    End Class
End Namespace
