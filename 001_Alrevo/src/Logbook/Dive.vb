' Holds one logbook dive as a flat set of properties, along with in-memory lists of its tanks and
' bookmarks and a linked Place. Tank questions can be answered in two ways. Instance members read
' only the TankList already loaded on the object. The shared overloads take a dive ID and go to
' the database instead, either through a count query on the Tank table or by loading the tank list
' via Collections.GetTankList and reusing the list-based rebreather check.
Imports Alrevo.Converter.Format

Namespace Alrevo.Logbook
    Public Class Dive
        ''' <summary>
        ''' The profile channels of ProfileBuilder that Profile, Profile2 ... Profile5 hold.
        ''' </summary>
        Public Enum eProfile
            ''' <summary>
            ''' The channel values are 1, 2 and 4, which are distinct single bits rather than
            ''' consecutive numbers.
            ''' </summary>
            PROFILE_DEPTH = 1
            PROFILE_TEMP = 2
            PROFILE_PRESSURE1 = 4
        End Enum

        Public Property ID As Long
        Public Property Number As Long
        Public Property Divedate As Date
        Public Property Entrytime As Date?
        Public Property Surfint As String
        Public Property Country As String
        Public Property CountryID As Long?
        Public Property City As String
        Public Property CityID As Long?
        Public Property Place As String
        Public Property PlaceID As Long?
        Public Property Divetime As Double
        Public Property Depth As Double
        Public Property Buddy As String
        Public Property BuddyIDs As String
        Public Property Signature As String
        Public Property Comments As String
        Public Property Water As Integer?
        Public Property Entry As Integer?
        Public Property Divetype As String
        Public Property Tanktype As Integer?
        Public Property Tanksize As Double?
        Public Property PresS As Double?
        Public Property PresE As Double?
        Public Property Gas As String
        Public Property Weather As String
        Public Property UWCurrent As String
        Public Property Surface As String
        Public Property Visibility As Integer?
        Public Property Airtemp As Double?
        Public Property Watertemp As Double?
        Public Property Weight As Double?
        Public Property Deco As Boolean
        Public Property Decostops As String
        Public Property Rep As Boolean
        Public Property Altitude As String
        Public Property Divesuit As String
        Public Property Computer As String
        Public Property ProfileInt As Integer?
        Public Property Profile As String
        Public Property UsedEquip As String
        Public Property PresW As Double?
        Public Property Profile2 As String
        Public Property Profile3 As String
        Public Property DepthAvg As Double?
        Public Property UUID As Guid?
        Public Property Updated As Date?
        Public Property Profile4 As String
        Public Property Profile5 As String
        Public Property RepNumber As Integer?
        Public Property VisHor As String
        Public Property VisVer As String
        Public Property CNS As String
        Public Property PGStart As String
        Public Property PGEnd As String
        Public Property Divemaster As String
        Public Property Boat As String
        Public Property Rating As Integer?
        Public Property O2 As Double?
        Public Property He As Double?
        Public Property DblTank As Boolean
        Public Property SupplyType As Integer?
        Public Property MinPPO2 As Double?
        Public Property MaxPPO2 As Double?
        Public Property ShopID As Integer?
        Public Property TripID As Integer?
        Public Property UtcOffset As Long?
        Public Property DesaturationTime As Double?
        Public Property NoFlyTime As Double?
        Public Property ScrubberTime As Double?
        Public Property Tag As Object

        ''' <summary>
        ''' Starts as an empty list, so HasMultipleTanks and IsRebreatherDive can iterate without a
        ''' null check, unless a caller assigns Nothing.
        ''' </summary>
        Public Property TankList As New List(Of Logbook.Tank)
        Public Property BookmarkList As New List(Of Logbook.Bookmark)
        Public Property LinkedPlace As Place

        ''' <summary>
        ''' Only looks at tanks already loaded into TankList and needs more than one entry, so an
        ''' empty or single-tank list gives False; no database query is made.
        ''' </summary>
        Public Function HasMultipleTanks() As Boolean
            Return TankList.Count > 1
        End Function

        Public Shared Function HasMultipleTanks(DiveID As Integer) As Boolean
            ' Counts the Tank rows whose LogID equals the given ID and returns True when that
            ' count is above zero; the integer ID is concatenated directly into the SQL text.
            Return ToNumericInt(LogDB.SQLScalar("SELECT Count(LogID) AS Anz FROM Tank WHERE LogID=" & DiveID.ToString, -1)) > 0
        End Function

        Public Shared Function IsRebreatherDive(TankList As List(Of Tank)) As Boolean
            ' Returns on the first tank whose Rebreather flag is set; an empty list falls through
            ' to False, while a Nothing list throws when For Each starts.
            For Each t As Tank In TankList
                If t.Rebreather Then Return True
            Next
            Return False
        End Function

        Public Shared Function IsRebreatherDive(DiveID As Integer) As Boolean
            ' Loads the dive's tanks from Collections.GetTankList and passes them to the list
            ' overload, so the answer depends on the Rebreather flag of each loaded Tank.
            Return IsRebreatherDive(Collections.GetTankList(DiveID))
        End Function
    End Class
End Namespace
