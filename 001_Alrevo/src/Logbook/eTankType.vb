' Tank materials; Unknown is 0, so an unset tank reads as Unknown.
Namespace Alrevo.Logbook

    Public Enum eTankType
        Unknown = 0
        Alu
        Steel
        Carbon
    End Enum

End Namespace
