' A list view item that carries a checked flag, a list of string columns, an icon and a group
' name, and reports changes through PropertyChanged. Its displayed Content is kept pointing at the
' sub-item collection. The constructors hook the collection's change event so each add or remove
' reassigns Content, and replacing the collection through SubItems assigns Content directly. Text
' reads the first column.
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Alrevo.Controls
Public Class CheckedListViewItem
    Inherits ListViewItem
    Implements ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event CheckedChanged(sender As Object)
    Private m_IsChecked As Boolean
    ''' <summary>
    ''' The setter raises both events on every assignment, even when the value is unchanged:
    ''' PropertyChanged first, then CheckedChanged with only the sender.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return m_IsChecked
        End Get
        Set(value As Boolean)
            m_IsChecked = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsChecked"))
            RaiseEvent CheckedChanged(Me)
        End Set
    End Property

    Private m_SubItems As New ObjectModel.ObservableCollection(Of String)
    Public Property SubItems As ObjectModel.ObservableCollection(Of String)
        Get
            Return m_SubItems
        End Get
        Set(value As ObjectModel.ObservableCollection(Of String))
            m_SubItems = value
            Content = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("SubItems"))
        End Set
    End Property

    ''' <summary>
    ''' Example: SubItems ("Name", "Size") gives "Name", and an empty collection gives an empty
    ''' string. No change notification is raised for Text.
    ''' </summary>
    Public ReadOnly Property Text As String
        Get
            If m_SubItems.Count > 0 Then
                Return m_SubItems(0)
            Else
                Return ""
            End If
        End Get
    End Property

    Private m_Icon As ImageSource
    Public Property Icon As ImageSource
        Get
            Return m_Icon
        End Get
        Set(value As ImageSource)
            m_Icon = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Icon"))
        End Set
    End Property

    Public Property Group As String

    Public Sub New()
        AddHandler m_SubItems.CollectionChanged, AddressOf SubItemsChanged
    End Sub
    ''' <summary>
    ''' The handler is attached before the add, so adding FirstItem already sets Content to the
    ''' collection.
    ''' </summary>
    Public Sub New(FirstItem As String)
        AddHandler m_SubItems.CollectionChanged, AddressOf SubItemsChanged
        m_SubItems.Add(FirstItem)
    End Sub


    Private Sub SubItemsChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Content = m_SubItems
    End Sub
End Class
End Namespace
