' Holds device information for a dive computer as a plain set of field-backed properties behind
' the IDiveComputer interface, with no validation or conversion in any accessor. The ReadOnly,
' Browsable and Category attributes only shape how a PropertyGrid shows the values; code can still
' set every property.
Imports System.ComponentModel

Namespace Alrevo.Download

  Public Class SensusProProperties
    Implements IDiveComputer

#Region "Private variables"
    Private m_Serial As String
    Private m_TypeID As Integer
    Private m_SensusType As String
    Private m_Firmware As String
    ''' <summary>
    ''' The subclass SensusUltraProperties declares its own m_Interval and an Overloads Interval, so
    ''' a value set through a SensusProProperties-typed reference lands here and is not seen through
    ''' the subclass property.
    ''' </summary>
    Private m_Interval As Integer
    Private m_Voltage As Single
#End Region

#Region "Properties"
    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property Firmware() As String
      Get
        Return Me.m_Firmware
      End Get
      Set(ByVal value As String)
        Me.m_Firmware = value
      End Set
    End Property

    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property Serial() As String
      Get
        Return Me.m_Serial
      End Get
      Set(ByVal value As String)
        Me.m_Serial = value
      End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides this from the grid, yet it stays readable and settable from code.
    ''' </summary>
    <[ReadOnly](True), _
     Browsable(False), _
     Category("Sensus Information")> _
    Public Property TypeID() As Integer
      Get
        Return Me.m_TypeID
      End Get
      Set(ByVal value As Integer)
        Me.m_TypeID = value
      End Set
    End Property

    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property SensusType() As String
      Get
        Return Me.m_SensusType
      End Get
      Set(ByVal value As String)
        Me.m_SensusType = value
      End Set
    End Property

    <[ReadOnly](True), _
     Category("Sensus Information")> _
    Public Property Interval() As Integer
      Get
        Return Me.m_Interval
      End Get
      Set(ByVal value As Integer)
        Me.m_Interval = value
      End Set
    End Property

    <[ReadOnly](True), _
     Browsable(False), _
     Category("Sensus Sensor")> _
    Public Property Voltage() As Single
      Get
        Return Me.m_Voltage
      End Get
      Set(ByVal value As Single)
        Me.m_Voltage = value
      End Set
    End Property

#End Region

  End Class


End Namespace
