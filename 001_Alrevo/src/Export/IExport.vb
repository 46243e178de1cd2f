' Contract for exporters. Properties set the target file, the source table, data set or table
' list, and the export options, and column selection can be set and read back. Export performs the
' export.
Namespace Alrevo.Export

    Public Interface IExport

        Property ExportFile As String
        Property DeleteExportFile As Boolean

        Property DiveTable As DataTable
        Property DiveTableSet As DataSet

        Property DiveTables As List(Of DataTable)
        Property OpenFileAfterExport As Boolean

        Sub Export()

        Sub SetSelectedColumns(Columns As List(Of String))

        Function GetSelectedColums() As String()

    End Interface

End Namespace
