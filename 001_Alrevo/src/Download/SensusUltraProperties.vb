' Extends the Sensus property set with device counters, clock and sensor readings, plus four
' settings that the grid lets the user edit. The settings are editable because Interval is marked
' ReadOnly(False) and the other three carry no ReadOnly attribute. Their DefaultValue attributes
' only tell the grid which value counts as default for reset and bold display; they do not
' initialize fields, so every field starts at zero until set.
Imports System.ComponentModel

Namespace Alrevo.Download

  Public Class SensusUltraProperties
    Inherits SensusProProperties
    Implements IDiveComputer

#Region "Private variables"
    Private m_BootCount As Integer
    Private m_BootTime As Integer
    Private m_DiveCount As Long
    Private m_RTC As Long
    Private m_Temperature As Single
    Private m_Pressure As Integer
    ''' <summary>
    ''' Separate from the base class m_Interval: Interval here hides the base property of the same
    ''' signature, so which field is read depends on the declared type of the reference used.
    ''' </summary>
    Private m_Interval As Integer
    Private m_Threshold As Integer
    Private m_EndCount As Integer
    Private m_Averaging As Integer
#End Region

#Region "Properties"
    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property BootCount() As Integer
      Get
        Return Me.m_BootCount
      End Get
      Set(ByVal value As Integer)
        Me.m_BootCount = value
      End Set
    End Property

    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property BootTime() As Integer
      Get
        Return Me.m_BootTime
      End Get
      Set(ByVal value As Integer)
        Me.m_BootTime = value
      End Set
    End Property

    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property DiveCount() As Long
      Get
        Return Me.m_DiveCount
      End Get
      Set(ByVal value As Long)
        Me.m_DiveCount = value
      End Set
    End Property

    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property RTC() As Long
      Get
        Return Me.m_RTC
      End Get
      Set(ByVal value As Long)
        Me.m_RTC = value
      End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid like the base Voltage, and kept in the same Sensus Sensor category.
    ''' </summary>
    <[ReadOnly](True), _
     Browsable(False), _
     Category("Sensus Sensor")> _
    Public Property Temperature() As Single
      Get
        Return Me.m_Temperature
      End Get
      Set(ByVal value As Single)
        Me.m_Temperature = value
      End Set
    End Property

    <[ReadOnly](True), _
     Browsable(False), _
     Category("Sensus Sensor")> _
    Public Property Pressure() As Integer
      Get
        Return Me.m_Pressure
      End Get
      Set(ByVal value As Integer)
        Me.m_Pressure = value
      End Set
    End Property

    <[ReadOnly](False), _
     DefaultValue(10), _
     Category("Sensus Settings"), _
     Description("Sampling interval, in seconds")> _
    Public Overloads Property Interval() As Integer
      Get
        Return Me.m_Interval
      End Get
      Set(ByVal value As Integer)
        Me.m_Interval = value
      End Set
    End Property

    ''' <summary>
    ''' The grid treats 1111 as the default, so the zero left by construction shows as a changed
    ''' value.
    ''' </summary>
    <DefaultValue(1111), _
     Category("Sensus Settings"), _
     Description("Activation pressure, in mbar")> _
     Public Property Threshold() As Integer
        Get
          Return Me.m_Threshold
        End Get
        Set(ByVal value As Integer)
          Me.m_Threshold = value
        End Set
    End Property

    ''' <summary>
    ''' Per the Description this counts samples, not seconds: 15 samples at the default 10-second
    ''' Interval would span 150 seconds.
    ''' </summary>
    <DefaultValue(15), _
     Category("Sensus Settings"), _
     Description("Number of samples shallower than threshold after which to terminate a dive")> _
     Public Property EndCount() As Integer
      Get
        Return Me.m_EndCount
      End Get
      Set(ByVal value As Integer)
        Me.m_EndCount = value
      End Set
    End Property

    <DefaultValue(1), _
     Category("Sensus Settings"), _
     Description("Number of pressure readings to average per data point")> _
     Public Property Averaging() As Integer
      Get
        Return Me.m_Averaging
      End Get
      Set(ByVal value As Integer)
        Me.m_Averaging = value
      End Set
    End Property

#End Region

  End Class

End Namespace
