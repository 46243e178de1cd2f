' Declares the window's ribbon items, menus, list and editors as WithEvents fields, so methods of
' this class can attach to their events with Handles clauses. The class is a DevExpress ribbon
' window and implements WPF's IComponentConnector and IStyleConnector, the interfaces through
' which markup loading hands named elements to these fields. Assigning a new object to a
' WithEvents field moves its Handles-bound handlers from the old object to the new one.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Markup

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DXRibbonWindow
    Implements IComponentConnector, IStyleConnector

    Friend WithEvents Ribbon As RibbonControl
    Friend WithEvents tbbOpen As BarButtonItem
    Friend WithEvents tbbPrint As BarButtonItem
    ''' <summary>
    ''' Each BarSplitButtonItem here is followed by a PopupMenu field, as tbbImport is by mnuImport.
    ''' </summary>
    Friend WithEvents tbbDetails As BarSplitButtonItem
    Friend WithEvents mnuDetails As PopupMenu
    Friend WithEvents tbbMap As BarButtonItem
    Friend WithEvents tbbStatistics As BarButtonItem
    Friend WithEvents tbbDownload As BarButtonItem
    Friend WithEvents tbbImport As BarSplitButtonItem
    Friend WithEvents mnuImport As PopupMenu
    Friend WithEvents tbbSettings As BarButtonItem
    Friend WithEvents tbbClose As BarButtonItem
    Friend WithEvents lblHistory As System.Windows.Controls.Label
    Friend WithEvents lstHistory As System.Windows.Controls.ListBox
    Friend WithEvents RibbonHomeTab As RibbonPage
    Friend WithEvents RibbonHomeGroup1 As RibbonPageGroup
    Friend WithEvents tbbDiveJump As BarSplitButtonItem
    Friend WithEvents txtJump As TextEdit
    Friend WithEvents panJump As System.Windows.Controls.WrapPanel
    Friend WithEvents tbbDiveRefresh As BarButtonItem
    Friend WithEvents RibbonHomeGroup2 As RibbonPageGroup
    Friend WithEvents tbbDiveNew As BarButtonItem
    Friend WithEvents tbbDiveSave As BarButtonItem
    ''' <summary>
    ''' BarCheckItem keeps a checked state, unlike the plain BarButtonItem commands around it.
    ''' </summary>
    Friend WithEvents tbbDiveAutoSave As BarCheckItem
    Friend WithEvents tbbDiveCopy As BarButtonItem
    Friend WithEvents tbbDiveDelete As BarButtonItem
    Friend WithEvents tbbDiveSort As BarButtonItem
    Friend WithEvents tbbDiveTimezone As BarButtonItem
    Friend WithEvents RibbonHomeGroup3 As RibbonPageGroup
    Friend WithEvents tbbTemplateSave As BarButtonItem
    Friend WithEvents tbbTemplateApply As BarButtonItem
    ''' <summary>
    ''' BarEditItem hosts an editor inside the ribbon, so its value is read through the item's
    ''' EditValue.
    ''' </summary>
    Friend WithEvents cmbTemplates As BarEditItem
    Friend WithEvents RibbonHomeGroup4 As RibbonPageGroup
    Friend WithEvents cmbSearchField As BarEditItem
    Friend WithEvents cmbSearchParameter As BarEditItem
    Friend WithEvents txtSearchValue As BarEditItem
    Friend WithEvents tbbFilter As BarButtonItem
    Friend WithEvents RibbonCommentsTab As RibbonPage
    Friend WithEvents RibbonCommentsGroup1 As RibbonPageGroup
    Friend WithEvents tbbCommentsOpen As BarButtonItem
    Friend WithEvents tbbCommentsSave As BarButtonItem

End Class
End Namespace
