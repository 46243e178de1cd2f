' Visibility ratings; the default zero value maps to Unknown, not Good.
Namespace Alrevo.Logbook

    Public Enum eVisibility
        Unknown = 0
        Good
        Average
        Bad
    End Enum

End Namespace
