' Holds the settings and status values of an Aladin dive computer for display, extending
' MemomouseProperties with fields of its own. Each property is a plain get/set over one private
' field, with no validation or conversion. The ComponentModel attributes group the values under
' categories and mark them read-only for property-grid style editors, while the public setters
' still let code fill them in after a download.
Namespace Alrevo.Download
Public Class AladinProperties
    Inherits MemomouseProperties
    Implements IDiveComputer

    ''' <summary>
    ''' Unknown is the first member, so its value is 0 and a new instance reports Unknown until
    ''' Units is set.
    ''' </summary>
    Public Enum UnitTypes
        Unknown
        Metric
        Imperial
    End Enum

    Private m_Units As UnitTypes
    Private m_Beeper As Boolean

    ''' <summary>
    ''' These Byte settings are stored exactly as assigned; their ranges and meaning are left to the
    ''' code that fills them.
    ''' </summary>
    Private m_SCRvvO2max As Byte
    Private m_SCRSensitivity As Byte
    Private m_NitroxReset As Byte
    Private m_NitroxPO2max As Single
    Private m_ReservePressure As Byte
    Private m_BreathWarning As Byte

    ''' <summary>
    ''' Battery is a Single so it can hold a fractional value, and it is kept apart from the
    ''' BatteryWarning flag.
    ''' </summary>
    Private m_Battery As Single
    Private m_BatteryWarning As Boolean

    Private m_DiveCount As Integer

    ''' <summary>
    ''' ReadOnly(True) only affects designers and property grids, so code can still call the setter.
    ''' </summary>
    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Aladin Information")> _
    Public Property DiveCount() As Integer
        Get
            Return m_DiveCount
        End Get
        Set(ByVal value As Integer)
            m_DiveCount = value
        End Set
    End Property

    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Aladin Information")> _
    Public Property Battery() As Single
        Get
            Return m_Battery
        End Get
        Set(ByVal value As Single)
            m_Battery = value
        End Set
    End Property

    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Aladin Information")> _
    Public Property BatteryWarning() As Boolean
        Get
            Return m_BatteryWarning
        End Get
        Set(ByVal value As Boolean)
            m_BatteryWarning = value
        End Set
    End Property

    <ComponentModel.ReadOnly(True)> _
        <ComponentModel.Category("Aladin Information")> _
        Public Property Beeper() As Boolean
        Get
            Return m_Beeper
        End Get
        Set(ByVal value As Boolean)
            m_Beeper = value
        End Set
    End Property

    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Aladin Information")> _
    Public Property Units() As UnitTypes
        Get
            Return m_Units
        End Get
        Set(ByVal value As UnitTypes)
            m_Units = value
        End Set
    End Property


    ''' <summary>
    ''' The description gives bar as the unit, but the setter stores any Byte from 0 to 255
    ''' unchanged, and the Units setting does not convert it.
    ''' </summary>
    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Aladin Information")> _
    <ComponentModel.Description("Reserve pressure in bar")> _
    <ComponentModel.DisplayName("Reserve Pressure")> _
    Public Property ReservePressure() As Byte
        Get
            Return m_ReservePressure
        End Get
        Set(ByVal value As Byte)
            m_ReservePressure = value
        End Set
    End Property


    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Aladin Information")> _
    Public Property BreathWarning() As Byte
        Get
            Return m_BreathWarning
        End Get
        Set(ByVal value As Byte)
            m_BreathWarning = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike NitroxReset, the pO2 limit is a Single so it can hold a fractional value.
    ''' </summary>
    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Nitrox")> _
    Public Property NitroxPO2max() As Single
        Get
            Return m_NitroxPO2max
        End Get
        Set(ByVal value As Single)
            m_NitroxPO2max = value
        End Set
    End Property

    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("Nitrox")> _
    Public Property NitroxReset() As Byte
        Get
            Return m_NitroxReset
        End Get
        Set(ByVal value As Byte)
            m_NitroxReset = value
        End Set
    End Property

    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("O2")> _
    Public Property SCRvvO2max() As Byte
        Get
            Return m_SCRvvO2max
        End Get
        Set(ByVal value As Byte)
            m_SCRvvO2max = value
        End Set
    End Property

    ''' <summary>
    ''' Like SCRvvO2max, this value sits under the O2 category and is stored as a Byte exactly as
    ''' assigned.
    ''' </summary>
    <ComponentModel.ReadOnly(True)> _
    <ComponentModel.Category("O2")> _
    Public Property SCRSensitivity() As Byte
        Get
            Return m_SCRSensitivity
        End Get
        Set(ByVal value As Byte)
            m_SCRSensitivity = value
        End Set
    End Property

End Class
End Namespace
