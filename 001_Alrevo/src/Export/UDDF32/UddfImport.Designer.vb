Namespace Alrevo.Export.UDDF32
''' <remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/"),  _
 Global.System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class uddf
    
    Private generatorField As generator
    
    Private mediadataField As mediadata
    
    Private makerField() As manufacturerType
    
    Private businessField() As shopType
    
    Private diverField As diver
    
    Private divesiteField As divesite
    
    Private divetripField() As tripType
    
    Private gasdefinitionsField() As mixType
    
    Private decomodelField As uddfDecomodel
    
    Private profiledataField() As repetitiongroupType
    
    Private tablegenerationField As tablegeneration
    
    Private divecomputercontrolField As divecomputercontrol
    
    Private versionField As String
    
    '''<remarks/>
    Public Property generator() As generator
        Get
            Return Me.generatorField
        End Get
        Set
            Me.generatorField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property mediadata() As mediadata
        Get
            Return Me.mediadataField
        End Get
        Set
            Me.mediadataField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("manufacturer", IsNullable:=false)>  _
    Public Property maker() As manufacturerType()
        Get
            Return Me.makerField
        End Get
        Set
            Me.makerField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("shop", IsNullable:=false)>  _
    Public Property business() As shopType()
        Get
            Return Me.businessField
        End Get
        Set
            Me.businessField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property diver() As diver
        Get
            Return Me.diverField
        End Get
        Set
            Me.diverField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property divesite() As divesite
        Get
            Return Me.divesiteField
        End Get
        Set
            Me.divesiteField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("trip", IsNullable:=false)>  _
    Public Property divetrip() As tripType()
        Get
            Return Me.divetripField
        End Get
        Set
            Me.divetripField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("mix", IsNullable:=false)>  _
    Public Property gasdefinitions() As mixType()
        Get
            Return Me.gasdefinitionsField
        End Get
        Set
            Me.gasdefinitionsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property decomodel() As uddfDecomodel
        Get
            Return Me.decomodelField
        End Get
        Set
            Me.decomodelField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("repetitiongroup", IsNullable:=false)>  _
    Public Property profiledata() As repetitiongroupType()
        Get
            Return Me.profiledataField
        End Get
        Set
            Me.profiledataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property tablegeneration() As tablegeneration
        Get
            Return Me.tablegenerationField
        End Get
        Set
            Me.tablegenerationField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property divecomputercontrol() As divecomputercontrol
        Get
            Return Me.divecomputercontrolField
        End Get
        Set
            Me.divecomputercontrolField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property version() As String
        Get
            Return Me.versionField
        End Get
        Set
            Me.versionField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/"),  _
 Global.System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class generator
    Inherits Alrevo.Export.UDDF32.simpleNamedType
    
    Private typeField As generatorType
    
    Private typeFieldSpecified As Boolean
    
    Private linkField As linkType
    
    Private manufacturerField As manufacturerType
    
    Private versionField As String
    
    Private datetimeField As Date
    
    Private datetimeFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property type() As generatorType
        Get
            Return Me.typeField
        End Get
        Set
            Me.typeField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property typeSpecified() As Boolean
        Get
            Return Me.typeFieldSpecified
        End Get
        Set
            Me.typeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property link() As linkType
        Get
            Return Me.linkField
        End Get
        Set
            Me.linkField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property manufacturer() As manufacturerType
        Get
            Return Me.manufacturerField
        End Get
        Set
            Me.manufacturerField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property version() As String
        Get
            Return Me.versionField
        End Get
        Set
            Me.versionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property datetime() As Date
        Get
            Return Me.datetimeField
        End Get
        Set
            Me.datetimeField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property datetimeSpecified() As Boolean
        Get
            Return Me.datetimeFieldSpecified
        End Get
        Set
            Me.datetimeFieldSpecified = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class linkType
    
    Private refField As String
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute(DataType:="IDREF")>  _
    Public Property ref() As String
        Get
            Return Me.refField
        End Get
        Set
            Me.refField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class divecomputerdumpType
    
    Private linkField As linkType
    
    Private datetimeField As Date
    
    Private dcdumpField() As Byte
    
    '''<remarks/>
    Public Property link() As linkType
        Get
            Return Me.linkField
        End Get
        Set
            Me.linkField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property datetime() As Date
        Get
            Return Me.datetimeField
        End Get
        Set
            Me.datetimeField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
    Public Property dcdump() As Byte()
        Get
            Return Me.dcdumpField
        End Get
        Set
            Me.dcdumpField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class getdcdataType
    
    Private getdcalldataField As String
    
    Private getdcgeneratordataField As String
    
    Private getdcownerdataField As String
    
    Private getdcbuddydataField As String
    
    Private getdcgasdefinitionsdataField As String
    
    Private getdcdivesitedataField As String
    
    Private getdcdivetripdataField As String
    
    Private getdcprofiledataField As String
    
    '''<remarks/>
    Public Property getdcalldata() As String
        Get
            Return Me.getdcalldataField
        End Get
        Set
            Me.getdcalldataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcgeneratordata() As String
        Get
            Return Me.getdcgeneratordataField
        End Get
        Set
            Me.getdcgeneratordataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcownerdata() As String
        Get
            Return Me.getdcownerdataField
        End Get
        Set
            Me.getdcownerdataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcbuddydata() As String
        Get
            Return Me.getdcbuddydataField
        End Get
        Set
            Me.getdcbuddydataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcgasdefinitionsdata() As String
        Get
            Return Me.getdcgasdefinitionsdataField
        End Get
        Set
            Me.getdcgasdefinitionsdataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcdivesitedata() As String
        Get
            Return Me.getdcdivesitedataField
        End Get
        Set
            Me.getdcdivesitedataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcdivetripdata() As String
        Get
            Return Me.getdcdivetripdataField
        End Get
        Set
            Me.getdcdivetripdataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property getdcprofiledata() As String
        Get
            Return Me.getdcprofiledataField
        End Get
        Set
            Me.getdcprofiledataField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcalarmtimeType
    
    Private acknowledgeField As String
    
    Private periodField As Single
    
    Private periodFieldSpecified As Boolean
    
    Private alarmTypeField As UShort
    
    '''<remarks/>
    Public Property acknowledge() As String
        Get
            Return Me.acknowledgeField
        End Get
        Set
            Me.acknowledgeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property period() As Single
        Get
            Return Me.periodField
        End Get
        Set
            Me.periodField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property periodSpecified() As Boolean
        Get
            Return Me.periodFieldSpecified
        End Get
        Set
            Me.periodFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property alarmType() As UShort
        Get
            Return Me.alarmTypeField
        End Get
        Set
            Me.alarmTypeField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcdivedepthalarmType
    
    Private dcalarmdepthField As Single
    
    Private dcalarmField As dcalarmType
    
    '''<remarks/>
    Public Property dcalarmdepth() As Single
        Get
            Return Me.dcalarmdepthField
        End Get
        Set
            Me.dcalarmdepthField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dcalarm() As dcalarmType
        Get
            Return Me.dcalarmField
        End Get
        Set
            Me.dcalarmField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcalarmType
    
    Private acknowledgeField As String
    
    Private periodField As Single
    
    Private periodFieldSpecified As Boolean
    
    Private alarmTypeField As UShort
    
    '''<remarks/>
    Public Property acknowledge() As String
        Get
            Return Me.acknowledgeField
        End Get
        Set
            Me.acknowledgeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property period() As Single
        Get
            Return Me.periodField
        End Get
        Set
            Me.periodField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property periodSpecified() As Boolean
        Get
            Return Me.periodFieldSpecified
        End Get
        Set
            Me.periodFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property alarmType() As UShort
        Get
            Return Me.alarmTypeField
        End Get
        Set
            Me.alarmTypeField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcgasdefinitionsdataType
    
    Private setdcallgasdefinitionsField As String
    
    Private setdcgasdataField() As String
    
    '''<remarks/>
    Public Property setdcallgasdefinitions() As String
        Get
            Return Me.setdcallgasdefinitionsField
        End Get
        Set
            Me.setdcallgasdefinitionsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("setdcgasdata", DataType:="IDREF")>  _
    Public Property setdcgasdata() As String()
        Get
            Return Me.setdcgasdataField
        End Get
        Set
            Me.setdcgasdataField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcendndtalarmType
    
    Private dcalarmField As dcalarmType
    
    '''<remarks/>
    Public Property dcalarm() As dcalarmType
        Get
            Return Me.dcalarmField
        End Get
        Set
            Me.dcalarmField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcdivetimealarmType
    
    Private timespanField As Single
    
    Private dcalarmField As dcalarmType
    
    '''<remarks/>
    Public Property timespan() As Single
        Get
            Return Me.timespanField
        End Get
        Set
            Me.timespanField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dcalarm() As dcalarmType
        Get
            Return Me.dcalarmField
        End Get
        Set
            Me.dcalarmField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcdivesitedataType
    
    Private divesiteField As String
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute(DataType:="IDREF")>  _
    Public Property divesite() As String
        Get
            Return Me.divesiteField
        End Get
        Set
            Me.divesiteField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcdivepo2alarmType
    
    Private maximumpo2Field As Single
    
    Private dcalarmField As dcalarmType
    
    '''<remarks/>
    Public Property maximumpo2() As Single
        Get
            Return Me.maximumpo2Field
        End Get
        Set
            Me.maximumpo2Field = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dcalarm() As dcalarmType
        Get
            Return Me.dcalarmField
        End Get
        Set
            Me.dcalarmField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcalarmWithDepthType
    
    Private dcalarmdepthField As Single
    
    Private dcalarmField As dcalarmType
    
    '''<remarks/>
    Public Property dcalarmdepth() As Single
        Get
            Return Me.dcalarmdepthField
        End Get
        Set
            Me.dcalarmdepthField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property dcalarm() As dcalarmType
        Get
            Return Me.dcalarmField
        End Get
        Set
            Me.dcalarmField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcbuddydataType
    
    Private buddyField As String
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute(DataType:="IDREF")>  _
    Public Property buddy() As String
        Get
            Return Me.buddyField
        End Get
        Set
            Me.buddyField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class setdcdataType
    
    Private setdcalarmtimeField() As dcalarmWithTimeType
    
    Private setdcaltitudeField As Single
    
    Private setdcaltitudeFieldSpecified As Boolean
    
    Private setdcbuddydataField As dcbuddydataType
    
    Private setdcdatetimeField As encapsulatedDateTimeType
    
    Private setdcdecomodelField As dcdecomodelType
    
    Private setdcdivedepthalarmField() As dcalarmWithDepthType
    
    Private setdcdivepo2alarmField() As dcdivepo2alarmType
    
    Private setdcdivesitedataField As dcdivesitedataType
    
    Private setdcdivetimealarmField() As dcdivetimealarmType
    
    Private setdcendndtalarmField As dcendndtalarmType
    
    Private setdcgasdefinitionsdataField As dcgasdefinitionsdataType
    
    Private setdcownerdataField As String
    
    Private setdcpasswordField As String
    
    Private setdcgeneratordataField As String
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("setdcalarmtime")>  _
    Public Property setdcalarmtime() As dcalarmWithTimeType()
        Get
            Return Me.setdcalarmtimeField
        End Get
        Set
            Me.setdcalarmtimeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcaltitude() As Single
        Get
            Return Me.setdcaltitudeField
        End Get
        Set
            Me.setdcaltitudeField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property setdcaltitudeSpecified() As Boolean
        Get
            Return Me.setdcaltitudeFieldSpecified
        End Get
        Set
            Me.setdcaltitudeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcbuddydata() As dcbuddydataType
        Get
            Return Me.setdcbuddydataField
        End Get
        Set
            Me.setdcbuddydataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcdatetime() As encapsulatedDateTimeType
        Get
            Return Me.setdcdatetimeField
        End Get
        Set
            Me.setdcdatetimeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcdecomodel() As dcdecomodelType
        Get
            Return Me.setdcdecomodelField
        End Get
        Set
            Me.setdcdecomodelField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("setdcdivedepthalarm")>  _
    Public Property setdcdivedepthalarm() As dcalarmWithDepthType()
        Get
            Return Me.setdcdivedepthalarmField
        End Get
        Set
            Me.setdcdivedepthalarmField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("setdcdivepo2alarm")>  _
    Public Property setdcdivepo2alarm() As dcdivepo2alarmType()
        Get
            Return Me.setdcdivepo2alarmField
        End Get
        Set
            Me.setdcdivepo2alarmField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcdivesitedata() As dcdivesitedataType
        Get
            Return Me.setdcdivesitedataField
        End Get
        Set
            Me.setdcdivesitedataField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("setdcdivetimealarm")>  _
    Public Property setdcdivetimealarm() As dcdivetimealarmType()
        Get
            Return Me.setdcdivetimealarmField
        End Get
        Set
            Me.setdcdivetimealarmField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcendndtalarm() As dcendndtalarmType
        Get
            Return Me.setdcendndtalarmField
        End Get
        Set
            Me.setdcendndtalarmField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcgasdefinitionsdata() As dcgasdefinitionsdataType
        Get
            Return Me.setdcgasdefinitionsdataField
        End Get
        Set
            Me.setdcgasdefinitionsdataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcownerdata() As String
        Get
            Return Me.setdcownerdataField
        End Get
        Set
            Me.setdcownerdataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcpassword() As String
        Get
            Return Me.setdcpasswordField
        End Get
        Set
            Me.setdcpasswordField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property setdcgeneratordata() As String
        Get
            Return Me.setdcgeneratordataField
        End Get
        Set
            Me.setdcgeneratordataField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcalarmWithTimeType
    Inherits Alrevo.Export.UDDF32.encapsulatedDateTimeType
    
    Private dcalarmField As dcalarmType
    
    '''<remarks/>
    Public Property dcalarm() As dcalarmType
        Get
            Return Me.dcalarmField
        End Get
        Set
            Me.dcalarmField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/"),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.dcalarmWithTimeType))>  _
Partial Public Class encapsulatedDateTimeType
    
    Private datetimeField As Date
    
    '''<remarks/>
    Public Property datetime() As Date
        Get
            Return Me.datetimeField
        End Get
        Set
            Me.datetimeField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class dcdecomodelType
    Inherits Alrevo.Export.UDDF32.simpleNamedType
    
    Private applicationdataField As applicationdataType
    
    '''<remarks/>
    Public Property applicationdata() As applicationdataType
        Get
            Return Me.applicationdataField
        End Get
        Set
            Me.applicationdataField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class applicationdataType
    
    Private decotrainerField As applicationdataTypeDecotrainer
    
    Private hargikasField As applicationdataTypeHargikas
    
    Private heinrichsweikampField As applicationdataTypeHeinrichsweikamp
    
    Private tausimField As applicationdataTypeTausim
    
    Private tautabuField As applicationdataTypeTautabu
    
    '''<remarks/>
    Public Property decotrainer() As applicationdataTypeDecotrainer
        Get
            Return Me.decotrainerField
        End Get
        Set
            Me.decotrainerField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property hargikas() As applicationdataTypeHargikas
        Get
            Return Me.hargikasField
        End Get
        Set
            Me.hargikasField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property heinrichsweikamp() As applicationdataTypeHeinrichsweikamp
        Get
            Return Me.heinrichsweikampField
        End Get
        Set
            Me.heinrichsweikampField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property tausim() As applicationdataTypeTausim
        Get
            Return Me.tausimField
        End Get
        Set
            Me.tausimField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property tautabu() As applicationdataTypeTautabu
        Get
            Return Me.tautabuField
        End Get
        Set
            Me.tautabuField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class applicationdataTypeDecotrainer
    
    Private anyField() As System.Xml.XmlElement
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute()>  _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class applicationdataTypeHargikas
    
    Private anyField() As System.Xml.XmlElement
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute()>  _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class applicationdataTypeHeinrichsweikamp
    
    Private anyField() As System.Xml.XmlElement
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute()>  _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class applicationdataTypeTausim
    
    Private anyField() As System.Xml.XmlElement
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute()>  _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class applicationdataTypeTautabu
    
    Private anyField() As System.Xml.XmlElement
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute()>  _
    Public Property Any() As System.Xml.XmlElement()
        Get
            Return Me.anyField
        End Get
        Set
            Me.anyField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/"),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.dcdecomodelType)),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.drugType)),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.operatorType)),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.trippartType)),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.placeType)),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.indoorType)),  _
 Global.System.Xml.Serialization.XmlIncludeAttribute(GetType(Alrevo.Export.UDDF32.wreckType))>  _
