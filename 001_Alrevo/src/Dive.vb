' Dive is a plain data holder for one logged dive. It has no behaviour and no validation.
' Value-typed properties wrapped in Nullable can be left unset, separately from zero, while
' Number, Divedate, Divetime, Depth, Deco and Rep always hold a value.
Namespace Alrevo
    Public Class Dive

        Public Property ID As Long
        Public Property Number As Long
        Public Property Divedate As DateTime
        Public Property Entrytime As Nullable(Of DateTime)
        Public Property Surfint As String
        Public Property Country As String
        ''' <summary>
        ''' The place is held twice, as text and as a nullable numeric ID. Nothing here keeps the
        ''' two in agreement.
        ''' </summary>
        Public Property CountryID As Nullable(Of Long)
        Public Property City As String
        Public Property CityID As Nullable(Of Long)
        Public Property Place As String
        Public Property PlaceID As Nullable(Of Long)
        Public Property Divetime As Double
        Public Property Depth As Double
        Public Property Buddy As String
        ''' <summary>
        ''' BuddyIDs is a single string alongside the Buddy text, so any list of IDs inside it is
        ''' encoded by the code that fills it.
        ''' </summary>
        Public Property BuddyIDs As String
        Public Property Signature As String
        Public Property Comments As String
        Public Property Water As Nullable(Of Integer)
        Public Property Entry As Nullable(Of Integer)
        Public Property Divetype As String
        Public Property Tanktype As Nullable(Of Integer)
        Public Property Tanksize As Nullable(Of Double)
        Public Property PresS As Nullable(Of Double)
        Public Property PresE As Nullable(Of Double)
        Public Property Gas As String
        Public Property Weather As String
        Public Property UWCurrent As String
        Public Property Surface As String
        Public Property Visibility As Nullable(Of Integer)
        Public Property Airtemp As Nullable(Of Double)
        Public Property Watertemp As Nullable(Of Double)
        Public Property Weight As Nullable(Of Double)
        Public Property Deco As Boolean
        Public Property Decostops As String
        Public Property Rep As Boolean
        Public Property Altitude As String
        Public Property Divesuit As String
        Public Property Computer As String
        Public Property ProfileInt As Nullable(Of Integer)
        Public Property Profile As String
        Public Property UsedEquip As String
        Public Property PresW As Nullable(Of Double)
        Public Property Profile2 As String
        Public Property Profile3 As String
        Public Property DepthAvg As Nullable(Of Double)

    End Class
End Namespace
