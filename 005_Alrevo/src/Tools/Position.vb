' Holds one reading raised by Location.PositionChanged; Speed and Heading stay Nothing when a
' reading lacks them.
Namespace Tools
Partial Public Class Location
    Public Class Position
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Accuracy As Double
        Public Property Altitude As Double
        Public Property Speed As Double?
        Public Property Heading As Double?
    End Class
End Class
End Namespace
