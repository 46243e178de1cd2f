Imports System.Windows.Controls
Imports Alrevo.Controls
Imports Alrevo.Tools

Namespace Alrevo
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ao
    Inherits System.Windows.Window

    ''' <summary>
    ''' Both fields get the Dictionary type from this single declaration, but neither is created
    ''' here. They stay Nothing until assigned, so any lookup before that throws.
    ''' </summary>
    Private dicImport, dicExport As Dictionary(Of String, String)
    ''' <summary>
    ''' As an enum field this starts at the zero value, whether or not eListIndex names a member for
    ''' zero.
    ''' </summary>
    Private SettingsIndex As frmSettings.eListIndex
    ''' <summary>
    ''' This is declared without WithEvents, so Handles clauses cannot bind to its events. Handlers
    ''' would need AddHandler instead.
    ''' </summary>
    Public frmLog As w

    ''' <summary>
    ''' Assigning a new instance to this WithEvents field moves every Handles-bound handler to that
    ''' instance. Setting it to Nothing detaches them.
    ''' </summary>
    Friend WithEvents clsUpdate As Alrevo.Tools.Update
    ''' <summary>
    ''' This is a Windows Forms timer inside a WPF window. Tick fires on the thread that created it,
    ''' and only while that thread pumps messages. Handlers may touch controls directly, but long
    ''' work in Tick freezes the window.
    ''' </summary>
    Friend WithEvents UpdateTimer As System.Windows.Forms.Timer
End Class
End Namespace
