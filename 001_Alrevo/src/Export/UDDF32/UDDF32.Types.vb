Imports System.Xml.Serialization

' The UDDF 3.2 types that the classes beside this file and the UDDF 3.2 export use, with the members
' the export fills. Element and attribute names follow the UDDF 3.2 schema.
Namespace Alrevo.Export.UDDF32

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class contactType
        ''' <summary>
        ''' XmlElement on an array writes one phone element per entry directly inside contact, with
        ''' no wrapper element, and a Nothing array writes none; the four arrays below behave the
        ''' same way.
        ''' </summary>
        <XmlElement("phone")> Public Property phone As String()
        <XmlElement("mobilephone")> Public Property mobilephone As String()
        <XmlElement("fax")> Public Property fax As String()
        <XmlElement("email")> Public Property email As String()
        <XmlElement("homepage")> Public Property homepage As String()
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class manufacturerType
        ''' <summary>
        ''' XmlAttribute puts id on the manufacturer element itself, and a Nothing id leaves the
        ''' attribute out; every id attribute in these types works this way.
        ''' </summary>
        <XmlAttribute()> Public Property id As String
        ''' <summary>
        ''' Properties with no attribute become child elements named after the property and are
        ''' written in declaration order, so moving a property moves its element in the output; a
        ''' Nothing name or contact is skipped.
        ''' </summary>
        Public Property name As String
        Public Property contact As contactType
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class shopType
        <XmlAttribute()> Public Property id As String
        Public Property name As String
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class tripType
        <XmlAttribute()> Public Property id As String
        Public Property name As String
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class trippartType
        Inherits simpleNamedType
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class placeType
        Inherits simpleNamedType
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class indoorType
        Inherits simpleNamedType
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class wreckType
        Inherits simpleNamedType
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class mediadata
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class uddfDecomodel
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class tablegeneration
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class diver
        Public Property owner As personType
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class personType
        <XmlAttribute()> Public Property id As String
        Public Property personal As personalType
        Public Property address As addressType
        Public Property contact As contactType
        ''' <summary>
        ''' XmlArrayItem adds a wrapper: a two-entry array is written as one medical element holding
        ''' two examination elements, and IsNullable False makes a Nothing entry disappear instead
        ''' of being written as a nil element.
        ''' </summary>
        <XmlArrayItem("examination", IsNullable:=False)> Public Property medical As examinationType()
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class personalType
        Public Property firstname As String
        Public Property lastname As String
        Public Property birthdate As encapsulatedDateTimeType
        Public Property bloodgroup As String
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class examinationType
        Public Property datetime As Date
        ''' <summary>
        ''' The serializer pairs datetime with this XmlIgnore flag by name and writes datetime only
        ''' when the flag is True, so setting a date without also setting the flag produces no
        ''' element; the flag starts out False.
        ''' </summary>
        <XmlIgnore()> Public Property datetimeSpecified As Boolean
        ''' <summary>
        ''' Written as one notes element holding one para element per string, in array order.
        ''' </summary>
        <XmlArrayItem("para", IsNullable:=False)> Public Property notes As String()
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class divesite
        <XmlElement("site")> Public Property site As siteType()
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class siteType
        <XmlAttribute()> Public Property id As String
        Public Property name As String
        Public Property geography As geographyType
        ''' <summary>
        ''' Unlike notes below, ratings are repeated rating elements placed directly inside site,
        ''' with no wrapper element.
        ''' </summary>
        <XmlElement("rating")> Public Property rating As ratingType()
        Public Property sitedata As sitedataType
        <XmlArrayItem("para", IsNullable:=False)> Public Property notes As String()
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class geographyType
        Public Property address As addressType
        ''' <summary>
        ''' A Double can't be Nothing, so latitudeSpecified is the only way to leave latitude out:
        ''' 48.2 with the flag False writes nothing. Values go through XmlConvert, so the decimal
        ''' point is the same in every culture.
        ''' </summary>
        Public Property latitude As Double
        <XmlIgnore()> Public Property latitudeSpecified As Boolean
        Public Property longitude As Double
        <XmlIgnore()> Public Property longitudeSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class ratingType
        ''' <summary>
        ''' There is no Specified flag here, so ratingvalue is always written, as 0 when it is never
        ''' set.
        ''' </summary>
        Public Property ratingvalue As Integer
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class sitedataType
        Public Property maximumdepth As Double
        <XmlIgnore()> Public Property maximumdepthSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class mixType
        <XmlAttribute()> Public Property id As String
        Public Property name As String
        ''' <summary>
        ''' o2 and he each need their own flag; a mix with only o2Specified set writes o2 and no he
        ''' element.
        ''' </summary>
        Public Property o2 As Double
        <XmlIgnore()> Public Property o2Specified As Boolean
        Public Property he As Double
        <XmlIgnore()> Public Property heSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class repetitiongroupType
        <XmlAttribute()> Public Property id As String
        <XmlElement("dive")> Public Property dive As diveType()
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class diveType
        <XmlAttribute()> Public Property id As String
        Public Property informationbeforedive As informationbeforediveType
        ''' <summary>
        ''' Written as a samples element holding one waypoint element per entry, in array order.
        ''' </summary>
        <XmlArrayItem("waypoint", IsNullable:=False)> Public Property samples As waypointType()
        Public Property informationafterdive As informationafterdiveType
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class informationbeforediveType
        <XmlElement("link")> Public Property link As linkType()
        Public Property divenumber As String
        ''' <summary>
        ''' This datetime has no Specified flag, so it is always written; a date never set comes out
        ''' as the Date default of 0001-01-01 00:00:00.
        ''' </summary>
        Public Property datetime As Date
        Public Property airtemperature As Double
        <XmlIgnore()> Public Property airtemperatureSpecified As Boolean
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class informationafterdiveType
        ''' <summary>
        ''' greatestdepth and diveduration have no flags and are always written, even as 0, while
        ''' averagedepth and lowesttemperature appear only when their flags are True.
        ''' </summary>
        Public Property greatestdepth As Double
        Public Property averagedepth As Double
        <XmlIgnore()> Public Property averagedepthSpecified As Boolean
        Public Property diveduration As Double
        Public Property lowesttemperature As Double
        <XmlIgnore()> Public Property lowesttemperatureSpecified As Boolean
        Public Property rating As ratingType
        <XmlArrayItem("para", IsNullable:=False)> Public Property notes As String()
    End Class

    <XmlType([Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class waypointType
        Public Property cns As Double
        <XmlIgnore()> Public Property cnsSpecified As Boolean
        ''' <summary>
        ''' Each entry is its own decostop element directly inside waypoint, with no wrapper
        ''' element.
        ''' </summary>
        <XmlElement("decostop")> Public Property decostop As waypointTypeDecostop()
        ''' <summary>
        ''' A waypoint with only depth 12.5 and divetime 60 must set depthSpecified and
        ''' divetimeSpecified, otherwise neither value appears in the waypoint.
        ''' </summary>
        Public Property depth As Double
        <XmlIgnore()> Public Property depthSpecified As Boolean
        Public Property divetime As Double
        <XmlIgnore()> Public Property divetimeSpecified As Boolean
        Public Property heading As Double
        <XmlIgnore()> Public Property headingSpecified As Boolean
        <XmlElement("measuredpo2")> Public Property measuredpo2 As waypointTypeMeasuredpo2()
        Public Property nodecotime As Double
        <XmlIgnore()> Public Property nodecotimeSpecified As Boolean
        Public Property otu As Double
        <XmlIgnore()> Public Property otuSpecified As Boolean
        Public Property pulserate As Double
        <XmlIgnore()> Public Property pulserateSpecified As Boolean
        Public Property remainingbottomtime As Double
        <XmlIgnore()> Public Property remainingbottomtimeSpecified As Boolean
        ''' <summary>
        ''' setmarker and switchmix are reference types without flags, so they are written only when
        ''' not Nothing.
        ''' </summary>
        Public Property setmarker As String
        Public Property switchmix As linkType
        <XmlElement("tankpressure")> Public Property tankpressure As waypointTypeTankpressure()
        Public Property temperature As Double
        <XmlIgnore()> Public Property temperatureSpecified As Boolean
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class waypointTypeDecostop
        ''' <summary>
        ''' Both values are attributes without flags, so every decostop carries decodepth and
        ''' duration, even when they are 0.
        ''' </summary>
        <XmlAttribute()> Public Property decodepth As Double
        <XmlAttribute()> Public Property duration As Double
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class waypointTypeMeasuredpo2
        <XmlAttribute()> Public Property ref As String
        <XmlText()> Public Property Value As Double
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.streit.cc/uddf/3.2/")>
    Partial Public Class waypointTypeTankpressure
        ''' <summary>
        ''' ref becomes an attribute and Value the element text: ref "tank1" with Value 200 is
        ''' written as a tankpressure element with ref="tank1" and content 200.
        ''' </summary>
        <XmlAttribute()> Public Property ref As String
        <XmlText()> Public Property Value As Double
    End Class

End Namespace
