Namespace Alrevo.Logbook
''' <summary>Class for a profile data point to build a profile, used by the ProfileBuilder.
''' </summary>
''' <remarks></remarks>
Public Class ProfileBuilderPoint

    ''' <summary>
    ''' Time is kept as text and never parsed here. The parameterless constructor leaves it Nothing
    ''' until SetTime is called, so readers must allow for a point without a time.
    ''' </summary>
    Private m_Time As String
    ''' <summary>
    ''' Numeric fields start at 0 and flags at False, so a value that was never set cannot be told
    ''' apart from a measured zero.
    ''' </summary>
    Private m_Depth, m_Temperature As Single
    ''' <summary>
    ''' Deco and the four warning flags are independent. Nothing here keeps them consistent with
    ''' each other or with the depth.
    ''' </summary>
    Private m_Deco, m_WarningRBT, m_WarningAscent, m_WarningMissedStop, m_WarningWork As Boolean
    ''' <summary>
    ''' One pressure per tank, for at most three tanks. TankID below says which tank is in use at
    ''' this point.
    ''' </summary>
    Private m_Tank1, m_Tank2, m_Tank3 As Single
    ''' <summary>
    ''' Whole-number values. No range is checked, so a heading, heart rate or stop depth is stored
    ''' exactly as set.
    ''' </summary>
    Private m_TankID, m_RBT, m_Heartrate, m_Compass, m_DecoTime, m_StopTime, m_StopDepth As Integer
    ''' <summary>
    ''' Fractional values are stored exactly as set. OTU and CNS are only carried here, not
    ''' accumulated or derived.
    ''' </summary>
    Private m_PO21, m_PO22, m_PO23, m_OTU, m_CNS, m_Setpoint As Single

    ''' <summary>The Time of the Profile Datapoint. Must be supplied and changes via SetTime(String)</summary>
    Public ReadOnly Property Time As String
        Get
            ' Read-only, so Time can change only through the constructor or SetTime, never by
            ' assigning this property.
            Return m_Time
        End Get
    End Property

    ''' <summary>The Depth of the Profile Datapoint.</summary>
    Public Property Depth As Single
        Get
            Return m_Depth
        End Get
        Set(value As Single)
            ' Not clamped: negative or zero depths are stored as given.
            m_Depth = value
        End Set
    End Property

    ''' <summary>Indicates, if the Datapoint is part of a Decompression Stop</summary>
    Public Property Deco As Boolean
        Get
            Return m_Deco
        End Get
        Set(value As Boolean)
            m_Deco = value
        End Set
    End Property

    ''' <summary>Indicates, if the Datapoint has a Warning for "Below Remaining Bottom Time"</summary>
    Public Property WarningRBT As Boolean
        Get
            Return m_WarningRBT
        End Get
        Set(value As Boolean)
            m_WarningRBT = value
        End Set
    End Property

    ''' <summary>Indicates, if the Datapoint has a Warning for "Ascent Rate too high"</summary>
    Public Property WarningAscent As Boolean
        Get
            Return m_WarningAscent
        End Get
        Set(value As Boolean)
            m_WarningAscent = value
        End Set
    End Property

    ''' <summary>Indicates, if the Datapoint has a Warning for "Missed Decompression Stop"</summary>
    Public Property WarningMissedStop As Boolean
        Get
            Return m_WarningMissedStop
        End Get
        Set(value As Boolean)
            m_WarningMissedStop = value
        End Set
    End Property

    ''' <summary>Indicates, if the Datapoint has a Warning for "Exceeding the Air Consumption Rate"</summary>
    Public Property WarningWork As Boolean
        Get
            Return m_WarningWork
        End Get
        Set(value As Boolean)
            m_WarningWork = value
        End Set
    End Property

    ''' <summary>The Temperature of the Profile Datapoint.</summary>
    Public Property Temperature As Single
        Get
            Return m_Temperature
        End Get
        Set(value As Single)
            m_Temperature = value
        End Set
    End Property

    ''' <summary>The Tank Pressure of Tank 1 of the Profile Datapoint.</summary>
    Public Property Tank1 As Single
        Get
            Return m_Tank1
        End Get
        Set(value As Single)
            m_Tank1 = value
        End Set
    End Property

    ''' <summary>The Tank Pressure of Tank 2 of the Profile Datapoint.</summary>
    Public Property Tank2 As Single
        Get
            Return m_Tank2
        End Get
        Set(value As Single)
            m_Tank2 = value
        End Set
    End Property

    ''' <summary>The Tank Pressure of Tank 3 of the Profile Datapoint.</summary>
    Public Property Tank3 As Single
        Get
            Return m_Tank3
        End Get
        Set(value As Single)
            m_Tank3 = value
        End Set
    End Property

    ''' <summary>The TankID of the Tank, which is connected (used) at the given datapoint.</summary>
    Public Property TankID As Integer
        Get
            Return m_TankID
        End Get
        Set(value As Integer)
            m_TankID = value
        End Set
    End Property

    ''' <summary>The Remaining Bottom Time (RBT) of the Profile Datapoint.</summary>
    Public Property RBT As Integer
        Get
            Return m_RBT
        End Get
        Set(value As Integer)
            m_RBT = value
        End Set
    End Property

    ''' <summary>The Heartrate of the Profile Datapoint.</summary>
    Public Property Heartrate As Integer
        Get
            Return m_Heartrate
        End Get
        Set(value As Integer)
            m_Heartrate = value
        End Set
    End Property

    ''' <summary>The Compass Heading of the Profile Datapoint.</summary>
    Public Property Compass As Integer
        Get
            Return m_Compass
        End Get
        Set(value As Integer)
            m_Compass = value
        End Set
    End Property

    ''' <summary>The Decompression Time of the Profile Datapoint.</summary>
    Public Property DecoTime As Integer
        Get
            Return m_DecoTime
        End Get
        Set(value As Integer)
            m_DecoTime = value
        End Set
    End Property

    ''' <summary>The lenght of the Decompression Stop of the Profile Datapoint.</summary>
    Public Property StopTime As Integer
        Get
            Return m_StopTime
        End Get
        Set(value As Integer)
            m_StopTime = value
        End Set
    End Property

    ''' <summary>The Depth of the Decompression Stop of the Profile Datapoint.</summary>
    Public Property StopDepth As Integer
        Get
            Return m_StopDepth
        End Get
        Set(value As Integer)
            m_StopDepth = value
        End Set
    End Property

    ''' <summary>The Partial Pressure Oxygen 1 of the Profile Datapoint.</summary>
    Public Property PO21 As Single
        Get
            Return m_PO21
        End Get
        Set(value As Single)
            m_PO21 = value
        End Set
    End Property

    ''' <summary>The Partial Pressure Oxygen 2 of the Profile Datapoint.</summary>
    Public Property PO22 As Single
        Get
            Return m_PO22
        End Get
        Set(value As Single)
            m_PO22 = value
        End Set
    End Property

    ''' <summary>The Partial Pressure Oxygen 3 of the Profile Datapoint.</summary>
    Public Property PO23 As Single
        Get
            Return m_PO23
        End Get
        Set(value As Single)
            m_PO23 = value
        End Set
    End Property

    ''' <summary>The Oxygen Tolerance Unit (OTU) of the Profile Datapoint.</summary>
    Public Property OTU As Single
        Get
            Return m_OTU
        End Get
        Set(value As Single)
            m_OTU = value
        End Set
    End Property

    ''' <summary>The Central Nervous System Oxygen Toxicity (CNS) of the Profile Datapoint.</summary>
    Public Property CNS As Single
        Get
            Return m_CNS
        End Get
        Set(value As Single)
            m_CNS = value
        End Set
    End Property

    ''' <summary>The actual Setpoint of the Profile Datapoint.</summary>
    Public Property Setpoint As Single
        Get
            Return m_Setpoint
        End Get
        Set(value As Single)
            m_Setpoint = value
        End Set
    End Property

    ''' <summary>Create Profile Datapoint without time information.</summary>
    Public Sub New()
    End Sub

    ''' <summary>Create Profile Datapoint with time information.</summary>
    ''' <param name="pTime">Timeinfo of the Profile Datapoint (UTC).</param>
    Public Sub New(ByVal pTime As String)
        ' The text is stored unchecked; an empty string or Nothing is accepted.
        m_Time = pTime
    End Sub

    ''' <summary>Change/Set the time for the Profile Datapoint.</summary>
    ''' <param name="pTime">Time (UTC).</param>
    Public Sub SetTime(ByVal pTime As String)
        ' Overwrites any earlier time, so a point can be re-stamped after its values have been
        ' filled in.
        m_Time = pTime
    End Sub

End Class
End Namespace
