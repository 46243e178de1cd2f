Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    ''' <summary>
    ''' Friend WithEvents lets handlers anywhere in frmLogbook attach to these items with Handles
    ''' clauses; print, undo and redo are plain buttons that raise a click and keep no state.
    ''' </summary>
    Friend WithEvents tbbCommentsPrint As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsUndo As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsRedo As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' Spell checking is a BarCheckItem, so it keeps an on or off state instead of acting once like
    ''' the buttons around it.
    ''' </summary>
    Friend WithEvents tbbCommentsSpellCheck As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents RibbonCommentsGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup

    Friend WithEvents tbbCommentsPaste As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsCut As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsCopy As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsSelectAll As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents RibbonCommentsGroup6 As DevExpress.Xpf.Ribbon.RibbonPageGroup

    Friend WithEvents tbbCommentsRTFText As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents RibbonCommentsGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup

    ''' <summary>
    ''' Font size and family are BarEditItems that host an editor in the ribbon, so their value
    ''' comes from the item's edit value rather than from a click.
    ''' </summary>
    Friend WithEvents cmbFontsize As DevExpress.Xpf.Bars.BarEditItem

    Friend WithEvents cmbFontfamily As DevExpress.Xpf.Bars.BarEditItem

    Friend WithEvents tbbFontIncrease As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbFontDecrease As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' Bold through superscript are check items, so each can show whether its format is on or off.
    ''' </summary>
    Friend WithEvents tbbFontBold As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontItalic As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontUnderline As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontStrikethrough As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontSubscript As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontSuperscript As DevExpress.Xpf.Bars.BarCheckItem

    ''' <summary>
    ''' Each colour split button comes with the ColorEdit declared right after it, which holds the
    ''' picked colour.
    ''' </summary>
    Friend WithEvents tbbFontColor As DevExpress.Xpf.Bars.BarSplitButtonItem

    Friend WithEvents FontColor As DevExpress.Xpf.Editors.ColorEdit

    Friend WithEvents tbbFontBackcolor As DevExpress.Xpf.Bars.BarSplitButtonItem

    Friend WithEvents FontBackcolor As DevExpress.Xpf.Editors.ColorEdit

    Friend WithEvents RibbonCommentsGroup4 As DevExpress.Xpf.Ribbon.RibbonPageGroup

    Friend WithEvents tbbFontIndentDec As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbFontIndentInc As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbFontBullets As DevExpress.Xpf.Bars.BarCheckItem

    ''' <summary>
    ''' Nothing here groups the three alignment items into one choice; each is declared as an
    ''' independent check item.
    ''' </summary>
    Friend WithEvents tbbFontAlignLeft As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontAlignCenter As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents tbbFontAlignRight As DevExpress.Xpf.Bars.BarCheckItem

    Friend WithEvents RibbonCommentsGroup5 As DevExpress.Xpf.Ribbon.RibbonPageGroup

    Friend WithEvents tbbCommentsInsertImage As DevExpress.Xpf.Bars.BarButtonItem
End Class
End Namespace
