' Wraps a Windows Geolocator held in a WithEvents field. A StartGPS overload creates it on first
' use and sets either its movement threshold or its report interval, and StopGPS drops it. While
' it exists, its status and position events are re-raised as this class's own StatusChanged and
' PositionChanged.
Imports Windows.Devices
Imports Alrevo.Tools

Namespace Tools
Partial Public Class Location

    Private WithEvents clsLoc As Windows.Devices.Geolocation.Geolocator

    Public Shared Function IsSupported() As Boolean
        Return SystemTools.RunsOnWin8()
    End Function

    Public Event StatusChanged(Status As Status)
    Public Event PositionChanged(Pos As Position)

    Public Sub StartGPS()
        If clsLoc Is Nothing Then
            clsLoc = New Windows.Devices.Geolocation.Geolocator
        End If

        ' A fixed threshold of 10 meters; a repeated call reuses the existing locator and only
        ' overwrites this setting.
        clsLoc.MovementThreshold = 10

    End Sub
    Public Sub StartGPS(MovementThreshold As Double)
        If clsLoc Is Nothing Then
            clsLoc = New Windows.Devices.Geolocation.Geolocator
        End If

        clsLoc.MovementThreshold = MovementThreshold
    End Sub
    ''' <summary>
    ''' ReportInterval is in milliseconds and only a UInteger argument reaches this overload: a
    ''' plain Integer such as 1000 widens to Double but not to UInteger, so it lands in the
    ''' threshold overload.
    ''' </summary>
    Public Sub StartGPS(ReportInterval As UInteger)
        If clsLoc Is Nothing Then
            clsLoc = New Windows.Devices.Geolocation.Geolocator
        End If

        clsLoc.ReportInterval = ReportInterval

    End Sub
    Public Sub StopGPS()
        ' Clearing the WithEvents field also unhooks both handlers below, so no more events
        ' arrive; the next StartGPS builds a fresh locator.
        clsLoc = Nothing
    End Sub

    Private Sub clsLoc_StatusChanged(sender As Geolocation.Geolocator, args As Geolocation.StatusChangedEventArgs) Handles clsLoc.StatusChanged
        ' The platform's PositionStatus value is passed through numerically, so Status must keep
        ' the same member order.
        RaiseEvent StatusChanged(args.Status)
    End Sub

    Private Sub clsLoc_PositionChanged(sender As Geolocation.Geolocator, args As Geolocation.PositionChangedEventArgs) Handles clsLoc.PositionChanged
        Dim C = args.Position.Coordinate
        Dim BP = args.Position.Coordinate.Point.Position
        RaiseEvent PositionChanged(New Position With {.Latitude = BP.Latitude,
                                                      .Longitude = BP.Longitude,
                                                      .Accuracy = C.Accuracy,
                                                      .Altitude = BP.Altitude,
                                                      .Speed = C.Speed,
                                                      .Heading = C.Heading
                                                      })
    End Sub

End Class
End Namespace
