' Contract for a report printer. ReportFile, ReportType, Title, the WhereSQL filter and the
' ordering and compatibility flags configure it. LoadData, Print, PrintPreview, Design and Export
' act on that configuration, and ErrorLog and Debugging support diagnostics.
Namespace Alrevo.Printing

    Public Interface IListLabel

        Property ReportFile As String
        Property ReportType As eReportType
        Property Title As String

        Property CompatibilityDL40 As Boolean
        Property NoFileUpgradeWarning As Boolean
        Property ReverseOrder As Boolean

        Property WhereSQL As String

        Property ErrorLog As String
        Property Debugging As Boolean

        Sub LoadData()
        Sub Print()
        Sub PrintPreview()
        Sub Design()
        Sub Export()

        Function GetVersion() As Version

    End Interface

End Namespace
