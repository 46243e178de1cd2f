' Holds descriptive values for a dive computer and for the program that produced its data, as
' plain backing fields behind public properties with no validation or computation. Each property
' carries System.ComponentModel Category and ReadOnly(True) attributes, so a property grid groups
' them under Generator, Suunto Information or XML File and shows them as not editable. The
' attributes do not restrict code, which can still assign every setter. The class implements
' IDiveComputer, so callers can hold it through that interface.
Namespace Alrevo.Download
Public Class SuuntoProperties
    Implements IDiveComputer

    ''' <summary>
    ''' Unknown is 0, so a new instance reports Unknown until Units is assigned, because enum fields
    ''' start at zero.
    ''' </summary>
    Enum UnitTypes
        Unknown = 0
        Metric = 1
        Imperial = 2
    End Enum

    ''' <summary>
    ''' String fields stay Nothing until set, so callers reading them before population must handle
    ''' Nothing.
    ''' </summary>
    Private m_GeneratorName As String
    Private m_GeneratorVendor As String
    Private m_GeneratorVersion As String
    Private m_Model As String
    Private m_Serial As String
    Private m_Vendor As String
    Private m_Version As String
    ''' <summary>
    ''' Dives and MaxDepth are Single, while DiveTime and Timestamp are kept as text, so no parsing
    ''' or format check happens in this class.
    ''' </summary>
    Private m_Dives As Single
    Private m_DiveTime As String
    Private m_MaxDepth As Single
    Private m_PersonalInfo As String
    Private m_Units As UnitTypes
    Private m_Timestamp As String

    ''' <summary>
    ''' ReadOnly(True) only stops editing in a property grid; the public setter below remains usable
    ''' from code.
    ''' </summary>
    <System.ComponentModel.Category("Generator")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property GeneratorName() As String
        Get
            Return m_GeneratorName
        End Get
        Set(ByVal Value As String)
            m_GeneratorName = Value
        End Set
    End Property

    <System.ComponentModel.Category("Generator")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property GeneratorVendor() As String
        Get
            Return m_GeneratorVendor
        End Get
        Set(ByVal Value As String)
            m_GeneratorVendor = Value
        End Set
    End Property

    <System.ComponentModel.Category("Generator")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property GeneratorVersion() As String
        Get
            Return m_GeneratorVersion
        End Get
        Set(ByVal Value As String)
            m_GeneratorVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Category groups the property in the grid under this heading, alongside the other properties
    ''' that carry the same text.
    ''' </summary>
    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Model() As String
        Get
            Return m_Model
        End Get
        Set(ByVal Value As String)
            m_Model = Value
        End Set
    End Property

    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Serial() As String
        Get
            Return m_Serial
        End Get
        Set(ByVal Value As String)
            m_Serial = Value
        End Set
    End Property

    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Vendor() As String
        Get
            Return m_Vendor
        End Get
        Set(ByVal Value As String)
            m_Vendor = Value
        End Set
    End Property

    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Version() As String
        Get
            Return m_Version
        End Get
        Set(ByVal Value As String)
            m_Version = Value
        End Set
    End Property

    ''' <summary>
    ''' Dives is stored as given, so a fractional value assigned here is kept unchanged.
    ''' </summary>
    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Dives() As Single
        Get
            Return m_Dives
        End Get
        Set(ByVal Value As Single)
            m_Dives = Value
        End Set
    End Property

    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property DiveTime() As String
        Get
            Return m_DiveTime
        End Get
        Set(ByVal Value As String)
            m_DiveTime = Value
        End Set
    End Property

    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property MaxDepth() As Single
        Get
            Return m_MaxDepth
        End Get
        Set(ByVal Value As Single)
            m_MaxDepth = Value
        End Set
    End Property

    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property PersonalInfo() As String
        Get
            Return m_PersonalInfo
        End Get
        Set(ByVal Value As String)
            m_PersonalInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' The grid shows the enum member name, for example Metric for a stored value of 1.
    ''' </summary>
    <System.ComponentModel.Category("Suunto Information")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Units() As UnitTypes
        Get
            Return m_Units
        End Get
        Set(ByVal Value As UnitTypes)
            m_Units = Value
        End Set
    End Property

    ''' <summary>
    ''' Timestamp sits in its own XML File category, apart from the device values, and is returned
    ''' exactly as assigned.
    ''' </summary>
    <System.ComponentModel.Category("XML File")> _
    <System.ComponentModel.ReadOnly(True)> _
    Property Timestamp() As String
        Get
            Return m_Timestamp
        End Get
        Set(ByVal Value As String)
            m_Timestamp = Value
        End Set
    End Property
End Class
End Namespace
