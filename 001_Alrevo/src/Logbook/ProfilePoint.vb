Imports Alrevo.Logbook
Namespace Alrevo.Logbook
''' <summary> Class for a datapoint in the profiles. </summary>
''' <remarks></remarks>
Public Class ProfilePoint

    ' Define local variables
    Private m_ProfileValue1 As Single = 0.0!
    ''' <summary>Every variable has an own profile ValueTuple for every source. A source can have only ONE Tuple!</summary>
    Private m_ProfileValue2, m_ProfileValue3, m_ProfileValue4 As Single
    ''' <summary>Multiple ValueTuples for every source. Up to 4 Items in Array possible.</summary>
    Private m_ProfileValueArr As Double()
    ''' <summary>
    ''' Warning, ShowMarker and Marker start off or Nothing. The constructors that take a warning
    ''' flag set only Warning.
    ''' </summary>
    Private m_Warning As Boolean = False
    ''' <summary>
    ''' ShowMarker is not tied to Marker. It can be True while Marker is Nothing, so check Marker
    ''' before using it.
    ''' </summary>
    Private m_ShowMarker As Boolean = False
    Private m_Marker As Bookmark = Nothing
    ''' <summary> TankID of the connected Tank </summary>
    Private m_TankID As Integer = 0
    ''' <summary> In 0-100%! </summary>
    Private m_O2 As Single = 21.0
    ''' <summary> In 0-100%! </summary>
    Private m_He As Single = 0.0

    ''' <summary>ValueTuple at Datapoint for every Source. Only 1!</summary>
    Public Property ProfileValue1 As Single
        Get
            ' Filled by the single-value constructors. The array constructor leaves it and
            ' ProfileValue2 to 4 at 0.
            Return m_ProfileValue1
        End Get
        Set(value As Single)
            m_ProfileValue1 = value
        End Set
    End Property

    ''' <summary>ValueTuple at Datapoint for every Source. Only 1!</summary>
    Public Property ProfileValue2 As Single
        Get
            Return m_ProfileValue2
        End Get
        Set(value As Single)
            m_ProfileValue2 = value
        End Set
    End Property

    ''' <summary>ValueTuple at Datapoint for every Source. Only 1!</summary>
    Public Property ProfileValue3 As Single
        Get
            Return m_ProfileValue3
        End Get
        Set(value As Single)
            m_ProfileValue3 = value
        End Set
    End Property

    ''' <summary>ValueTuple at Datapoint for every Source. Only 1!</summary>
    Public Property ProfileValue4 As Single
        Get
            Return m_ProfileValue4
        End Get
        Set(value As Single)
            m_ProfileValue4 = value
        End Set
    End Property

    ''' <summary>ValueTuples at Datapoint for every Source (Up to 4 in an Array!).</summary>
    Public Property ProfileValueArr As Double()
        Get
            ' Nothing unless the array constructor or this setter supplied an array. The
            ' single-value constructors never fill it.
            Return m_ProfileValueArr
        End Get
        Set(value As Double())
            ' The array is kept by reference, so later changes to the caller's array show up here.
            ' Its length is not checked against the limit of four.
            m_ProfileValueArr = value
        End Set
    End Property

    ''' <summary> Raise a warning on this point </summary>
    Public Property Warning As Boolean
        Get
            Return m_Warning
        End Get
        Set(value As Boolean)
            m_Warning = value
        End Set
    End Property

    ''' <summary> Show a Marker at this location </summary>
    Public Property ShowMarker As Boolean
        Get
            Return m_ShowMarker
        End Get
        Set(value As Boolean)
            m_ShowMarker = value
        End Set
    End Property

    ''' <summary> A marker to Show </summary>
    Public Property Marker As Bookmark
        Get
            Return m_Marker
        End Get
        Set(value As Bookmark)
            m_Marker = value
        End Set
    End Property

    ''' <summary> TankID of the connected Tank </summary>
    Public Property TankID As Integer
        Get
            Return m_TankID
        End Get
        Set(value As Integer)
            m_TankID = value
        End Set
    End Property

    ''' <summary> In 0-100%! </summary>
    Public Property O2 As Single
        Get
            ' Defaults to 21, and He to 0, unless the five-argument constructor or the setters
            ' change them.
            Return m_O2
        End Get
        Set(value As Single)
            m_O2 = value
        End Set
    End Property

    ''' <summary> In 0-100%! </summary>
    Public Property He As Single
        Get
            Return m_He
        End Get
        Set(value As Single)
            m_He = value
        End Set
    End Property

    ''' <summary>Create a new Profile Datapoint with no values.</summary>
    Public Sub New()
        ' nothing to initialize
    End Sub

    ''' <summary>Create a new Profile Datapoint with 1 Source of 1 Datapoint.</summary>
    ''' <param name="pProfileValue">ValueTuple of the Datapoint.</param>
    Public Sub New(ByVal pProfileValue As Single)
        ' Set the value of a data point at location 1
        m_ProfileValue1 = pProfileValue
    End Sub

    ''' <summary>Create a new Profile Datapoint with 1 Source of 1 Datapoint and Warning.</summary>
    ''' <param name="pProfileValue">ValueTuple of the Datapoint.</param>
    ''' <param name="pWarning">Flag indicating if the Datapoint has a warning case.</param>
    Public Sub New(ByVal pProfileValue As Single, ByVal pWarning As Boolean)
        ' Set the value of a data point at location 1
        m_ProfileValue1 = pProfileValue
        m_Warning = pWarning
    End Sub

    ''' <summary>Create a new Profile Datapoint with 1 Source of 1 Datapoint, Warning and TankID.</summary>
    ''' <param name="pProfileValue">ValueTuple of the Datapoint.</param>
    ''' <param name="pWarning">Flag indicating if the Datapoint has a warning case.</param>
    ''' <param name="pTankID">Id of the Tank in use for the Datapoint.</param>
    Public Sub New(ByVal pProfileValue As Single, ByVal pWarning As Boolean, ByVal pTankID As Integer)
        ' Set the value of a data point at location 1
        m_ProfileValue1 = pProfileValue
        m_Warning = pWarning
        ' The shorter constructors leave TankID at 0.
        m_TankID = pTankID
    End Sub

    ''' <summary>Create a new Profile Datapoint with 1 Source of 1 Datapoint, Warning, TankID and Gas data.</summary>
    ''' <param name="pProfileValue">ValueTuple of the Datapoint.</param>
    ''' <param name="pWarning">Flag indicating if the Datapoint has a warning case.</param>
    ''' <param name="pTankID">Id of the Tank in use for the Datapoint.</param>
    ''' <param name="pO2">Gasvalue of Oxygen in the Tank.</param>
    ''' <param name="pHe">Gasvalue of Helium in the Tank.</param>
    Public Sub New(ByVal pProfileValue As Single, ByVal pWarning As Boolean, ByVal pTankID As Integer, ByVal pO2 As Single, ByVal pHe As Single)
        ' Set the value of a data point at location 1
        m_ProfileValue1 = pProfileValue
        m_Warning = pWarning
        m_TankID = pTankID
        ' O2 and He are taken as given. Neither is checked against 0 to 100, and their sum is not
        ' checked either, so 32 and 0 are stored as 32 and 0.
        m_O2 = pO2
        m_He = pHe
    End Sub

    ''' <summary>Create a new Profile Datapoint with multiple Sources and Datapoints in an Array (4 max!).</summary>
    ''' <param name="pProfileValueArr">ValueTuple Array of the Datapoint (4 Max!).</param>
    Public Sub New(ByVal pProfileValueArr As Double())
        ' Set the Array of values for a datapoint
        m_ProfileValueArr = pProfileValueArr
    End Sub

End Class
End Namespace
