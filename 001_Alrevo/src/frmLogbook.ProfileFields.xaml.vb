' Declares the ribbon controls for the logbook window's profile page as one part of the frmLogbook
' class. These are the export, copy and paste buttons, check items for display options and data
' series, and buttons for further profile commands. Every field is Friend and WithEvents. Handlers
' in other parts of the class can therefore bind to them through Handles clauses, and other code
' in the assembly can reach them.
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data.Filtering
Imports GMap.NET.WindowsPresentation

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control to one unhooks its
    ''' Handles-bound handlers from the old control and hooks them to the new one. While a field is
    ''' Nothing, those handlers receive no events.
    ''' </summary>
    Friend WithEvents tbbProfileGraphicExport As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbProfileGToClipboard As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGToImage As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGToPrint As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileDataImport As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbProfileCopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfilePaste As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' Unlike the plain button items above, these check items keep an on or off state that handlers
    ''' can read through their IsChecked value.
    ''' </summary>
    Friend WithEvents tbbProfileCrosshair As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileAverage As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileGrid As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileDeco As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileLabels As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileMeasure As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileGasColors As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfilePhotos As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileFill As DevExpress.Xpf.Bars.BarCheckItem
    ''' <summary>
    ''' A split button item pairs a main command with a drop-down part. Nothing here ties the check
    ''' items that follow to this one.
    ''' </summary>
    Friend WithEvents tbbProfile2 As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbProfileDepth As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileAscentRate As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTemperature As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTank1 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTank2 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTank3 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTankComb As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTankCalc As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileSAC As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileRBT As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileHeartRate As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileppO2 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileDecoTime As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileOTU As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileCNS As DevExpress.Xpf.Bars.BarCheckItem
    ''' <summary>
    ''' Another split button, declared ahead of the warning and gas check items. Their link to it,
    ''' if any, is not set in this code.
    ''' </summary>
    Friend WithEvents tbbProfileStatus As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbProfileWarning As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileGas As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbDecoCalc As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileCompare As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileGroup4 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' Plain button items that run a command on each click and keep no checked state.
    ''' </summary>
    Friend WithEvents tbbProfileTank As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileEditor As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileBookmark As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileInterval As DevExpress.Xpf.Bars.BarButtonItem
End Class
End Namespace
