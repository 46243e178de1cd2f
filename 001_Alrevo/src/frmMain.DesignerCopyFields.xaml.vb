Namespace Alrevo
Partial Public Class frmMain
    Inherits System.Windows.Window

    Friend WithEvents cmnuBackground As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' LoadWidgets clears and refills this panel from the Mainwindow Widgets setting.
    ''' RefreshWidgets casts every child to IWidget, and RemoveWidget drops the setting entry at the
    ''' child's index. So children must all implement IWidget and stay in the same order as the
    ''' setting entries.
    ''' </summary>
    Friend WithEvents panWidgets As System.Windows.Controls.WrapPanel

    Friend WithEvents mnuFile As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' mnuLogbookNewSaveAs_Click compares the sender's Name with "mnuLogbookNew" to decide whether
    ''' to copy the Logbook.tpl template. Any other sender copies the open logbook, so renaming this
    ''' item silently changes what that handler does.
    ''' </summary>
    Friend WithEvents mnuLogbookNew As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogbookOpen As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogbookSave As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogbookFolder As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogbookShare As System.Windows.Controls.MenuItem

    Friend WithEvents mnuPrint As System.Windows.Controls.MenuItem

    Friend WithEvents mnuUser As System.Windows.Controls.MenuItem

    Friend WithEvents mnuEquipment As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' This item shares its Click handler with btnDownload. Both open the download form with an
    ''' empty mode and no favourite, and that empty mode is then saved as LastDownload.
    ''' </summary>
    Friend WithEvents mnuDownload As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' LoadMenus clears and rebuilds this menu's items from dicImport, so items added elsewhere
    ''' vanish on the next call. Each item's Tag holds the dicImport key that OpenImportForm
    ''' receives, and it also selects the icon file.
    ''' </summary>
    Friend WithEvents mnuImport As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' LoadMenus rebuilds these items from dicExport on every call. Each item's Tag is passed to
    ''' OpenExportForm, which parses it with Enum.Parse as a frmExport.eExportType member name, so
    ''' every key must be a valid member name.
    ''' </summary>
    Friend WithEvents mnuExport As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSync As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSyncAndroid As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSynciPhone As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSyncTouch As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWeb As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebOneDrive As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebDropbox As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebGDrive As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebiCloud As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebOwnCloud As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebObtavans As System.Windows.Controls.MenuItem

    Friend WithEvents mnuWebDiveboard As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSettings As System.Windows.Controls.MenuItem

    Friend WithEvents mnuMaintenance As System.Windows.Controls.MenuItem

    Friend WithEvents mnuBackup As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSort As System.Windows.Controls.MenuItem

    Friend WithEvents mnuCompress As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHistory As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHistoryLog1 As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHistoryLog2 As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHistoryLog3 As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHistoryLog4 As System.Windows.Controls.MenuItem

    Friend WithEvents mnuHistoryLog5 As System.Windows.Controls.MenuItem

    Friend WithEvents mnuClose As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogbook As System.Windows.Controls.MenuItem

    Friend WithEvents mnuViewLogbook As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogCountry As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogCity As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogPlace As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogBuddy As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogShop As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogTrip As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogFish As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLogbookTable As System.Windows.Controls.MenuItem

    Friend WithEvents mnuMap As System.Windows.Controls.MenuItem

    Friend WithEvents mnuTemplates As System.Windows.Controls.MenuItem

    Friend WithEvents mnuPhotoManager As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatistics As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' The Autostart "Statistics" command calls mnuStatGeneral_Click directly rather than through
    ''' this item, passing Nothing for both the sender and the event arguments.
    ''' </summary>
    Friend WithEvents mnuStatGeneral As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatLocations As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatBuddies As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatDivetype As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatDate As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatEquipment As System.Windows.Controls.MenuItem

    Friend WithEvents mnuStatTrips As System.Windows.Controls.MenuItem

End Class
End Namespace
