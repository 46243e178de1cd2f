' Report layouts with explicit values, so a default value means List.
Namespace Alrevo.Printing

    Public Enum eReportType
        List = 0
        Detailed = 1
    End Enum

End Namespace
