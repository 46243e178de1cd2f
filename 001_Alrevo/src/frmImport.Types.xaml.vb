' Declares shared types for the import window's partial class: a change-notification delegate that
' receives the sending window, enumerations of help pages and import source kinds, and a private
' generic wrapper whose display text comes from its item. Only the wrapper holds state, a single
' item.
Imports System.Data.SQLite
Imports System.Windows
Imports System.Windows.Threading
Imports DevExpress.Data
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports Alrevo.Controls
Imports TpsParse

Namespace Alrevo
Partial Public Class frmImport
    Inherits System.Windows.Window

    ''' <summary>
    ''' Handlers receive the window that raised the change, so one handler can serve several source
    ''' windows.
    ''' </summary>
    Public Delegate Sub DataHasChangedEventHandler(SourceForm As Window)

    ''' <summary>
    ''' The help pages that lnkInfo opens through the redirect service.
    ''' </summary>
    Public Enum eWebsiteName
        UcddWiki
        APDWiki
    End Enum

    ''' <summary>
    ''' Members take implicit values from zero in declaration order, so BFT is 0 and inserting a
    ''' member renumbers every later one.
    ''' </summary>
    Public Enum eImportType
        BFT
        HSExplorer
        VPlannerX1
        DAN
        VPlannerSW
        APD
        SeikoPCLogBook
        UDCF
        UDDF
        SQLite
        DiveRite
        MacDive
        ReefLog
        SeikoObtaVanBook
        SmartTrak
        DataTrak
        Suunto1
        Suunto2
        Suunto4
        Oceanlog2
        Oceanlog1
        DiveOrganizer
        IrisDrak
        DCDS2000
        DCDS21
        ProDive
        SensusManager
        Citizen
        Shearwater
        SharkPoint
        Poseidon
        JObtaVan
        SeaWolff
        Android
        DiveAssistant
        Atomic
        AquaObtaVan
        Uemis
        DiveSystem
        Liquivision
        CressiLeonardo
        Subsurface
        LogTrak
        DivePal
        Movescount
        Workbench
        Seabear
        Divesoft
        DiversBook
        DiversDiary
        Cochran
        AVManager
        Hollis
        Apecs
        DiverLog
        Garmin
        ZObtaVan
        VMS
        Diviac
        Paralenz
        SeacSync
        CressiUCI
        DiveMate
    End Enum


    Private Class PreviewItem(Of T)
        Private m_Item As T

        Public Property Item As T
            Get
                Return m_Item
            End Get
            Private Set(value As T)
                m_Item = value
            End Set
        End Property

        ''' <summary>
        ''' The item is fixed here; the private setter blocks later replacement.
        ''' </summary>
        Public Sub New(Itm As T)
            Me.Item = Itm
        End Sub

        ''' <summary>
        ''' The item must not be Nothing, or this call throws.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_Item.ToString()
        End Function
    End Class

End Class
End Namespace
