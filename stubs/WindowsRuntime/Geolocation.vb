' Stand-in for the Windows Runtime (the Windows host): the location service, only the members the
' program calls. No location sensor is here, so the service reports no positions.
Imports Windows.Foundation

Namespace Windows.Devices.Geolocation
    Public Enum PositionStatus
        Ready
        Initializing
        NoData
        Disabled
        NotInitialized
        NotAvailable
    End Enum

    ''' <summary>
    ''' Neither event is raised here and both settings are only stored; Windows raises them as
    ''' status and position change.
    ''' </summary>
    Public Class Geolocator
        Public Property MovementThreshold As Double
        Public Property ReportInterval As UInteger
        Public Event StatusChanged As TypedEventHandler(Of Geolocator, StatusChangedEventArgs)
        Public Event PositionChanged As TypedEventHandler(Of Geolocator, PositionChangedEventArgs)
    End Class

    Public Class StatusChangedEventArgs
        Public ReadOnly Property Status As PositionStatus
    End Class

    Public Class PositionChangedEventArgs
        Public ReadOnly Property Position As Geoposition
    End Class

    Public Class Geoposition
        Public ReadOnly Property Coordinate As Geocoordinate
    End Class

    Public Class Geocoordinate
        Public ReadOnly Property Accuracy As Double
        Public ReadOnly Property Speed As Double?
        Public ReadOnly Property Heading As Double?
        Public ReadOnly Property Point As Geopoint
    End Class

    Public Class Geopoint
        Public ReadOnly Property Position As BasicGeoposition
    End Class

    Public Structure BasicGeoposition
        Public Latitude As Double
        Public Longitude As Double
        Public Altitude As Double
    End Structure
End Namespace
