Namespace Alrevo.Logbook
''' <summary>
''' Equality uses only ID and ordering only FirstName. LastName and Linked take part in neither.
''' </summary>
Public Class Buddy
    Implements IComparable
    Implements IEquatable(Of Buddy)

    Public Property ID As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property
    Public Property FirstName As String
        Get
            Return m_FirstName
        End Get
        Set(ByVal value As String)
            m_FirstName = value
        End Set
    End Property
    Public Property LastName As String
        Get
            Return m_LastName
        End Get
        Set(ByVal value As String)
            m_LastName = value
        End Set
    End Property
    Public Property Linked As Boolean
        Get
            Return m_Linked
        End Get
        Set(ByVal value As Boolean)
            m_Linked = value
        End Set
    End Property
    Public Property Photo As System.Windows.Media.Imaging.BitmapImage

    ''' <summary>
    ''' Stays -1 until an ID is given, so buddies built without one are all equal to each other.
    ''' </summary>
    Private m_ID As Integer = -1
    Private m_FirstName As String = ""
    Private m_LastName As String = ""
    Private m_Linked As Boolean = False

    Public Sub New()
    End Sub

    ''' <param name="BuddyName">Name this Buddy should be initialised with</param>
    Public Sub New(ByVal BuddyName As String)
        Me.m_FirstName = BuddyName
    End Sub

    ''' <param name="pID">ID this Buddy should be initialised with</param>
    ''' <param name="BuddyName">Name this Buddy should be initialised with</param>
    Public Sub New(ByVal pID As Integer, ByVal BuddyName As String)
        Me.m_ID = pID
        Me.m_FirstName = BuddyName
    End Sub
    ''' <param name="pID">ID this Buddy should be initialised with</param>
    ''' <param name="BuddyName">Name this Buddy should be initialised with</param>
    ''' <param name="pLinked">Linked boolean this buddy should be initialised with</param>
    Public Sub New(ByVal pID As Integer, ByVal BuddyName As String, ByVal pLinked As Boolean)
        Me.m_ID = pID
        Me.m_FirstName = BuddyName
        Me.m_Linked = pLinked
    End Sub
    ''' <param name="pID">ID this Buddy should be initialised with</param>
    ''' <param name="pFirstName">First name this Buddy should be initialised with</param>
    ''' <param name="pLastName">Last name this Buddy should be initialised with</param>
    ''' <param name="pLinked">Linked boolean this buddy should be initialised with</param>
    Public Sub New(ByVal pID As Integer, ByVal pFirstName As String, ByVal pLastName As String, ByVal pLinked As Boolean)
        Me.m_ID = pID
        Me.m_FirstName = pFirstName
        Me.m_LastName = pLastName
        Me.m_Linked = pLinked
    End Sub

    ''' <summary>
    ''' Compare two instances of Buddy, so that they can be sorted
    ''' </summary>
    ''' <param name="obj">Buddy to check against</param>
    ''' <returns>Value bigger than 0 if the first item is larger, 0 if the two are the same, and less than 0 if the second it larger.</returns>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj Is Buddy Then
            Dim Buddy2 As Buddy = CType(obj, Buddy)
            ' Sorts on FirstName alone with the culture-sensitive String.CompareTo, so "Ann Lee"
            ' and "Ann Smith" compare as 0. FirstName must not be Nothing here.
            Return Me.m_FirstName.CompareTo(Buddy2.m_FirstName)
        Else
            Throw New ArgumentException("Object is not a Buddy")
        End If
    End Function

    ''' <summary>
    ''' Check if a Buddy is the same as the current instance.
    ''' </summary>
    ''' <param name="other">Buddy to be compared with the current instance for equality</param>
    ''' <returns>If the Buddy is equal or not</returns>
    Public Overloads Function Equals(ByVal other As Buddy) As Boolean Implements IEquatable(Of Buddy).Equals
        If other Is Nothing Then Return False
        If Me.m_ID = other.ID Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Check if a Buddy is the same as the current instance.
    ''' </summary>
    ''' <param name="obj">Buddy to be compared with the current instance for equality</param>
    ''' <returns>If the Buddy is equal or not</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Base Object.Equals compares references, so Nothing returns False here.
        If obj Is Nothing Then Return MyBase.Equals(obj)
        If (TypeOf obj Is Buddy) Then
            ' DirectCast is enough after the TypeOf check, and it routes to the typed overload
            ' above.
            Return Equals(DirectCast(obj, Buddy))
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Check if two Buddys are equal or not
    ''' </summary>
    ''' <param name="Buddy1">First Buddy to compare</param>
    ''' <param name="Buddy2">Second Buddy to compare</param>
    ''' <returns>If the Buddy is equal or not</returns>
    Public Shared Operator =(ByVal Buddy1 As Buddy, ByVal Buddy2 As Buddy) As Boolean
        If Buddy1 Is Nothing Then Return Buddy2 Is Nothing
        Return Buddy1.Equals(Buddy2)
    End Operator
    ''' <summary>
    ''' Check if two Buddys are equal or not
    ''' </summary>
    ''' <param name="Buddy1">First Buddy to compare</param>
    ''' <param name="Buddy2">Second Buddy to compare</param>
    ''' <returns>If the Buddy is equal or not</returns>
    Public Shared Operator <>(ByVal Buddy1 As Buddy, ByVal Buddy2 As Buddy) As Boolean
        Return Not (Buddy1 = Buddy2)
    End Operator

    ''' <summary>
    ''' Get a readable string of the current Buddy
    ''' </summary>
    ''' <returns>Readable Buddy string</returns>
    Public Overrides Function ToString() As String
        ' The fields are passed straight through, so FirstName and LastName must not be set to
        ' Nothing, or reading Length fails.
        Return BuddyToString(Me.m_FirstName, Me.m_LastName)
    End Function

    ''' <summary>
    ''' Create a readable string from a firstname and lastname
    ''' </summary>
    Public Shared Function BuddyToString(ByVal pFirstname As String, ByVal pLastname As String) As String
        ' ("Ann", "Lee") gives "Ann Lee", ("Ann", "") gives "Ann", ("", "Lee") gives "Lee", and
        ' both empty gives "". Both arguments must be non-Nothing, since Length is read on each.
        ' And evaluates both sides even when the first is False.
        If pFirstname.Length > 0 And pLastname.Length > 0 Then
            Return pFirstname & " " & pLastname
        ElseIf pFirstname.Length > 0 And pLastname.Length = 0 Then
            Return pFirstname
        ElseIf pFirstname.Length = 0 And pLastname.Length > 0 Then
            Return pLastname
        Else
            Return ""
        End If
    End Function

End Class
End Namespace
