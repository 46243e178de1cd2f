' Describes a dive type by ID, display name and sort position. Ordering and equality use different
' keys: CompareTo sorts by SortOrder, while Equals and the = and <> operators compare only ID. Two
' types with the same SortOrder but different IDs therefore compare as 0 yet are not equal.
' GetDiveTypeString turns a comma-separated ID list into a comma-separated list of names using a
' lookup dictionary.
Namespace Alrevo.Logbook
    Public Class DiveType
        Implements IComparable
        Implements IEquatable(Of DiveType)

        Public Property ID As Integer
        Public Property DiveTypeName As String
        Public Property SortOrder As Integer

        ''' <summary>
        ''' Defaults give ID 0, SortOrder 0 and an empty name, so ToString on a fresh instance
        ''' returns an empty string rather than Nothing.
        ''' </summary>
        Public Sub New()
            ID = 0
            DiveTypeName = ""
            SortOrder = 0
        End Sub

        Public Sub New(pID As Integer, pDiveTypeName As String, pSortOrder As Integer)
            ID = pID
            DiveTypeName = pDiveTypeName
            SortOrder = pSortOrder
        End Sub

        ''' <summary>
        ''' Any argument that is not a DiveType, including Nothing, throws ArgumentException instead
        ''' of sorting first.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If (TypeOf obj Is DiveType) Then
                Dim other As DiveType = DirectCast(obj, DiveType)

                Return Me.SortOrder.CompareTo(other.SortOrder)
            Else
                Throw New ArgumentException("Object is not a DiveType")
            End If
        End Function

        Public Overloads Function Equals(other As DiveType) As Boolean Implements IEquatable(Of DiveType).Equals
            If other Is Nothing Then Return False
            If (Me.ID = other.ID) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' For Nothing this defers to Object.Equals, which returns False because Me cannot be
            ' Nothing.
            If obj Is Nothing Then Return MyBase.Equals(obj)
            If TypeOf obj Is DiveType Then Return Equals(DirectCast(obj, DiveType))
            Return False
        End Function

        Public Shared Operator =(DiveType1 As DiveType, DiveType2 As DiveType) As Boolean
            ' Handles a Nothing left operand here, because calling Equals on it would throw; a
            ' Nothing right operand reaches Equals and gives False.
            If DiveType1 Is Nothing Then Return DiveType2 Is Nothing
            Return DiveType1.Equals(DiveType2)
        End Operator

        Public Shared Operator <>(DiveType1 As DiveType, DiveType2 As DiveType) As Boolean
            If DiveType1 Is Nothing Then Return DiveType2 IsNot Nothing
            Return Not DiveType1.Equals(DiveType2)
        End Operator

        Public Overrides Function ToString() As String
            Return DiveTypeName
        End Function

        Public Shared Function GetDiveTypeString(DiveTypeDict As Dictionary(Of Integer, DiveType), DiveTypeIDs As String) As String
            ' Non-numeric tokens and unknown IDs are skipped, and names keep the input order,
            ' including duplicates. For example, "2,abc,5" with only 2 mapped to Reef yields
            ' "Reef". An empty input yields "", and a Nothing input throws on Split.
            Dim DiveTypeIDArray() As String = DiveTypeIDs.Split(","c)
            Dim resultString As String = ""

            For Each DiveTypeID As String In DiveTypeIDArray
                If IsNumeric(DiveTypeID) AndAlso DiveTypeDict.ContainsKey(CInt(DiveTypeID)) Then
                    resultString &= DiveTypeDict(CInt(DiveTypeID)).ToString & ","
                End If
            Next
            resultString = resultString.TrimEnd(","c)

            Return resultString
        End Function
    End Class

End Namespace
