' Stand-in for GMap.NET (not served): the map types the program calls. No tiles are loaded and no
' place is geocoded (those are the map servers' work); positions, rectangles and the Web Mercator
' projection that places the markers are computed for real.
Namespace GMap.NET

    ''' <summary>A latitude/longitude rectangle: top-left corner, width in longitude, height in latitude.</summary>
    Public Structure RectLatLng
        Public Property Lat As Double
        Public Property Lng As Double
        Public Property WidthLng As Double
        Public Property HeightLat As Double

        Public Sub New(lat As Double, lng As Double, widthLng As Double, heightLat As Double)
            Me.Lat = lat
            Me.Lng = lng
            Me.WidthLng = widthLng
            Me.HeightLat = heightLat
        End Sub

        Public ReadOnly Property LocationMiddle As PointLatLng
            Get
                Return New PointLatLng(Lat - HeightLat / 2, Lng + WidthLng / 2)
            End Get
        End Property
    End Structure

    Public Enum MouseWheelZoomType
        MousePositionAndCenter
        MousePositionWithoutCenter
        ViewCenter
    End Enum

    Public Enum AccessMode
        ServerOnly
        ServerAndCache
        CacheOnly
    End Enum

    Public Enum GeoCoderStatusCode
        Unknow
        G_GEO_SUCCESS
        G_GEO_SERVER_ERROR
    End Enum

    ''' <summary>The tile manager: how tiles may be fetched.</summary>
    Public Class GMaps
        Public Shared ReadOnly Property Instance As New GMaps
        Public Property Mode As AccessMode = AccessMode.ServerAndCache

        Public Sub CancelTileCaching()
        End Sub
    End Class

    ''' <summary>Web Mercator projection with 256-pixel tiles.</summary>
    Public Module MercatorProjection
        Public Function MapSize(zoom As Double) As Double
            Return 256 * Math.Pow(2, zoom)
        End Function

        Public Function ToPixel(p As PointLatLng, zoom As Double) As Windows.Point
            Dim size As Double = MapSize(zoom)
            Dim sinLat As Double = Math.Sin(Math.Max(-85.05112878, Math.Min(85.05112878, p.Lat)) * Math.PI / 180)
            Return New Windows.Point((p.Lng + 180) / 360 * size, (0.5 - Math.Log((1 + sinLat) / (1 - sinLat)) / (4 * Math.PI)) * size)
        End Function

        Public Function FromPixel(x As Double, y As Double, zoom As Double) As PointLatLng
            Dim size As Double = MapSize(zoom)
            Dim lat As Double = 90 - 360 * Math.Atan(Math.Exp((y / size - 0.5) * 2 * Math.PI)) / Math.PI
            Return New PointLatLng(lat, x / size * 360 - 180)
        End Function
    End Module

End Namespace

Namespace GMap.NET.MapProviders

    Public Class GMapProvider
        Public Shared Property WebProxy As System.Net.IWebProxy
        Public Shared Property UserAgent As String = ""
        Public ReadOnly Property Name As String
        ''' <summary>A fixed identifier made from the name, so a stored Id finds the same provider again.</summary>
        Public ReadOnly Property Id As Guid

        Public Sub New(name As String)
            Me.Name = name
            Id = New Guid(System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(name)))
        End Sub

        ''' <summary>Finds a place by its address; geocoding needs the provider's server, so nothing is found here.</summary>
        Public Function GetPoint(keywords As String, ByRef status As GeoCoderStatusCode) As PointLatLng?
            status = GeoCoderStatusCode.G_GEO_SERVER_ERROR
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class GMapProviders
        Public Shared ReadOnly OpenStreetMap As New GMapProvider("OpenStreetMap")
        Public Shared ReadOnly OpenSeaMapHybrid As New GMapProvider("OpenSeaMapHybrid")
        Public Shared ReadOnly OpenCycleMap As New GMapProvider("OpenCycleMap")
        Public Shared ReadOnly BingMap As New GMapProvider("BingMap")
        Public Shared ReadOnly BingSatelliteMap As New GMapProvider("BingSatelliteMap")
        Public Shared ReadOnly BingHybridMap As New GMapProvider("BingHybridMap")
        Public Shared ReadOnly GoogleMap As New GMapProvider("GoogleMap")
        Public Shared ReadOnly GoogleSatelliteMap As New GMapProvider("GoogleSatelliteMap")
        Public Shared ReadOnly GoogleHybridMap As New GMapProvider("GoogleHybridMap")

        Public Shared ReadOnly Property List As New List(Of GMapProvider) From {OpenStreetMap, OpenSeaMapHybrid, OpenCycleMap, BingMap, BingSatelliteMap, BingHybridMap, GoogleMap, GoogleSatelliteMap, GoogleHybridMap}

        ''' <summary>The provider of the given Id, or Nothing.</summary>
        Public Shared Function TryGetProvider(id As Guid) As GMapProvider
            Return List.FirstOrDefault(Function(p) p.Id = id)
        End Function
    End Class

End Namespace
