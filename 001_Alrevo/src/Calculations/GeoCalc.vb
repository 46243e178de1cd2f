Imports GeoFramework
Imports GMap.NET

Namespace Alrevo.Calculations

Public Class GeoCalc

#Region "Distance"
    Public Shared Function CalculateDistance(Pos1 As Tools.Location.Position, Pos2 As Tools.Location.Position) As Double
        Return CalculateDistance(Pos1.Latitude, Pos1.Longitude, Pos2.Latitude, Pos2.Longitude)
    End Function

    ''' <summary>
    ''' Haversine distance on a sphere of radius 6371 km, taking degrees and returning meters; e.g.
    ''' points one degree of latitude apart give c ≈ 0.017453 rad and d ≈ 111,195 m.
    ''' </summary>
    Public Shared Function CalculateDistance(Lat1 As Double, Lon1 As Double, Lat2 As Double, Lon2 As Double) As Double

        Const R As Decimal = 6371
        ' 6371km - this is the approximate radius of earth in kilometers

        Lat1 = Lat1 * (Math.PI / 180)
        Lon1 = Lon1 * (Math.PI / 180)

        Lat2 = Lat2 * (Math.PI / 180)
        Lon2 = Lon2 * (Math.PI / 180)

        Dim DeltaLat As Double = Lat2 - Lat1
        Dim DeltaLon As Double = Lon2 - Lon1

        ' aa is the haversine of the central angle; Atan2 of its root and the root of its
        ' complement recovers half that angle.
        Dim aa As Double = (Math.Sin(DeltaLat / 2) * Math.Sin(DeltaLat / 2)) + (Math.Cos(Lat1) * Math.Cos(Lat2) * Math.Sin(DeltaLon / 2) * Math.Sin(DeltaLon / 2))

        Dim c As Double = 2 * Math.Atan2(Math.Sqrt(aa), Math.Sqrt(1 - aa))
        Dim d As Double = R * c * 1000

        ' 1000 to convert to meters

        Return d

    End Function

    ''' <summary>
    ''' Unlike the degree-based overload, the GeoFramework overloads return a Distance object
    ''' produced by DistanceTo.
    ''' </summary>
    Public Shared Function CalculateDistance(Pos1 As GeoFramework.Position, Pos2 As GeoFramework.Position) As Distance
        Return Pos1.DistanceTo(Pos2)
    End Function

    Public Shared Function CalculateDistance(Pos1 As PointLatLng, Pos2 As PointLatLng) As Distance
        Dim P1 As New GeoFramework.Position(New GeoFramework.Latitude(Pos1.Lat), New GeoFramework.Longitude(Pos1.Lng))
        Dim P2 As New GeoFramework.Position(New GeoFramework.Latitude(Pos2.Lat), New GeoFramework.Longitude(Pos2.Lng))
        Return P1.DistanceTo(P2)
    End Function

    ''' <summary>
    ''' Sums the consecutive segments in list order without closing back to the first point; fewer
    ''' than two points give Distance.Empty.
    ''' </summary>
    Public Shared Function CalculateDistance(PosList As List(Of PointLatLng)) As Distance
        Dim Distance As New Distance
        Dim Start As Position
        Dim Neu As Position

        If PosList.Count >= 2 Then
            Start = New Position(New Latitude(PosList(0).Lat), New Longitude(PosList(0).Lng))

            For i = 1 To PosList.Count - 1
                Neu = New Position(New Latitude(PosList(i).Lat), New Longitude(PosList(i).Lng))
                Distance = Distance.Add(Start.DistanceTo(Neu))
                Start = Neu
            Next
            Return Distance
        Else
            Return Distance.Empty
        End If
    End Function

#End Region

