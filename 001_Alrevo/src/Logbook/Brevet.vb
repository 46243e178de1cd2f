' Holds a named Brevet record with an integer ID and two optional scanned images, each kept
' alongside its file path. Sorting compares names. Equality compares IDs, except when both sides
' have the unset ID of -1, where names are compared instead. ToString returns the name, so UI
' lists show it directly.
Imports System.Windows.Media.Imaging

Namespace Alrevo.Logbook
Public Class Brevet
    Implements IComparable, IEquatable(Of Brevet)

#Region " Declarations "
    ''' <summary>
    ''' -1 is what the constructors assign when no ID is given, and Equals treats it as the marker
    ''' for falling back to name comparison.
    ''' </summary>
    Private m_ID As Integer
    Private m_Brevet As String
#End Region

#Region " Properties "
    Public Property ID As Integer
        Get
            Return m_ID
        End Get
        Set(value As Integer)
            m_ID = value
        End Set
    End Property

    Public Property BrevetName As String
        Get
            Return m_Brevet
        End Get
        Set(value As String)
            m_Brevet = value
        End Set
    End Property

    Public Property Scan1 As BitmapImage
    Public Property Scan1Path As String
    Public Property Scan2 As BitmapImage
    Public Property Scan2Path As String
#End Region

#Region " Constructors "
    Sub New()
        m_ID = -1
        m_Brevet = ""
    End Sub

    Sub New(pBrevet As String)
        m_ID = -1
        m_Brevet = pBrevet
    End Sub

    Sub New(pID As Integer, pBrevet As String)
        m_ID = pID
        m_Brevet = pBrevet
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Orders alphabetically by name using String.CompareTo, not by ID. Any argument that is not a
    ''' Brevet throws, Nothing included.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf (obj) Is Brevet Then
            Dim Temp As Brevet = CType(obj, Brevet)
            Return m_Brevet.CompareTo(Temp.m_Brevet)
        Else
            Throw New ArgumentException("Object is not a Brevet")
        End If
    End Function

    ''' <summary>
    ''' Worked cases: (-1,"A") vs (-1,"A") is True by name; (5,"A") vs (-1,"A") is False because 5 ≠
    ''' -1; (5,"A") vs (5,"B") is True because the names are ignored once an ID is set.
    ''' </summary>
    Public Overloads Function Equals(other As Brevet) As Boolean Implements IEquatable(Of Brevet).Equals
        If Me.m_ID = -1 AndAlso other.ID = -1 Then
            If Me.m_Brevet = other.m_Brevet Then
                Return True
            Else
                Return False
            End If
        ElseIf Me.m_ID = other.ID Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return MyBase.Equals(obj)

        If TypeOf (obj) Is Brevet Then
            Return Equals(CType(obj, Brevet))
        End If
    End Function

    Public Shared Operator =(Brevet1 As Brevet, Brevet2 As Brevet) As Boolean
        ' Checking for Nothing first keeps Equals from being called on a null reference; two
        ' Nothings compare equal.
        If Brevet1 Is Nothing OrElse Brevet2 Is Nothing Then Return Brevet1 Is Brevet2
        Return Brevet1.Equals(Brevet2)
    End Operator

    Public Shared Operator <>(Brevet1 As Brevet, Brevet2 As Brevet) As Boolean
        If Brevet1 Is Nothing OrElse Brevet2 Is Nothing Then Return Brevet1 IsNot Brevet2
        Return Not Brevet1.Equals(Brevet2)
    End Operator

    Public Overrides Function ToString() As String
        Return m_Brevet
    End Function
#End Region

End Class
End Namespace
