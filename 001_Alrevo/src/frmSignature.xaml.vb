Namespace Alrevo
''' <summary>
''' Lets the diver sign a dive; the signature strings are read back after ShowDialog returns True.
''' </summary>
Public Class frmSignature

    ''' <summary>
    ''' Passes straight through to the signature control, so a value set before the dialog opens
    ''' prefills the signature, and a read returns whatever the control holds at that moment.
    ''' </summary>
    Public Property SignatureString As String
        Get
            Return sigSignature.SignatureString
        End Get
        Set(value As String)
            sigSignature.SignatureString = value
        End Set
    End Property

    Public Property SignatureStringHighRes As String
        Get
            Return sigSignature.SignatureStringHighRes
        End Get
        Set(value As String)
            sigSignature.SignatureStringHighRes = value
        End Set
    End Property

    ''' <summary>
    ''' Captions are loaded by text number from the language library, so every label follows the
    ''' current interface language.
    ''' </summary>
    Private Sub frmSignature_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With Common.lngDLL
            Title = .LoadText(1012)
            sigSignature.SignHereText = .LoadText(18276)
            btnClear.Content = .LoadText(16033)
            btnUndo.Content = .LoadText(18233)
            btnRedo.Content = .LoadText(18234)
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)
        End With
        sigSignature.SignatureColor = Colors.Black
        SetShowSignHere()
    End Sub

    Private Sub SetShowSignHere()
        ' The sign-here prompt shows only while both the normal and high-resolution strings are
        ' empty.
        sigSignature.ShowSignHere = (SignatureString = "" AndAlso SignatureStringHighRes = "")
        sigSignature.Refresh()
    End Sub

    ''' <summary>
    ''' Rechecked after each click on the control, so the prompt hides once the signature is no
    ''' longer empty.
    ''' </summary>
    Private Sub sigSignature_Click(sender As Object, e As RoutedEventArgs) Handles sigSignature.Click
        SetShowSignHere()
    End Sub

    ''' <summary>
    ''' Clear, undo and redo can all change the strings, so each one rechecks the prompt afterwards.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        sigSignature.ClearSignature()
        SetShowSignHere()
    End Sub

    Private Sub btnUndo_Click(sender As Object, e As RoutedEventArgs) Handles btnUndo.Click
        sigSignature.Undo()
        SetShowSignHere()
    End Sub

    Private Sub btnRedo_Click(sender As Object, e As RoutedEventArgs) Handles btnRedo.Click
        sigSignature.Redo()
        SetShowSignHere()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Setting DialogResult closes the window and makes ShowDialog return True.
        DialogResult = True
    End Sub
End Class
End Namespace
