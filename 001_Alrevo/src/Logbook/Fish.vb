' Holds one fish species, with its ID, names and photo, and sorts, compares and prints it. Sorting
' goes by CommonName, but equality goes by ID alone, so two fish with different names and the same
' ID count as equal. GetFishString reads the shared LogDB table and builds a comma-separated list
' of the species linked to one dive.
Namespace Alrevo.Logbook
Public Class Fish
    Implements IComparable
    Implements IEquatable(Of Fish)

    ''' <summary>
    ''' -1 marks a fish that has no ID yet. Two such fish are equal under Equals, since only the IDs
    ''' are compared.
    ''' </summary>
    Public Property ID As Integer = -1
    Public Property CommonName As String = ""
    Public Property CommonCat As String = ""
    Public Property ScientificName As String = ""
    Public Property Photo As System.Windows.Media.Imaging.BitmapImage

    Public Sub New()
    End Sub

    ''' <param name="pCommonName">Common name this Fish should be initialised with</param>
    Public Sub New(ByVal pCommonName As String)
        CommonName = pCommonName
    End Sub

    ''' <param name="pID">ID this Fish should be initialised with</param>
    ''' <param name="pCommonName">Common name this Fish should be initialised with</param>
    Public Sub New(ByVal pID As Integer, ByVal pCommonName As String)
        ID = pID
        CommonName = pCommonName
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf obj Is Fish Then
            Dim Fish2 As Fish = CType(obj, Fish)
            ' Compares the common names as culture-sensitive strings. If this instance's
            ' CommonName is Nothing, this call throws.
            Return Me.CommonName.CompareTo(Fish2.CommonName)
        Else
            Throw New ArgumentException("Object is not a Fish")
        End If
    End Function

    Public Overloads Function Equals(ByVal other As Fish) As Boolean Implements IEquatable(Of Fish).Equals
        If other IsNot Nothing AndAlso Me.ID = other.ID Then Return True Else Return False
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' For Nothing this falls through to Object.Equals, which returns False.
        If obj Is Nothing Then Return MyBase.Equals(obj)
        If (TypeOf obj Is Fish) Then
            Return Equals(DirectCast(obj, Fish))
        Else
            Return False
        End If
    End Function
    Public Shared Operator =(ByVal Fish1 As Fish, ByVal Fish2 As Fish) As Boolean
        ' Two Nothing operands are equal, and a Nothing left side against an instance is not. The
        ' right side may be Nothing, because Equals checks for it.
        Return If(Fish1 Is Nothing, Fish2 Is Nothing, Fish1.Equals(Fish2))
    End Operator
    Public Shared Operator <>(ByVal Fish1 As Fish, ByVal Fish2 As Fish) As Boolean
        Return Not If(Fish1 Is Nothing, Fish2 Is Nothing, Fish1.Equals(Fish2))
    End Operator

    Public Overrides Function ToString() As String
        Return Me.CommonName
    End Function

    ''' <summary>
    ''' Get a readable string with all fish for a certain dive
    ''' </summary>
    ''' <param name="DiveID">The ID for the dive that fish can be connected to.</param>
    Public Shared Function GetFishString(ByVal DiveID As Integer) As String
        Dim ReturnString As String = ""
        Dim SQL As String = String.Format("SELECT Fish.CommonName FROM Fish INNER JOIN FishRel ON Fish.ID = FishRel.FishID WHERE FishRel.LogID={0} ORDER BY Fish.CommonName", DiveID)
        ' LoadData fills LogDB.DBTable, and the loop below reads it; the query already returns the
        ' rows sorted by name.
        LogDB.LoadData(SQL, "Fish")
        For Each Row As DataRow In LogDB.DBTable.Rows
            ReturnString = ReturnString & Converter.Format.ToNormalString(Row("CommonName")) & ", "
        Next
        ' Removes the trailing run of commas and spaces, which drops the last separator. For
        ' example, "Cod, Eel, " becomes "Cod, Eel", and a dive with no fish gives "".
        Return ReturnString.TrimEnd(", ".ToCharArray)
    End Function
End Class
End Namespace
