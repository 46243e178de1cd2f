' A dialog with two choices, Convert or Remove, each stored in Result by its button, plus Cancel,
' which leaves Result as it was. Captions are loaded from Common.lngDLL when the window opens.
' Each button closes the window. When the window is modal, ShowDialog returns True for either
' choice and False for Cancel.
Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Partial Public Class frmDetailsDelete
    Enum eResult
        Convert = 0
        Remove = 1
        NotModify = 2
    End Enum
    ''' <summary>
    ''' Starts as Convert, the enum's zero value, so after Cancel a caller reading Result sees
    ''' Convert unless it checks DialogResult first.
    ''' </summary>
    Private m_Result As eResult

    Property Result As eResult
        Get
            Return m_Result
        End Get
        Set(value As eResult)
            m_Result = value
        End Set
    End Property

    Private Sub frmDetailsDelete_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With Common.lngDLL
            lblHeader.Text = .LoadText(18247)
            lblDesc.Text = .LoadText(18248)
            cmdConvert.Text = .LoadText(18249)
            cmdConvert.Description = .LoadText(18250)
            cmdRemove.Text = .LoadText(18251)
            cmdRemove.Description = .LoadText(18252)
            btnCancel.Content = .LoadText(7066)
        End With
    End Sub

   Private Sub cmdConvert_Click(sender As Object, e As RoutedEventArgs) Handles cmdConvert.Click
      m_Result = eResult.Convert
      ' DialogResult may only be set on a window shown modally; on a modeless one WPF throws, so
      ' Close is used instead.
      If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
         DialogResult = True
      Else
         Me.Close()
      End If
   End Sub

   Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemove.Click
      m_Result = eResult.Remove
      If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
         DialogResult = True
      Else
         Me.Close()
      End If
   End Sub

   Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
      If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
         DialogResult = False
      Else
         Me.Close()
      End If
   End Sub
End Class
End Namespace
