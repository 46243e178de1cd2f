Imports System.ComponentModel
Imports System.Windows.Media

Namespace Alrevo.Controls
''' <summary>
''' A list entry with a tick box around one item; CheckedChanged tells the list of each tick.
''' </summary>
Public Class CheckedListItem(Of T)
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event CheckedChanged(sender As Object)

    Public Property Item As T

    Private m_IsChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return m_IsChecked
        End Get
        Set(value As Boolean)
            m_IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
            RaiseEvent CheckedChanged(Me)
        End Set
    End Property

    Public Sub New(value As T)
        Item = value
    End Sub
End Class

''' <summary>
''' A list entry of an icon and a text, with its value in Tag.
''' </summary>
Public Class CheckedListItem
    Public Property Text1 As String
    Public Property Tag As Object
    Public Property Icon As ImageSource
End Class
End Namespace
