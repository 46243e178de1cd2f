Imports System.Xml.Serialization

Namespace Alrevo.Export.UDDF32
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IncludeInSchema:=false)>  _
    Public Enum ItemChoiceType
        
        '''<remarks/>
        maximumoperationdepth
        
        '''<remarks/>
        maximumpo2
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IncludeInSchema:=false)>  _
    Public Enum ItemChoiceType1
        
        '''<remarks/>
        level
        
        '''<remarks/>
        specialty
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/", IncludeInSchema:=false)>  _
    Public Enum ItemChoiceType2
        
        '''<remarks/>
        infinity
        
        '''<remarks/>
        passedtime
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum alarmType
        
        '''<remarks/>
        ascent
        
        '''<remarks/>
        breath
        
        '''<remarks/>
        deco
        
        '''<remarks/>
        [error]
        
        '''<remarks/>
        link
        
        '''<remarks/>
        microbubbles
        
        '''<remarks/>
        rbt
        
        '''<remarks/>
        skincooling
        
        '''<remarks/>
        surface
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum divemodeType
        
        '''<remarks/>
        apnea
        
        '''<remarks/>
        apnoe
        
        '''<remarks/>
        closedcircuit
        
        '''<remarks/>
        opencircuit
        
        '''<remarks/>
        semiclosedcircuit
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum drugTypePeriodicallytaken
        
        '''<remarks/>
        no
        
        '''<remarks/>
        yes
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum examinationTypeExaminationresult
        
        '''<remarks/>
        passed
        
        '''<remarks/>
        failed
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum exposuretoaltitudeTypeTransportation
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("commercial-aircraft")>  _
        commercialaircraft
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("unpressurized-aircraft")>  _
        unpressurizedaircraft
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("medevac-aircraft")>  _
        medevacaircraft
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("ground-transportation")>  _
        groundtransportation
        
        '''<remarks/>
        helicopter
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum generatorType
        
        '''<remarks/>
        converter
        
        '''<remarks/>
        divecomputer
        
        '''<remarks/>
        logbook
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum globallightintensityType
        
        '''<remarks/>
        undetermined
        
        '''<remarks/>
        sunny
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("half-shadow")>  _
        halfshadow
        
        '''<remarks/>
        shadow
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("no-light")>  _
        nolight
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum imageTypeImagedataMeteringmethod
        
        '''<remarks/>
        spot
        
        '''<remarks/>
        centerweighted
        
        '''<remarks/>
        matrix
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeCurrent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("no-current")>  _
        nocurrent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("very-mild-current")>  _
        verymildcurrent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("mild-current")>  _
        mildcurrent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("moderate-current")>  _
        moderatecurrent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("hard-current")>  _
        hardcurrent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("very-hard-current")>  _
        veryhardcurrent
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeDiveplan
        
        '''<remarks/>
        none
        
        '''<remarks/>
        table
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("dive-computer")>  _
        divecomputer
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("another-diver")>  _
        anotherdiver
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeDivetable
        
        '''<remarks/>
        PADI
        
        '''<remarks/>
        NAUI
        
        '''<remarks/>
        BSAC
        
        '''<remarks/>
        Buehlmann
        
        '''<remarks/>
        DCIEM
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("US-Navy")>  _
        USNavy
        
        '''<remarks/>
        CSMD
        
        '''<remarks/>
        COMEX
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeEquipmentmalfunction
        
        '''<remarks/>
        none
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("face-mask")>  _
        facemask
        
        '''<remarks/>
        fins
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("weight-belt")>  _
        weightbelt
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("buoyancy-control-device")>  _
        buoyancycontroldevice
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("thermal-protection")>  _
        thermalprotection
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("dive-computer")>  _
        divecomputer
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("depth-gauge")>  _
        depthgauge
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("pressure-gauge")>  _
        pressuregauge
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("breathing-apparatus")>  _
        breathingapparatus
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("deco-reel")>  _
        decoreel
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeGlobalalarm
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("ascent-warning-too-long")>  _
        ascentwarningtoolong
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("sos-mode")>  _
        sosmode
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("work-too-hard")>  _
        worktoohard
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeProblems
        
        '''<remarks/>
        none
        
        '''<remarks/>
        equalisation
        
        '''<remarks/>
        vertigo
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("out-of-air")>  _
        outofair
        
        '''<remarks/>
        buoyancy
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("shared-air")>  _
        sharedair
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("rapid-ascent")>  _
        rapidascent
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("sea-sickness")>  _
        seasickness
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeProgram
        
        '''<remarks/>
        recreation
        
        '''<remarks/>
        training
        
        '''<remarks/>
        scientific
        
        '''<remarks/>
        medical
        
        '''<remarks/>
        commercial
        
        '''<remarks/>
        military
        
        '''<remarks/>
        competitive
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeThermalcomfort
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("not-indicated")>  _
        notindicated
        
        '''<remarks/>
        comfortable
        
        '''<remarks/>
        cold
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("very-cold")>  _
        verycold
        
        '''<remarks/>
        hot
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationafterdiveTypeWorkload
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("not-specified")>  _
        notspecified
        
        '''<remarks/>
        resting
        
        '''<remarks/>
        light
        
        '''<remarks/>
        moderate
        
        '''<remarks/>
        severe
        
        '''<remarks/>
        exhausting
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationbeforediveTypeApparatus
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("open-scuba")>  _
        openscuba
        
        '''<remarks/>
        rebreather
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("surface-supplied")>  _
        surfacesupplied
        
        '''<remarks/>
        chamber
        
        '''<remarks/>
        experimental
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationbeforediveTypePlatform
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("beach-shore")>  _
        beachshore
        
        '''<remarks/>
        pier
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("small-boat")>  _
        smallboat
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("charter-boat")>  _
        charterboat
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("live-aboard")>  _
        liveaboard
        
        '''<remarks/>
        barge
        
        '''<remarks/>
        landside
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("hyperbaric-facility")>  _
        hyperbaricfacility
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationbeforediveTypePurpose
        
        '''<remarks/>
        sightseeing
        
        '''<remarks/>
        learning
        
        '''<remarks/>
        teaching
        
        '''<remarks/>
        research
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("photography-videography")>  _
        photographyvideography
        
        '''<remarks/>
        spearfishing
        
        '''<remarks/>
        proficiency
        
        '''<remarks/>
        work
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum informationbeforediveTypeStateofrestbeforedive
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("not-specified")>  _
        notspecified
        
        '''<remarks/>
        rested
        
        '''<remarks/>
        tired
        
        '''<remarks/>
        exhausted
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum personalTypeSmoking
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("0")>  _
        Item0
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("0-3")>  _
        Item03
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("4-10")>  _
        Item410
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("11-20")>  _
        Item1120
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("21-40")>  _
        Item2140
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("40+")>  _
        Item40
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum sexType
        
        '''<remarks/>
        undetermined
        
        '''<remarks/>
        male
        
        '''<remarks/>
        female
        
        '''<remarks/>
        hermaphrodite
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum siteTypeEnvironment
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("unknown ")>  _
        unknown
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("ocean-sea")>  _
        oceansea
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("lake-quarry")>  _
        lakequarry
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("river-spring")>  _
        riverspring
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("cave-cavern")>  _
        cavecavern
        
        '''<remarks/>
        pool
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("hyperbaric-chamber")>  _
        hyperbaricchamber
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("under-ice")>  _
        underice
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum speciesTypeAbundanceOccurence
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("not-ascertainable")>  _
        notascertainable
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("single-individual")>  _
        singleindividual
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("loose-association")>  _
        looseassociation
        
        '''<remarks/>
        swarm
        
        '''<remarks/>
        colony
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum speciesTypeAbundanceQuality
        
        '''<remarks/>
        exact
        
        '''<remarks/>
        estimated
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum speciesTypeDominance
        
        '''<remarks/>
        undetermined
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("less-than-1/20")>  _
        lessthan120
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("1/20-up-to-1/4")>  _
        Item120upto14
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("1/4-up-to-1/2")>  _
        Item14upto12
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("1/2-up-to-3/4")>  _
        Item12upto34
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("greater-than-3/4")>  _
        greaterthan34
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("single-individual")>  _
        singleindividual
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum speciesTypeLifestage
        
        '''<remarks/>
        larva
        
        '''<remarks/>
        juvenile
        
        '''<remarks/>
        adult
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum suitTypeSuittype
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("dive-skin")>  _
        diveskin
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("wet-suit")>  _
        wetsuit
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("dry-suit")>  _
        drysuit
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("hot-water-suit")>  _
        hotwatersuit
        
        '''<remarks/>
        other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum tankmaterialType
        
        '''<remarks/>
        aluminium
        
        '''<remarks/>
        carbon
        
        '''<remarks/>
        steel
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum tissueTypeGas
        
        '''<remarks/>
        h2
        
        '''<remarks/>
        he
        
        '''<remarks/>
        n2
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum waypointTypeDecostopKind
        
        '''<remarks/>
        safety
        
        '''<remarks/>
        mandatory
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, Namespace:="http://www.streit.cc/uddf/3.2/")>  _
    Public Enum waypointTypeSetpo2Setby
        
        '''<remarks/>
        user
        
        '''<remarks/>
        computer
    End Enum
    
End Namespace
