Namespace Alrevo.Logbook
    ''' <summary>
    ''' The class holds a place location "dive site".
    ''' The class implements the IComparable interface.
    ''' </summary>
    Public Class Location
        Implements IComparable
        Implements IEquatable(Of Location)

        ' Attributes
        Protected m_ID As Integer
        Protected m_LocationName As String
        Protected m_Linked As Boolean

        Public Property ID() As Integer
            Get
                Return m_ID
            End Get
            Set(Value As Integer)
                m_ID = Value
            End Set
        End Property
        Public Property LocationName() As String
            Get
                Return m_LocationName
            End Get
            Set(Value As String)
                m_LocationName = Value
            End Set
        End Property
        Public Property Linked() As Boolean
            Get
                Return m_Linked
            End Get
            Set(Value As Boolean)
                m_Linked = Value
            End Set
        End Property

        ''' <summary>
        ''' Constructor 1.
        ''' </summary>
        Public Sub New()
            ' -1 marks a location without an ID, which Equals treats as comparable by name.
            m_ID = -1
            m_LocationName = ""
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 2.
        ''' </summary>
        Public Sub New(ByVal pLocationName As String)
            m_ID = -1
            m_LocationName = pLocationName
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 3.
        ''' </summary>
        Public Sub New(ByVal pID As Integer, ByVal pLocationName As String, ByVal pLinked As Boolean)
            m_ID = pID
            m_LocationName = pLocationName
            m_Linked = pLinked
        End Sub


        ''' <summary>
        ''' Method returns the name of the diveplace.
        ''' </summary>
        Public Overloads Overrides Function ToString() As String
            Return m_LocationName
        End Function

        ''' <summary>
        ''' Implementation of the ICompare interface. Necessary to sort diveplaces.
        ''' </summary>
        ''' <param name="obj">Another diveplace object.</param>
        ''' <returns>
        ''' Returns -1 when this diveplace is less than the other diveplace.
        ''' Returns 0 when both diveplace objects are equal.
        ''' Returns 1 when this diveplace is greater than the other diveplace.
        ''' </returns>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim obj2 As Location

            If TypeOf obj Is Location Then
                obj2 = CType(obj, Location)
                ' Sorting is by name only. ID and Linked are ignored, so different locations with
                ' the same name sort as equal.
                CompareTo = m_LocationName.CompareTo(obj2.m_LocationName)
            Else
                Throw New ArgumentException("Object is not a Location")
            End If
        End Function

        ''' <summary>
        ''' other must not be Nothing, since its ID is read at once.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As Location) As Boolean Implements IEquatable(Of Location).Equals
            ' An ID of -1 means no ID yet. Two such locations are compared by name; otherwise only
            ' the IDs count, so a stored and an unstored location with the same name are not
            ' equal.
            If m_ID = -1 AndAlso other.ID = -1 Then
                If m_LocationName = other.LocationName Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' The type is not compared, so a Country and a City with the same ID are equal.
                If m_ID = other.ID Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                ' Object.Equals with Nothing returns False.
                Return MyBase.Equals(obj)
            End If

            If TypeOf obj Is Location Then
                Return Equals(DirectCast(obj, Location))
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            If m_ID = -1 Then
                Return If(m_LocationName, "").GetHashCode()
            End If
            Return m_ID.GetHashCode()
        End Function

        ''' <summary>
        ''' Location1 must not be Nothing. To test for Nothing, use Is Nothing instead of this
        ''' operator.
        ''' </summary>
        Public Shared Operator =(ByVal Location1 As Location, ByVal Location2 As Location) As Boolean
            Return Location1.Equals(Location2)
        End Operator

        Public Shared Operator <>(ByVal Location1 As Location, ByVal Location2 As Location) As Boolean
            Return Not Location1.Equals(Location2)
        End Operator

    End Class

    ''' <summary>
    ''' The class holds a country of a diveplace location "dive site".
    ''' </summary>
    Public Class Country
        Inherits Location

        ''' <summary>
        ''' Constructor 1.
        ''' </summary>
        Public Sub New()
            ' The base constructor has already set these same values.
            m_ID = -1
            m_LocationName = ""
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 2.
        ''' </summary>
        Public Sub New(ByVal pLocationName As String)
            m_ID = -1
            m_LocationName = pLocationName
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 3.
        ''' </summary>
        Public Sub New(ByVal pID As Integer, ByVal pLocationName As String, ByVal pLinked As Boolean)
            m_ID = pID
            m_LocationName = pLocationName
            m_Linked = pLinked
        End Sub
    End Class

    ''' <summary>
    ''' The class holds a city of a diveplace location "dive site".
    ''' </summary>
    Public Class City
        Inherits Location

        ''' <summary>
        ''' Constructor 1.
        ''' </summary>
        Public Sub New()
            ' The base constructor has already set these same values.
            m_ID = -1
            m_LocationName = ""
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 2.
        ''' </summary>
        Public Sub New(ByVal pLocationName As String)
            m_ID = -1
            m_LocationName = pLocationName
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 3.
        ''' </summary>
        Public Sub New(ByVal pID As Integer, ByVal pLocationName As String, ByVal pLinked As Boolean)
            m_ID = pID
            m_LocationName = pLocationName
            m_Linked = pLinked
        End Sub
    End Class

    ''' <summary>
    ''' The class holds a Place location "dive site".
    ''' </summary>
    Public Class Place
        Inherits Location

        ' Attributes
        Private m_Lat As String
        Private m_Lon As String
        Private _Tag As Object

        ''' <summary>
        ''' Constructor 1.
        ''' </summary>
        Public Sub New()
            ' The base constructor has already set these same values.
            m_ID = -1
            m_LocationName = ""
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 2.
        ''' </summary>
        Public Sub New(ByVal pLocationName As String)
            m_ID = -1
            m_LocationName = pLocationName
            m_Linked = False
        End Sub

        ''' <summary>
        ''' Constructor 3.
        ''' </summary>
        Public Sub New(ByVal pID As Integer, ByVal pLocationName As String, ByVal pLinked As Boolean)
            m_ID = pID
            m_LocationName = pLocationName
            m_Linked = pLinked
        End Sub

        ''' <summary>
        ''' Kept as text; no parsing or range check is done here.
        ''' </summary>
        Public Property Lat() As String
            Get
                Return m_Lat
            End Get
            Set(Value As String)
                m_Lat = Value
            End Set
        End Property

        Public Property Lon() As String
            Get
                Return m_Lon
            End Get
            Set(Value As String)
                m_Lon = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds any object for the caller; this class never reads it.
        ''' </summary>
        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(value As Object)
                _Tag = value
            End Set
        End Property

    End Class
End Namespace
