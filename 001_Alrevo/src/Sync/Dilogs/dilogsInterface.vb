' Four plain record types hold data for a dive log, a user profile, an event and a dive site. Each
' keeps its values in private fields and exposes them through public read/write properties that
' store and return the value unchanged, with no checks, conversion or change notification. The
' types do not reference each other and share no state, so their properties can be set and read in
' any order. The only value worked out rather than stored is DilogsDive.ProfileAvailable, which is
' read from Profile1 each time it is asked for.
Imports System
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Alrevo.Sync.Dilogs

#Region "Dive Class"

''' <summary>
''' Holds one logged dive. Every property is a direct field wrapper except ProfileAvailable, so
''' whatever the caller assigns, including out-of-range numbers, is kept as is.
''' </summary>
Public Class DilogsDive
    ''' <summary>
    ''' ID, LocID and Number are separate Int64 values that nothing in this class ties together, and
    ''' each reads 0 until it is set.
    ''' </summary>
    Private m_ID As Int64
    Private m_LocID As Int64
    Private m_Number As Int64
    ''' <summary>
    ''' An unassigned Date field holds Date.MinValue, so a dive whose date was never set reads as
    ''' that value and not as Nothing.
    ''' </summary>
    Private m_DiveDateTime As Date
    ''' <summary>
    ''' Unit is kept as free text beside the numeric depth, temperature and weight fields, and no
    ''' conversion is applied to those numbers when it changes.
    ''' </summary>
    Private m_Unit As String
    Private m_Location As String
    Private m_Site As String
    Private m_MaxDepth As Single
    ''' <summary>
    ''' Divetime is a whole Int32, so any fractional part has to be rounded or cut before it is
    ''' assigned.
    ''' </summary>
    Private m_Divetime As Int32
    ''' <summary>
    ''' Water, Entry, Altitude, Visibility, Weather, Current and Surface are stored as raw Int32
    ''' values. This class defines no meaning or allowed range for them, so the code that fills and
    ''' reads them must agree on the encoding.
    ''' </summary>
    Private m_Water As Int32
    Private m_Entry As Int32
    Private m_Altitude As Int32
    Private m_Visibility As Int32
    Private m_Weather As Int32
    Private m_Current As Int32
    Private m_Surface As Int32
    ''' <summary>
    ''' Airtemp and Watertemp are Single values that default to 0, so an unset temperature cannot be
    ''' told apart from a real reading of 0.
    ''' </summary>
    Private m_Airtemp As Single
    Private m_Watertemp As Single
    Private m_Tanksize As Int32
    ''' <summary>
    ''' PresS and PresE are independent integers. Nothing requires the end value to be at or below
    ''' the start value, so any difference between them is left to the caller.
    ''' </summary>
    Private m_PresS As Int32
    Private m_PresE As Int32
    ''' <summary>
    ''' Weight is a Single and defaults to 0 when never assigned.
    ''' </summary>
    Private m_Weight As Single
    Private m_Comments As String
    ''' <summary>
    ''' ProfileInt is stored on its own. The class does not derive it from, or check it against, the
    ''' two profile strings.
    ''' </summary>
    Private m_ProfileInt As Int32
    Private m_Profile1 As String 'Can be Profile1 or Profile2 depending if Profile1 or Profile2 exists
    Private m_Profile2 As String

    Public Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Int64)
            m_ID = Value
        End Set
    End Property

    Public Property LocID() As Int64
        Get
            Return m_LocID
        End Get
        Set(ByVal Value As Int64)
            m_LocID = Value
        End Set
    End Property

    Public Property Number() As Int64
        Get
            Return m_Number
        End Get
        Set(ByVal Value As Int64)
            m_Number = Value
        End Set
    End Property

    Public Property DiveDateTime() As Date
        Get
            Return m_DiveDateTime
        End Get
        Set(ByVal Value As Date)
            m_DiveDateTime = Value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Return m_Unit
        End Get
        Set(ByVal Value As String)
            m_Unit = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return m_Location
        End Get
        Set(ByVal Value As String)
            m_Location = Value
        End Set
    End Property

    Public Property Site() As String
        Get
            Return m_Site
        End Get
        Set(ByVal Value As String)
            m_Site = Value
        End Set
    End Property

    Public Property MaxDepth() As Single
        Get
            Return m_MaxDepth
        End Get
        Set(ByVal Value As Single)
            m_MaxDepth = Value
        End Set
    End Property

    Public Property Divetime() As Int32
        Get
            Return m_Divetime
        End Get
        Set(ByVal Value As Int32)
            m_Divetime = Value
        End Set
    End Property

    Public Property Water() As Int32
        Get
            Return m_Water
        End Get
        Set(ByVal Value As Int32)
            m_Water = Value
        End Set
    End Property

    Public Property Entry() As Int32
        Get
            Return m_Entry
        End Get
        Set(ByVal Value As Int32)
            m_Entry = Value
        End Set
    End Property

    Public Property Altitude() As Int32
        Get
            Return m_Altitude
        End Get
        Set(ByVal Value As Int32)
            m_Altitude = Value
        End Set
    End Property

    Public Property Visibility() As Int32
        Get
            Return m_Visibility
        End Get
        Set(ByVal Value As Int32)
            m_Visibility = Value
        End Set
    End Property

    Public Property Weather() As Int32
        Get
            Return m_Weather
        End Get
        Set(ByVal Value As Int32)
            m_Weather = Value
        End Set
    End Property

    Public Property Current() As Int32
        Get
            Return m_Current
        End Get
        Set(ByVal Value As Int32)
            m_Current = Value
        End Set
    End Property

    Public Property Surface() As Int32
        Get
            Return m_Surface
        End Get
        Set(ByVal Value As Int32)
            m_Surface = Value
        End Set
    End Property

    Public Property Airtemp() As Single
        Get
            Return m_Airtemp
        End Get
        Set(ByVal Value As Single)
            m_Airtemp = Value
        End Set
    End Property

    Public Property Watertemp() As Single
        Get
            Return m_Watertemp
        End Get
        Set(ByVal Value As Single)
            m_Watertemp = Value
        End Set
    End Property

    Public Property Tanksize() As Int32
        Get
            Return m_Tanksize
        End Get
        Set(ByVal Value As Int32)
            m_Tanksize = Value
        End Set
    End Property

    Public Property PresS() As Int32
        Get
            Return m_PresS
        End Get
        Set(ByVal Value As Int32)
            m_PresS = Value
        End Set
    End Property

    Public Property PresE() As Int32
        Get
            Return m_PresE
        End Get
        Set(ByVal Value As Int32)
            m_PresE = Value
        End Set
    End Property

    Public Property Weight() As Single
        Get
            Return m_Weight
        End Get
        Set(ByVal Value As Single)
            m_Weight = Value
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return m_Comments
        End Get
        Set(ByVal Value As String)
            m_Comments = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning ProfileInt has no effect on ProfileAvailable, which looks only at the Profile1
    ''' text.
    ''' </summary>
    Public Property ProfileInt() As Int32
        Get
            Return m_ProfileInt
        End Get
        Set(ByVal value As Int32)
            m_ProfileInt = value
        End Set
    End Property

    ''' <summary>
    ''' Whatever is assigned here immediately changes what ProfileAvailable reports. Assigning
    ''' Nothing or an empty string turns it False, and any other text turns it True.
    ''' </summary>
    Public Property Profile1() As String
        Get
            Return m_Profile1
        End Get
        Set(ByVal Value As String)
            m_Profile1 = Value
        End Set
    End Property

    Public Property Profile2() As String
        Get
            Return m_Profile2
        End Get
        Set(ByVal Value As String)
            m_Profile2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only and worked out on every read, so it always reflects the current Profile1. For
    ''' example, Profile1 = "" gives False, while Profile1 = " " gives True because a single space
    ''' is not an empty string.
    ''' </summary>
    Public ReadOnly Property ProfileAvailable() As Boolean
        Get
            ' A String field starts as Nothing, so an unset Profile1 is treated the same as an
            ' empty one. Only Profile1 is tested, so a dive with only Profile2 filled
            ' reports no profile.
            If Not String.IsNullOrEmpty(m_Profile1) Then Return True
            Return False
        End Get
    End Property
End Class

''' <summary>
''' Holds one user's account and location details as plain fields with no derived values.
''' </summary>
Public Class DilogsUser
    Private m_ID As Int64
    Private m_Username As String
    ''' <summary>
    ''' GeoAvailable is an independent flag. Setting the Geo strings or the coordinates does not
    ''' update it, so callers must keep it in step themselves.
    ''' </summary>
    Private m_GeoAvailable As Boolean
    Private m_GeoName As String
    Private m_GeoCity As String
    Private m_GeoDivision As String
    Private m_GeoSubdivision As String
    ''' <summary>
    ''' LocLat and LocLon are Doubles that default to 0 and are not range-checked, so unset
    ''' coordinates read as 0, 0, the same as a real point at that position.
    ''' </summary>
    Private m_LocLat As Double
    Private m_LocLon As Double
    Private m_GeoCountrycode As String
    ''' <summary>
    ''' Language is stored as free text without any check against a list of values.
    ''' </summary>
    Private m_Language As String

    Public Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Int64)
            m_ID = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property

    Public Property GeoAvailable() As Boolean
        Get
            Return m_GeoAvailable
        End Get
        Set(ByVal value As Boolean)
            m_GeoAvailable = value
        End Set
    End Property

    Public Property GeoName() As String
        Get
            Return m_GeoName
        End Get
        Set(ByVal Value As String)
            m_GeoName = Value
        End Set
    End Property

    Public Property GeoCity() As String
        Get
            Return m_GeoCity
        End Get
        Set(ByVal Value As String)
            m_GeoCity = Value
        End Set
    End Property

    Public Property GeoDivision() As String
        Get
            Return m_GeoDivision
        End Get
        Set(ByVal Value As String)
            m_GeoDivision = Value
        End Set
    End Property

    Public Property GeoSubdivision() As String
        Get
            Return m_GeoSubdivision
        End Get
        Set(ByVal Value As String)
            m_GeoSubdivision = Value
        End Set
    End Property

    Public Property LocLat() As Double
        Get
            Return m_LocLat
        End Get
        Set(ByVal Value As Double)
            m_LocLat = Value
        End Set
    End Property

    Public Property LocLon() As Double
        Get
            Return m_LocLon
        End Get
        Set(ByVal Value As Double)
            m_LocLon = Value
        End Set
    End Property

    Public Property GeoCountrycode() As String
        Get
            Return m_GeoCountrycode
        End Get
        Set(ByVal Value As String)
            m_GeoCountrycode = Value
        End Set
    End Property

    Public Property Language() As String
        Get
            Return m_Language
        End Get
        Set(ByVal Value As String)
            m_Language = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds one event entry. It keeps both a numeric Ranking and an image for it, and the class does
''' not connect the two.
''' </summary>
Public Class DilogsEvent
    Private m_ID As Int64
    Private m_Eventtitle As String
    Private m_Ranking As Int32
    ''' <summary>
    ''' The event holds a reference to the Bitmap it was given. The class does not implement
    ''' IDisposable and never disposes the image, so whoever creates the Bitmap is responsible for
    ''' releasing it.
    ''' </summary>
    Private m_RankingImg As System.Drawing.Bitmap
    ''' <summary>
    ''' DateStart and DateEnd are not compared when set, so an end date before the start date is
    ''' accepted. Either one reads Date.MinValue if it was never assigned.
    ''' </summary>
    Private m_DateStart As Date
    Private m_DateEnd As Date
    Private m_Eventtype As String
    Private m_OwnerID As Int64
    Private m_Owner As String
    ''' <summary>
    ''' DateDays and DateUpcoming are plain integers that are not calculated from DateStart or
    ''' DateEnd. If the dates change, these two keep their old values until they are assigned again.
    ''' </summary>
    Private m_DateDays As Int32
    Private m_DateUpcoming As Int32
    Private m_Description As String
    Private m_LocLat As Double
    Private m_LocLon As Double
    ''' <summary>
    ''' Location is a text label kept separately from LocLat and LocLon. Changing one does not
    ''' update the other.
    ''' </summary>
    Private m_Location As String
    ''' <summary>
    ''' URL is kept as a plain string and is neither parsed nor validated.
    ''' </summary>
    Private m_URL As String
    ''' <summary>
    ''' Tags is a single string, and this class does not split it into separate tags or define a
    ''' separator.
    ''' </summary>
    Private m_Tags As String

    Public Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Int64)
            m_ID = Value
        End Set
    End Property

    Public Property Eventtitle() As String
        Get
            Return m_Eventtitle
        End Get
        Set(ByVal Value As String)
            m_Eventtitle = Value
        End Set
    End Property

    Public Property Ranking() As Int32
        Get
            Return m_Ranking
        End Get
        Set(ByVal Value As Int32)
            m_Ranking = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the stored reference without disposing the previous Bitmap. A caller
    ''' swapping images must dispose the old one itself if it is no longer used anywhere else.
    ''' </summary>
    Public Property RankingImg() As System.Drawing.Bitmap
        Get
            Return m_RankingImg
        End Get
        Set(ByVal Value As System.Drawing.Bitmap)
            m_RankingImg = Value
        End Set
    End Property

    Public Property DateStart() As Date
        Get
            Return m_DateStart
        End Get
        Set(ByVal Value As Date)
            m_DateStart = Value
        End Set
    End Property

    Public Property DateEnd() As Date
        Get
            Return m_DateEnd
        End Get
        Set(ByVal Value As Date)
            m_DateEnd = Value
        End Set
    End Property

    Public Property Eventtype() As String
        Get
            Return m_Eventtype
        End Get
        Set(ByVal Value As String)
            m_Eventtype = Value
        End Set
    End Property

    Public Property OwnerID() As Int64
        Get
            Return m_OwnerID
        End Get
        Set(ByVal Value As Int64)
            m_OwnerID = Value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return m_Owner
        End Get
        Set(ByVal Value As String)
            m_Owner = Value
        End Set
    End Property

    Public Property DateDays() As Int32
        Get
            Return m_DateDays
        End Get
        Set(ByVal Value As Int32)
            m_DateDays = Value
        End Set
    End Property

    Public Property DateUpcoming() As Int32
        Get
            Return m_DateUpcoming
        End Get
        Set(ByVal Value As Int32)
            m_DateUpcoming = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Public Property LocLat() As Double
        Get
            Return m_LocLat
        End Get
        Set(ByVal Value As Double)
            m_LocLat = Value
        End Set
    End Property

    Public Property LocLon() As Double
        Get
            Return m_LocLon
        End Get
        Set(ByVal Value As Double)
            m_LocLon = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return m_Location
        End Get
        Set(ByVal Value As String)
            m_Location = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return m_URL
        End Get
        Set(ByVal Value As String)
            m_URL = Value
        End Set
    End Property

    Public Property Tags() As String
        Get
            Return m_Tags
        End Get
        Set(ByVal Value As String)
            m_Tags = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds one dive site with its owner, its coordinates and a distance value. Every member is a
''' direct field wrapper.
''' </summary>
Public Class DilogsSite
    Private m_ID As Int64
    Private m_Location As String
    Private m_Site As String
    Private m_OwnerID As Int64
    Private m_Owner As String
    ''' <summary>
    ''' DistanceUnit is stored as free text next to Distance. Neither property converts the other,
    ''' so the two must be assigned together to stay consistent.
    ''' </summary>
    Private m_DistanceUnit As String
    ''' <summary>
    ''' Distance is a stored Double, not worked out from LocLat and LocLon. It reads 0 until it is
    ''' assigned.
    ''' </summary>
    Private m_Distance As Double
    Private m_LocLat As Double
    Private m_LocLon As Double
    ''' <summary>
    ''' The Geo name, city, division and subdivision strings are stored independently of the
    ''' coordinates, and they stay Nothing until they are assigned.
    ''' </summary>
    Private m_GeoName As String
    Private m_GeoCity As String
    Private m_GeoDivision As String
    Private m_GeoSubdivision As String
    ''' <summary>
    ''' GeoCountrycode is plain text without any format or length check.
    ''' </summary>
    Private m_GeoCountrycode As String

    Public Property ID() As Int64
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Int64)
            m_ID = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return m_Location
        End Get
        Set(ByVal Value As String)
            m_Location = Value
        End Set
    End Property

    Public Property Site() As String
        Get
            Return m_Site
        End Get
        Set(ByVal Value As String)
            m_Site = Value
        End Set
    End Property

    Public Property OwnerID() As Int64
        Get
            Return m_OwnerID
        End Get
        Set(ByVal Value As Int64)
            m_OwnerID = Value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return m_Owner
        End Get
        Set(ByVal Value As String)
            m_Owner = Value
        End Set
    End Property

    Public Property DistanceUnit() As String
        Get
            Return m_DistanceUnit
        End Get
        Set(ByVal value As String)
            m_DistanceUnit = value
        End Set
    End Property

    Public Property Distance() As Double
        Get
            Return m_Distance
        End Get
        Set(ByVal value As Double)
            m_Distance = value
        End Set
    End Property

    Public Property LocLat() As Double
        Get
            Return m_LocLat
        End Get
        Set(ByVal Value As Double)
            m_LocLat = Value
        End Set
    End Property

    Public Property LocLon() As Double
        Get
            Return m_LocLon
        End Get
        Set(ByVal Value As Double)
            m_LocLon = Value
        End Set
    End Property

    Public Property GeoName() As String
        Get
            Return m_GeoName
        End Get
        Set(ByVal Value As String)
            m_GeoName = Value
        End Set
    End Property

    Public Property GeoCity() As String
        Get
            Return m_GeoCity
        End Get
        Set(ByVal Value As String)
            m_GeoCity = Value
        End Set
    End Property

    Public Property GeoDivision() As String
        Get
            Return m_GeoDivision
        End Get
        Set(ByVal Value As String)
            m_GeoDivision = Value
        End Set
    End Property

    Public Property GeoSubdivision() As String
        Get
            Return m_GeoSubdivision
        End Get
        Set(ByVal Value As String)
            m_GeoSubdivision = Value
        End Set
    End Property

    Public Property GeoCountrycode() As String
        Get
            Return m_GeoCountrycode
        End Get
        Set(ByVal Value As String)
            m_GeoCountrycode = Value
        End Set
    End Property
End Class
#End Region

End Namespace
