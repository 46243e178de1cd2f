' Represents a named trip identified by an integer ID. Ordering, equality and hashing all use the
' ID alone, so two trips with the same ID are treated as one whatever their names. ToString
' returns the name for display.
Namespace Alrevo.Logbook
Public Class Trip
    Implements IComparable, IEquatable(Of Trip)

#Region " Declarations "
    Private m_ID As Integer
    Private m_TripName As String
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

    Public Property TripName As String
        Get
            Return m_TripName
        End Get
        Set(value As String)
            m_TripName = value
        End Set
    End Property
#End Region

#Region " Constructors "
    Sub New()
        ' -1 marks a trip that has no ID yet.
        m_ID = -1
        m_TripName = ""
    End Sub

    Sub New(pID As Integer, pTripName As String)
        m_ID = pID
        m_TripName = pTripName
    End Sub
#End Region

#Region " Methods "
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf (obj) Is Trip Then
            Dim Temp As Trip = CType(obj, Trip)
            ' Sorts by ID, so trips keep their ID order rather than an alphabetical one.
            Return m_ID.CompareTo(Temp.m_ID)
        Else
            Throw New ArgumentException("Object is not a Trip")
        End If
    End Function

    Public Overloads Function Equals(other As Trip) As Boolean Implements IEquatable(Of Trip).Equals
        ' Nothing is never equal; names are ignored, so (3,"A") equals (3,"B").
        If other Is Nothing Then Return False
        If Me.m_ID = other.ID Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return MyBase.Equals(obj)

        If TypeOf (obj) Is Trip Then
            Return Equals(CType(obj, Trip))
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from the ID, matching Equals, so equal trips always share a hash.
        Return m_ID.GetHashCode()
    End Function

    Public Shared Operator =(Trip1 As Trip, Trip2 As Trip) As Boolean
        ' Handling Nothing first lets Nothing = Nothing be True without calling Equals on a null
        ' reference.
        If Trip1 Is Nothing Then Return Trip2 Is Nothing
        Return Trip1.Equals(Trip2)
    End Operator

    Public Shared Operator <>(Trip1 As Trip, Trip2 As Trip) As Boolean
        If Trip1 Is Nothing Then Return Trip2 IsNot Nothing
        Return Not Trip1.Equals(Trip2)
    End Operator

    Public Overrides Function ToString() As String
        Return m_TripName
    End Function
#End Region
End Class
End Namespace
