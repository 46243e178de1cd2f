' Holds a shop record made of an ID, a name and a type. Identity rests on the ID alone: CompareTo,
' both Equals overloads and the = and <> operators compare only m_ID. Two shops with the same ID
' but different names therefore count as equal and sort together. ToString gives the name, and its
' overload can append the type in parentheses.
Imports Alrevo.Logbook
Namespace Alrevo.Logbook
''' <summary> Class for a Shop </summary>
Public Class Shop
    Implements IComparable, IEquatable(Of Shop)

    ' Define local variables
    Private m_ID As Integer
    Private m_ShopName As String
    Private m_ShopType As String

    ' Public functions
    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property

    Public Property ShopName() As String
        Get
            Return m_ShopName
        End Get
        Set(ByVal value As String)
            m_ShopName = value
        End Set
    End Property

    Public Property ShopType() As String
        Get
            Return m_ShopType
        End Get
        Set(ByVal value As String)
            m_ShopType = value
        End Set
    End Property

    ''' <summary> Create "Empty" Shop </summary>
    Public Sub New()
        MyBase.New()
        ' An empty shop gets ID -1 and empty strings instead of Nothing, so ToString returns an
        ' empty string.
        m_ID = -1
        m_ShopName = ""
        m_ShopType = ""
    End Sub

    ''' <summary> Create a Shop </summary>
    Public Sub New(ByVal pID As Integer, ByVal pShopName As String)
        MyBase.New()
        m_ID = pID
        m_ShopName = pShopName
        m_ShopType = ""
    End Sub

    ''' <summary> Create a Shop </summary>
    Public Sub New(ByVal pID As Integer, ByVal pShopName As String, ByVal pShopType As String)
        MyBase.New()
        m_ID = pID
        m_ShopName = pShopName
        m_ShopType = pShopType
    End Sub

    ''' <summary>
    ''' Orders shops by ID ascending; an argument that is not a Shop, Nothing included, throws
    ''' ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj Is Shop Then
            Dim temp As Shop = CType(obj, Shop)
            Return Me.m_ID.CompareTo(temp.m_ID)
        Else
            Throw New ArgumentException("Object is not a Shop")
        End If
    End Function

    Public Overloads Function Equals(ByVal other As Shop) As Boolean Implements IEquatable(Of Shop).Equals
        ' Nothing is never equal, and this check keeps other.ID from being read through a null
        ' reference.
        If other Is Nothing Then Return False
        If Me.m_ID = other.ID Then
            Equals = True
        Else
            Equals = False
        End If
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' For Nothing this falls to Object.Equals, which is False for this instance; a non-Shop
        ' object skips the If below and the function returns its default, False.
        If obj Is Nothing Then
            Return MyBase.Equals(obj)
        End If
        If TypeOf obj Is Shop Then
            Return Me.Equals(CType(obj, Shop))
        End If
    End Function

    Public Shared Operator =(ByVal Shop1 As Shop, ByVal Shop2 As Shop) As Boolean
        ' Two Nothing operands are equal and Nothing against a shop is not; otherwise equality is
        ' by ID through Equals.
        If Shop1 Is Nothing Then Return Shop2 Is Nothing
        Return Shop1.Equals(Shop2)
    End Operator

    Public Shared Operator <>(ByVal Shop1 As Shop, ByVal Shop2 As Shop) As Boolean
        If Shop1 Is Nothing Then Return Shop2 IsNot Nothing
        Return Not Shop1.Equals(Shop2)
    End Operator

    Public Overrides Function ToString() As String
        Return ToString(False)
    End Function

    ''' <summary>
    ''' With WithType True, a shop named Reef of type Club gives "Reef (Club)"; an empty type still
    ''' prints the parentheses, as "Reef ()".
    ''' </summary>
    Public Overloads Function ToString(ByVal WithType As Boolean) As String
        If WithType Then
            Return String.Format("{0} ({1})", m_ShopName, m_ShopType)
        Else
            Return m_ShopName
        End If
    End Function

End Class
End Namespace