Partial Public Class simpleNamedType
    
    Private nameField As String
    
    Private aliasnameField() As Object
    
    '''<remarks/>
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("aliasname")>  _
    Public Property aliasname() As Object()
        Get
            Return Me.aliasnameField
        End Get
        Set
            Me.aliasnameField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class drugType
    Inherits Alrevo.Export.UDDF32.simpleNamedType
    
    Private periodicallytakenField As drugTypePeriodicallytaken
    
    Private periodicallytakenFieldSpecified As Boolean
    
    Private timespanbeforediveField As Single
    
    Private timespanbeforediveFieldSpecified As Boolean
    
    Private notesField() As Object
    
    '''<remarks/>
    Public Property periodicallytaken() As drugTypePeriodicallytaken
        Get
            Return Me.periodicallytakenField
        End Get
        Set
            Me.periodicallytakenField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property periodicallytakenSpecified() As Boolean
        Get
            Return Me.periodicallytakenFieldSpecified
        End Get
        Set
            Me.periodicallytakenFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property timespanbeforedive() As Single
        Get
            Return Me.timespanbeforediveField
        End Get
        Set
            Me.timespanbeforediveField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property timespanbeforediveSpecified() As Boolean
        Get
            Return Me.timespanbeforediveFieldSpecified
        End Get
        Set
            Me.timespanbeforediveFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("link", GetType(Alrevo.Export.UDDF32.linkType), IsNullable:=false),  _
     Global.System.Xml.Serialization.XmlArrayItemAttribute("para", GetType(String), IsNullable:=false)>  _
    Public Property notes() As Object()
        Get
            Return Me.notesField
        End Get
        Set
            Me.notesField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class operatorType
    Inherits Alrevo.Export.UDDF32.simpleNamedType
    
    Private addressField As addressType
    
    Private contactField As contactType
    
    Private ratingField() As ratingType
    
    Private notesField() As Object
    
    '''<remarks/>
    Public Property address() As addressType
        Get
            Return Me.addressField
        End Get
        Set
            Me.addressField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property contact() As contactType
        Get
            Return Me.contactField
        End Get
        Set
            Me.contactField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("rating")>  _
    Public Property rating() As ratingType()
        Get
            Return Me.ratingField
        End Get
        Set
            Me.ratingField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlArrayItemAttribute("link", GetType(Alrevo.Export.UDDF32.linkType), IsNullable:=false),  _
     Global.System.Xml.Serialization.XmlArrayItemAttribute("para", GetType(String), IsNullable:=false)>  _
    Public Property notes() As Object()
        Get
            Return Me.notesField
        End Get
        Set
            Me.notesField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.streit.cc/uddf/3.2/")>  _
Partial Public Class addressType
    
    Private streetField As String
    
    Private cityField As String
    
    Private postcodeField As String
    
    Private countryField As String
    
    Private provinceField As String
    
    '''<remarks/>
    Public Property street() As String
        Get
            Return Me.streetField
        End Get
        Set
            Me.streetField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property city() As String
        Get
            Return Me.cityField
        End Get
        Set
            Me.cityField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property postcode() As String
        Get
            Return Me.postcodeField
        End Get
        Set
            Me.postcodeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property country() As String
        Get
            Return Me.countryField
        End Get
        Set
            Me.countryField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property province() As String
        Get
            Return Me.provinceField
        End Get
        Set
            Me.provinceField = value
        End Set
    End Property
End Class

End Namespace
