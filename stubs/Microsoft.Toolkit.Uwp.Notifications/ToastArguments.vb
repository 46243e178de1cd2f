' Stand-in for Microsoft.Toolkit.Uwp.Notifications: the arguments of a toast, written as
' "key=value;key" with ';', '=' and '%' escaped as %3B, %3D and %25.

Public Class ToastArguments
    Private ReadOnly m_Values As New Dictionary(Of String, String)

    Public Shared Function Parse(ToParse As String) As ToastArguments
        Dim Args As New ToastArguments
        For Each Pair As String In ToParse.Split(";"c)
            If Pair = "" Then Continue For
            Dim Index As Integer = Pair.IndexOf("="c)
            If Index < 0 Then
                Args.m_Values(Uri.UnescapeDataString(Pair)) = Nothing
            Else
                Args.m_Values(Uri.UnescapeDataString(Pair.Substring(0, Index))) = Uri.UnescapeDataString(Pair.Substring(Index + 1))
            End If
        Next
        Return Args
    End Function

    Public Function Contains(Key As String) As Boolean
        Return m_Values.ContainsKey(Key)
    End Function

    ''' <summary>The value of Key as a whole number; throws if Key is missing or not a number.</summary>
    Public Function GetInt(Key As String) As Integer
        If Not m_Values.ContainsKey(Key) Then Throw New KeyNotFoundException(Key)
        Return Integer.Parse(m_Values(Key))
    End Function
End Class
