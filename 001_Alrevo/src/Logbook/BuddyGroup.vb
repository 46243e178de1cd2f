Namespace Alrevo.Logbook
''' <summary>
''' Holds an ordered list of buddies that it parses from and renders back to a separator-joined
''' string, and compares groups by their linked IDs when any buddy is linked, or else by their text.
''' </summary>
Public Class BuddyGroup
    Implements IComparable, IEquatable(Of BuddyGroup)

    ''' <summary>
    ''' Used both to split incoming name strings and to join the output of ToString, so names parsed
    ''' with it render back with the same separator.
    ''' </summary>
    Private m_Seperator As String
    Private m_Buddies As List(Of Buddy)

    Public Property Seperator() As String
        Get
            Return m_Seperator
        End Get
        Set(ByVal value As String)
            m_Seperator = value
        End Set
    End Property

    Public Property Buddies() As List(Of Buddy)
        Get
            Return m_Buddies
        End Get
        Set(ByVal value As List(Of Buddy))
            m_Buddies = value
        End Set
    End Property

    Public ReadOnly Property Linked() As Boolean
        Get
            ' True when at least one buddy in the list reports Linked, since only those add to the
            ' ID string.
            If ToIDString().Length > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub New()
        m_Buddies = New List(Of Buddy)
        m_Seperator = ", "
    End Sub

    Public Sub New(ByVal pBuddyNames As String)
        m_Buddies = New List(Of Buddy)
        m_Seperator = ", "

        AddBuddyString(pBuddyNames)
    End Sub

    Public Sub New(ByVal pBuddyNames As String, ByVal pBuddyIDs As String)
        m_Buddies = New List(Of Buddy)
        m_Seperator = ", "

        AddBuddyString(pBuddyNames, pBuddyIDs)
    End Sub

    Public Sub New(ByVal pBuddy As Buddy)
        m_Buddies = New List(Of Buddy)
        m_Seperator = ", "

        m_Buddies.Add(pBuddy)
    End Sub

    Public Sub New(ByVal pBuddies As List(Of Buddy))
        m_Buddies = New List(Of Buddy)
        m_Seperator = ", "

        m_Buddies.AddRange(pBuddies)
    End Sub

    Public Sub AddBuddyString(ByVal strBuddies As String)
        ' Each piece between separators becomes one unlinked Buddy. With the default ", ", "Ann,
        ' Bob" gives two buddies.
        Dim arrBuddies() As String = Split(strBuddies, m_Seperator)
        For r = 0 To UBound(arrBuddies)
            m_Buddies.Add(New Buddy(arrBuddies(r)))
        Next
    End Sub

    Public Sub AddBuddyString(ByVal strBuddies As String, ByVal strIDs As String)
        Dim arrBuddies() As String = Split(strBuddies, m_Seperator)
        ' IDs are split on a bare comma rather than on the separator, matching the format that
        ' ToIDString writes.
        Dim arrIDs() As String = Split(strIDs, ",")

        ' Equal counts pair names and IDs by position: "Ann, Bob" with "3,7" gives Ann as 3 and
        ' Bob as 7. Several names with one ID keep the whole unsplit name string as a single buddy
        ' with that ID. Any other count mismatch adds nothing.
        If arrBuddies.Length = arrIDs.Length Then
            For r = 0 To UBound(arrBuddies)
                m_Buddies.Add(New Buddy(CInt(arrIDs(r)), arrBuddies(r), True))
            Next
        ElseIf arrBuddies.Length > 1 AndAlso arrIDs.Length = 1 Then
            m_Buddies.Add(New Buddy(CInt(arrIDs(0)), strBuddies, True))
        End If
    End Sub

    Public Overrides Function ToString() As String
        Dim strBuddies As String = ""
        For Each bud In m_Buddies
            strBuddies &= bud.ToString & m_Seperator
        Next

        ' Strips the separator appended after the last name. An empty list gives an empty string.
        If strBuddies.EndsWith(m_Seperator) Then
            strBuddies = Left(strBuddies, Len(strBuddies) - Len(m_Seperator))
        End If

        Return strBuddies
    End Function

    Public Function ToIDString() As String
        Dim strIDs As String = ""
        For Each bud In m_Buddies
            ' Unlinked buddies are skipped, so the result can hold fewer entries than the group
            ' has buddies.
            If bud.Linked Then
                strIDs &= bud.ID.ToString & ","
            End If
        Next

        If strIDs.EndsWith(",") Then
            strIDs = Left(strIDs, Len(strIDs) - 1)
        End If
        Return strIDs
    End Function

    Public Shared Function BuddyGroupToString(Group() As String) As String
        Dim Out As String = ""

        For i = 0 To Group.Length - 1
            Out &= Group(i) & ", "
        Next

        ' Uses a fixed ", " rather than any instance separator. Commas are trimmed from both ends,
        ' so a comma at the start of the first item or the end of the last item is removed as
        ' well.
        Return Out.TrimEnd(" "c).Trim(","c)
    End Function

    Public Shared Function BuddyGroupToString(Group As List(Of Buddy)) As String
        Dim Out As String = ""

        For Each bud In Group
            Out &= bud.ToString & ", "
        Next

        Return Out.TrimEnd(" "c).Trim(","c)
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' A Nothing argument also fails this test and throws. Ordering is by the rendered name
        ' string.
        If TypeOf obj Is BuddyGroup Then
            Dim other As BuddyGroup = CType(obj, BuddyGroup)
            Return Me.ToString.CompareTo(other.ToString)
        Else
            Throw New ArgumentException("Object is not a BuddyGroup")
        End If
    End Function

    Public Overloads Function Equals(other As BuddyGroup) As Boolean Implements IEquatable(Of BuddyGroup).Equals
        If other Is Nothing Then
            Return False
        End If

        ' IDs keep list order, so groups with IDs "3,7" and "7,3" are not equal. A group with IDs
        ' never equals one without, because "3" differs from "".
        Dim ThisID As String = Me.ToIDString

        If ThisID = "" AndAlso other.ToIDString = "" Then
            'Basically two groups without buddyID (no buddy objects linked)
            'Compare them as strings
            If Me.ToString = other.ToString Then
                Return True
            Else
                Return False
            End If
        ElseIf ThisID = other.ToIDString Then
            'Detects theoretically different name-spellings pointing to the same buddy object
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            ' Always gives False here, because a live instance is never reference-equal to
            ' Nothing.
            Return MyBase.Equals(obj)
        End If

        If Not (TypeOf obj Is BuddyGroup) Then
            Return False
        Else
            Return Equals(DirectCast(obj, BuddyGroup))
        End If
    End Function

    Public Shared Operator =(ByVal BuddyGroup1 As BuddyGroup, ByVal BuddyGroup2 As BuddyGroup) As Boolean
        ' Object.Equals returns True for two Nothing values and False when only one side is
        ' Nothing. Otherwise it reaches the overridden Equals above.
        Return Object.Equals(BuddyGroup1, BuddyGroup2)
    End Operator

    Public Shared Operator <>(ByVal BuddyGroup1 As BuddyGroup, ByVal BuddyGroup2 As BuddyGroup) As Boolean
        Return Not (Object.Equals(BuddyGroup1, BuddyGroup2))
    End Operator
End Class
End Namespace
