Option Strict Off
Option Explicit On

Namespace Alrevo.Export.UDDF32

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class divecomputercontrol
    
    ''' <summary>
    ''' Written as a child element named after its property, and left out when Nothing.
    ''' XmlSerializer emits children in declaration order, so setdcdata precedes getdcdata, which
    ''' precedes the dumps.
    ''' </summary>
    Private setdcdataField As setdcdataType
    
    Private getdcdataField As getdcdataType
    
    ''' <summary>
    ''' The property returns this same array reference, so a caller that changes its items changes
    ''' this object's serialized content.
    ''' </summary>
    Private divecomputerdumpField() As divecomputerdumpType
    
    Public Property setdcdata() As setdcdataType
        Get
            Return Me.setdcdataField
        End Get
        Set
            Me.setdcdataField = Value
        End Set
    End Property
    
    Public Property getdcdata() As getdcdataType
        Get
            Return Me.getdcdataField
        End Get
        Set
            Me.getdcdataField = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Each array item becomes its own divecomputerdump element directly under divecomputercontrol.
    ''' For example, a three-item array gives three sibling elements.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("divecomputerdump")>  _
    Public Property divecomputerdump() As divecomputerdumpType()
        Get
            Return Me.divecomputerdumpField
        End Get
        Set
            Me.divecomputerdumpField = Value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class maker
    
    Private manufacturerField() As manufacturerType
    
    ''' <summary>
    ''' Each manufacturerType in the array is written as one manufacturer element. An empty array
    ''' and Nothing both write none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("manufacturer")>  _
    Public Property manufacturer() As manufacturerType()
        Get
            Return Me.manufacturerField
        End Get
        Set
            Me.manufacturerField = Value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class business
    
    Private shopField() As shopType
    
    ''' <summary>
    ''' Uses the same repeated-element mapping. Each shopType item yields one shop element under
    ''' business, with no enclosing list element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("shop")>  _
    Public Property shop() As shopType()
        Get
            Return Me.shopField
        End Get
        Set
            Me.shopField = Value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class gasdefinitions
    
    Private mixField() As mixType
    
    ''' <summary>
    ''' Every gas mix is written as a separate mix element, so reordering the array reorders the
    ''' elements in the output.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("mix")>  _
    Public Property mix() As mixType()
        Get
            Return Me.mixField
        End Get
        Set
            Me.mixField = Value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class profiledata
    
    Private repetitiongroupField() As repetitiongroupType
    
    ''' <summary>
    ''' Each repetitiongroupType item is written as one repetitiongroup element, in array order,
    ''' under profiledata.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("repetitiongroup")>  _
    Public Property repetitiongroup() As repetitiongroupType()
        Get
            Return Me.repetitiongroupField
        End Get
        Set
            Me.repetitiongroupField = Value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IsNullable:=false)>  _
Partial Public Class divetrip
    
    Private tripField() As tripType
    
    ''' <summary>
    ''' Each tripType item becomes one trip element under divetrip. Setting Nothing produces an
    ''' empty divetrip element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("trip")>  _
    Public Property trip() As tripType()
        Get
            Return Me.tripField
        End Get
        Set
            Me.tripField = Value
        End Set
    End Property
End Class
End Namespace
