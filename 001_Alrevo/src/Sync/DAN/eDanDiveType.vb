' Values are explicit and non-contiguous (1, 2, 6), and none is 0.
Namespace Alrevo.Sync.DAN

    Public Enum eDanDiveType
        Recreational = 1
        Rebreather = 2
        Technical = 6
    End Enum

End Namespace