#Region "Area"
    ''' <summary>
    ''' Exactly four points are turned into the GeographicRectangle that FromArray builds, and the
    ''' product of its width and height in meters is returned, not the enclosed polygon's own area;
    ''' any other count yields Area.Empty.
    ''' </summary>
    Public Shared Function CalculateArea(PosList As List(Of PointLatLng)) As Area
        Dim GeoPositions As New List(Of GeoFramework.Position)

        ' Only 4 Points allowed
        If PosList.Count = 4 Then
            ' Calculate Center Position
            For i = 0 To PosList.Count - 1
                GeoPositions.Add(New GeoFramework.Position(New GeoFramework.Latitude(PosList(i).Lat), New GeoFramework.Longitude(PosList(i).Lng)))
            Next
            Dim Rec As GeographicRectangle = GeographicRectangle.FromArray(GeoPositions.ToArray)
            Dim LArea As Double = Rec.Width.ToMeters.Value * Rec.Height.ToMeters.Value
            Return New Area(LArea, AreaUnit.SquareMeters)
        Else
            Return Area.Empty
        End If
    End Function
#End Region

#Region "ConvexHull"
    ''' <summary>
    ''' Graham scan: takes the point with the smallest latitude, sorts the rest by angle from it,
    ''' then walks them keeping only left turns, so the hull starts at the lowest point and runs
    ''' counterclockwise with longitude as x.
    ''' </summary>
    Public Shared Function ConvexHull(Points As List(Of PointLatLng)) As List(Of PointLatLng)
        ' find lowest point in list (with change of equal bottommost points)
        Dim lowestPoint As New PointLatLng

        For Each Point As PointLatLng In Points
            ' lowestPoint starts as the empty PointLatLng, so the first point replaces it; the
            ' strict comparison then keeps the first of several points sharing the lowest
            ' latitude.
            If lowestPoint = Nothing Then
                lowestPoint = Point
            Else
                If lowestPoint.Lat > Point.Lat Then
                    lowestPoint = Point
                End If
            End If
        Next

        ' create new list without lowest point in it
        Dim leftPoints As New List(Of PointLatLng)
        For Each Point As PointLatLng In Points
            ' Every copy of the lowest point is dropped, so its duplicates never reach the sort.
            If lowestPoint <> Point Then
                leftPoints.Add(Point)
            End If
        Next

        ' Sort point list by using mergesort algorithm
        ' reference: http://en.wikipedia.org/wiki/Merge_sort
        If leftPoints.Count <= 1 Then
            ' With at most one other point there is no turn to test; the lowest point goes back in
            ' front, and an empty input returns an empty list.
            If Points.Count > 0 Then leftPoints.Insert(0, lowestPoint)
            Return leftPoints
        End If

        leftPoints = MergeSort(lowestPoint, leftPoints)

        ' now start adding clock/counterclockwise sorted points in newly, result defined list
        Dim hull As New List(Of PointLatLng)
        hull.Add(lowestPoint)
        hull.Add(leftPoints(0))
        hull.Add(leftPoints(1))
        leftPoints.RemoveAt(0)
        leftPoints.RemoveAt(0)

        For Each Point As PointLatLng In leftPoints
            KeepLeft(hull, Point)
        Next

        Return hull
    End Function

    Private Shared Function Turn(p As PointLatLng, q As PointLatLng, r As PointLatLng) As Integer
        ' Sign of the cross product of p→q and p→r: 1 for a counterclockwise turn, -1 for
        ' clockwise, 0 when collinear.
        Return ((q.Lng - p.Lng) * (r.Lat - p.Lat) - (r.Lng - p.Lng) * (q.Lat - p.Lat)).CompareTo(0.0)
    End Function

    Private Shared Function GetAngle(p1 As PointLatLng, p2 As PointLatLng) As Double
        ' Because p0 has the lowest latitude, every angle measured from it lies between 0 and 180
        ' degrees, so ascending angle means counterclockwise order.
        Dim xDiff As Single = CSng(p2.Lng - p1.Lng)
        Return Math.Atan2(CSng(p2.Lat - p1.Lat), xDiff) * 180 / Math.PI
    End Function

    Private Shared Function MergeSort(p0 As PointLatLng, arrPoint As List(Of PointLatLng)) As List(Of PointLatLng)
        If arrPoint.Count <= 1 Then
            Return arrPoint
        End If

        Dim result As New List(Of PointLatLng)
        ' CInt rounds halves to even: 3 items split 2 and 1, 5 items split 2 and 3; middle is at
        ' least 1 since two or more items remain.
        Dim middle As Integer = CInt(arrPoint.Count / 2)
        Dim left As List(Of PointLatLng) = arrPoint.GetRange(0, middle)
        Dim right As List(Of PointLatLng) = arrPoint.GetRange(middle, arrPoint.Count - middle)

        left = MergeSort(p0, left)
        right = MergeSort(p0, right)

        Dim liLeft As Integer = 0
        Dim rightIndex As Integer = 0

        For i As Integer = 0 To left.Count + right.Count - 1
            If liLeft = left.Count Then
                result.Add(right(rightIndex))
                rightIndex += 1
            ElseIf rightIndex = right.Count Then
                result.Add(left(liLeft))
                liLeft += 1
            Else
                Dim ultAng As Double = GetAngle(p0, left(liLeft))
                Dim urtAng As Double = GetAngle(p0, right(rightIndex))

                ' On equal angles the right element is taken first.
                If ultAng < urtAng Then
                    result.Add(left(liLeft))
                    liLeft += 1
                Else
                    result.Add(right(rightIndex))
                    rightIndex += 1
                End If
            End If
        Next

        Return result
    End Function

    Private Shared Sub KeepLeft(hull As List(Of PointLatLng), r As PointLatLng)
        ' Pops the top point while it, the one below it and r fail to make a strict left turn, so
        ' collinear points are dropped as well as right turns.
        While hull.Count > 1 AndAlso Turn(hull(hull.Count - 2), hull(hull.Count - 1), r) <> 1
            hull.RemoveAt(hull.Count - 1)
        End While

        ' Skips r when it equals the point now on top.
        If hull.Count = 0 OrElse hull(hull.Count - 1) <> r Then
            hull.Add(r)
        End If
    End Sub
#End Region

End Class
End Namespace
