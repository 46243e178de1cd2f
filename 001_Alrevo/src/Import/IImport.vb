' Contract for dive importers. Properties configure the source file or files, the password, the
' selection and the dive numbering. CreatePreview and Import are separate steps, and read-only
' members expose the preview, logbook and dive lists with their counts.
Imports Alrevo.Logbook

Namespace Alrevo.Import

    Public Interface IImport

        Property ImportFile As String
        Property ImportFiles As String()
        Property DBPassword As String

        Property ImportAll As Boolean
        Property AddToList As Boolean
        Property AddToTable As Boolean

        Property UpdateDives As Boolean
        Property UpdateIDs As List(Of Integer)

        Property DiveTable As DataTable
        Property LastDiveNumber As Integer
        Property PreviewListSel As ArrayList

        Property KeepDiveNumbers As Boolean
        Property SplitLocation As Boolean
        Property SplitSeperator As String

        Sub CreatePreview()
        Sub Import()
        ReadOnly Property PreviewList As ArrayList
        ReadOnly Property PreviewDateList As List(Of Date)
        ReadOnly Property LogbookList As List(Of ImportBase.ImportLogbook)
        ReadOnly Property DiveList As List(Of Dive)
        ReadOnly Property CountPreview As Integer
        ReadOnly Property CountDivelist As Integer
        ReadOnly Property DefaultPath As String

        ''' <summary>
        ''' The three clear methods reset state at different scopes: preview only, dives only, or
        ''' everything.
        ''' </summary>
        Sub ClearPreview()
        Sub ClearDives()
        Sub ClearAll()

    End Interface

End Namespace
