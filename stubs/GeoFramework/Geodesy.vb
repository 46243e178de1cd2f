' Stand-in for the GeoFramework library (not served): the members the program calls, computing
' distances on the WGS84 ellipsoid (Vincenty's inverse formula) and rectangle sizes from them.
Namespace GeoFramework

    ''' <summary>
    ''' This stub has only meters and kilometers, which is why ToMeters and Add test for kilometers
    ''' alone; GeoFramework's DistanceUnit also has units such as feet and statute miles.
    ''' </summary>
    Public Enum DistanceUnit
        Meters
        Kilometers
    End Enum

    Public Enum AreaUnit
        SquareMeters
        SquareKilometers
    End Enum

    Public Enum LatitudeHemisphere
        None
        North
        South
    End Enum

    ''' <summary>An angle in decimal degrees and the parts of it that a latitude or longitude shows.</summary>
    Public MustInherit Class Angle
        Public ReadOnly DecimalDegrees As Double
        Private ReadOnly m_Limit As Double

        Protected Sub New(decimalDegrees As Double, limit As Double)
            Me.DecimalDegrees = decimalDegrees
            m_Limit = limit
        End Sub

        ''' <summary>Whole degrees, with the sign of the angle.</summary>
        Public ReadOnly Property Hours As Integer
            Get
                Return CInt(Math.Truncate(DecimalDegrees))
            End Get
        End Property

        Public ReadOnly Property DecimalMinutes As Double
            Get
                Return (DecimalDegrees - Hours) * 60
            End Get
        End Property

        Public ReadOnly Property Minutes As Integer
            Get
                Return CInt(Math.Truncate(DecimalMinutes))
            End Get
        End Property

        Public ReadOnly Property Seconds As Double
            Get
                Return (DecimalMinutes - Minutes) * 60
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return DecimalDegrees = 0
            End Get
        End Property

        Public ReadOnly Property IsInvalid As Boolean
            Get
                Return Double.IsNaN(DecimalDegrees) OrElse Math.Abs(DecimalDegrees) > m_Limit
            End Get
        End Property

        ''' <summary>
        ''' Reads degrees°, minutes' and seconds" (a part is named by the mark after it, a bare number
        ''' is degrees) in the current culture's decimal separator, signed or followed by the
        ''' hemisphere letter. Text that does not parse throws a FormatException.
        ''' </summary>
        Protected Shared Function Parse(text As String, positive As String, negative As String) As Double
            Dim rest As String = text.Trim().ToUpperInvariant()
            Dim sign As Double = 1
            If rest.StartsWith("-") OrElse rest.StartsWith("+") Then
                If rest.StartsWith("-") Then sign = -1
                rest = rest.Substring(1)
            End If
            If rest.EndsWith(negative) OrElse rest.EndsWith(positive) Then
                If rest.EndsWith(negative) Then sign = -sign
                rest = rest.Substring(0, rest.Length - 1)
            End If
            If rest.IndexOfAny({"°"c, "'"c, """"c}) < 0 Then rest &= "°"

            Dim value As Double = 0
            Dim unit As Double = 1
            For Each mark As Char In "°'"""
                Dim at As Integer = rest.IndexOf(mark)
                If at >= 0 Then
                    value += Double.Parse(rest.Substring(0, at), Globalization.NumberStyles.AllowDecimalPoint Or
                        Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite) / unit
                    rest = rest.Substring(at + 1)
                End If
                unit *= 60
            Next
            If rest.Trim() <> "" Then Throw New FormatException("Not a coordinate: " & text)
            Return sign * value
        End Function
    End Class

    Public Class Latitude
        Inherits Angle
        Public Sub New(Optional decimalDegrees As Double = 0)
            MyBase.New(decimalDegrees, 90)
        End Sub

        Public Sub New(text As String)
            Me.New(Parse(text, "N", "S"))
        End Sub

        ''' <summary>North for zero and above, South below.</summary>
        Public ReadOnly Property Hemisphere As LatitudeHemisphere
            Get
                Return If(DecimalDegrees < 0, LatitudeHemisphere.South, LatitudeHemisphere.North)
            End Get
        End Property
    End Class

    Public Enum LongitudeHemisphere
        None
        East
        West
    End Enum

    Public Class Longitude
        Inherits Angle
        Public Sub New(Optional decimalDegrees As Double = 0)
            MyBase.New(decimalDegrees, 180)
        End Sub

        Public Sub New(text As String)
            Me.New(Parse(text, "E", "W"))
        End Sub

        ''' <summary>East for zero and above, West below.</summary>
        Public ReadOnly Property Hemisphere As LongitudeHemisphere
            Get
                Return If(DecimalDegrees < 0, LongitudeHemisphere.West, LongitudeHemisphere.East)
            End Get
        End Property
    End Class

    Public Structure Distance
        Public Shared ReadOnly Empty As New Distance(0, DistanceUnit.Meters)
        Private ReadOnly m_Value As Double
        Private ReadOnly m_Units As DistanceUnit

        Public Sub New(value As Double, units As DistanceUnit)
            m_Value = value
            m_Units = units
        End Sub

        Public ReadOnly Property Value As Double
            Get
                Return m_Value
            End Get
        End Property

        Public ReadOnly Property Units As DistanceUnit
            Get
                Return m_Units
            End Get
        End Property

        Public Function ToMeters() As Distance
            Return New Distance(If(m_Units = DistanceUnit.Kilometers, m_Value * 1000, m_Value), DistanceUnit.Meters)
        End Function

        ''' <summary>The sum, in the units of this distance.</summary>
        Public Function Add(other As Distance) As Distance
            Dim meters As Double = ToMeters().Value + other.ToMeters().Value
            Return New Distance(If(m_Units = DistanceUnit.Kilometers, meters / 1000, meters), m_Units)
        End Function
    End Structure

    Public Structure Area
        Public Shared ReadOnly Empty As New Area(0, AreaUnit.SquareMeters)
        Public ReadOnly Value As Double
        Public ReadOnly Units As AreaUnit

        Public Sub New(value As Double, units As AreaUnit)
            Me.Value = value
            Me.Units = units
        End Sub
    End Structure

    Public Structure Position
        Public ReadOnly Latitude As Latitude
        Public ReadOnly Longitude As Longitude

        Public Sub New(latitude As Latitude, longitude As Longitude)
            Me.Latitude = latitude
            Me.Longitude = longitude
        End Sub

        ''' <summary>The geodesic distance on the WGS84 ellipsoid, in meters.</summary>
        Public Function DistanceTo(other As Position) As Distance
            Const a As Double = 6378137.0, f As Double = 1 / 298.257223563
            Dim b As Double = a * (1 - f)
            Dim L As Double = ToRad(other.Longitude.DecimalDegrees - Longitude.DecimalDegrees)
            Dim U1 As Double = Math.Atan((1 - f) * Math.Tan(ToRad(Latitude.DecimalDegrees)))
            Dim U2 As Double = Math.Atan((1 - f) * Math.Tan(ToRad(other.Latitude.DecimalDegrees)))
            Dim sinU1 = Math.Sin(U1), cosU1 = Math.Cos(U1), sinU2 = Math.Sin(U2), cosU2 = Math.Cos(U2)
            Dim lambda As Double = L, sigma, sinSigma, cosSigma, cos2Alpha, cos2SigmaM As Double
            For i As Integer = 1 To 200
                Dim sinLambda = Math.Sin(lambda), cosLambda = Math.Cos(lambda)
                sinSigma = Math.Sqrt((cosU2 * sinLambda) ^ 2 + (cosU1 * sinU2 - sinU1 * cosU2 * cosLambda) ^ 2)
                If sinSigma = 0 Then Return New Distance(0, DistanceUnit.Meters)
                cosSigma = sinU1 * sinU2 + cosU1 * cosU2 * cosLambda
                sigma = Math.Atan2(sinSigma, cosSigma)
                Dim sinAlpha As Double = cosU1 * cosU2 * sinLambda / sinSigma
                cos2Alpha = 1 - sinAlpha * sinAlpha
                cos2SigmaM = If(cos2Alpha = 0, 0, cosSigma - 2 * sinU1 * sinU2 / cos2Alpha)
                Dim C As Double = f / 16 * cos2Alpha * (4 + f * (4 - 3 * cos2Alpha))
                Dim previous As Double = lambda
                lambda = L + (1 - C) * f * sinAlpha * (sigma + C * sinSigma * (cos2SigmaM + C * cosSigma * (-1 + 2 * cos2SigmaM ^ 2)))
                If Math.Abs(lambda - previous) < 0.000000000001 Then Exit For
            Next
            Dim uSq As Double = cos2Alpha * (a * a - b * b) / (b * b)
            Dim AA As Double = 1 + uSq / 16384 * (4096 + uSq * (-768 + uSq * (320 - 175 * uSq)))
            Dim BB As Double = uSq / 1024 * (256 + uSq * (-128 + uSq * (74 - 47 * uSq)))
            Dim deltaSigma As Double = BB * sinSigma * (cos2SigmaM + BB / 4 * (cosSigma * (-1 + 2 * cos2SigmaM ^ 2) -
                BB / 6 * cos2SigmaM * (-3 + 4 * sinSigma ^ 2) * (-3 + 4 * cos2SigmaM ^ 2)))
            Return New Distance(b * AA * (sigma - deltaSigma), DistanceUnit.Meters)
        End Function

        ''' <summary>The initial great-circle bearing towards another position, clockwise from north.</summary>
        Public Function BearingTo(other As Position) As Azimuth
            Dim phi1 As Double = ToRad(Latitude.DecimalDegrees), phi2 As Double = ToRad(other.Latitude.DecimalDegrees)
            Dim dLambda As Double = ToRad(other.Longitude.DecimalDegrees - Longitude.DecimalDegrees)
            Dim theta As Double = Math.Atan2(Math.Sin(dLambda) * Math.Cos(phi2), Math.Cos(phi1) * Math.Sin(phi2) - Math.Sin(phi1) * Math.Cos(phi2) * Math.Cos(dLambda))
            Return New Azimuth((theta * 180 / Math.PI + 360) Mod 360)
        End Function

        Private Shared Function ToRad(degrees As Double) As Double
            Return degrees * Math.PI / 180
        End Function
    End Structure

    ''' <summary>A direction in degrees clockwise from north.</summary>
    Public Structure Azimuth
        Public ReadOnly DecimalDegrees As Double

        Public Sub New(decimalDegrees As Double)
            Me.DecimalDegrees = decimalDegrees
        End Sub
    End Structure

    ''' <summary>The smallest latitude/longitude rectangle around a set of positions.</summary>
    Public Class GeographicRectangle
        Private ReadOnly m_North, m_South, m_West, m_East As Double

        Private Sub New(north As Double, south As Double, west As Double, east As Double)
            m_North = north : m_South = south : m_West = west : m_East = east
        End Sub

        Public Shared Function FromArray(positions As Position()) As GeographicRectangle
            Return New GeographicRectangle(positions.Max(Function(p) p.Latitude.DecimalDegrees), positions.Min(Function(p) p.Latitude.DecimalDegrees),
                                           positions.Min(Function(p) p.Longitude.DecimalDegrees), positions.Max(Function(p) p.Longitude.DecimalDegrees))
        End Function

        ''' <summary>The east-west extent along the middle latitude.</summary>
        Public ReadOnly Property Width As Distance
            Get
                Dim middle As New Latitude((m_North + m_South) / 2)
                Return New Position(middle, New Longitude(m_West)).DistanceTo(New Position(middle, New Longitude(m_East)))
            End Get
        End Property

        ''' <summary>The north-south extent along the middle longitude.</summary>
        Public ReadOnly Property Height As Distance
            Get
                Dim middle As New Longitude((m_West + m_East) / 2)
                Return New Position(New Latitude(m_North), middle).DistanceTo(New Position(New Latitude(m_South), middle))
            End Get
        End Property
    End Class
End Namespace
