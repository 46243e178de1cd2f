' Stand-in for GMap.NET's PointLatLng (the library is not served): a latitude/longitude pair.
Namespace GMap.NET
    Public Structure PointLatLng
        Public Property Lat As Double
        Public Property Lng As Double

        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat
            Me.Lng = lng
        End Sub

        Public Shared Operator =(a As PointLatLng, b As PointLatLng) As Boolean
            Return a.Lat = b.Lat AndAlso a.Lng = b.Lng
        End Operator

        Public Shared Operator <>(a As PointLatLng, b As PointLatLng) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is PointLatLng AndAlso Me = DirectCast(obj, PointLatLng)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Lat.GetHashCode() Xor Lng.GetHashCode()
        End Function
    End Structure
End Namespace
