' Water kinds; a default-initialized field equals Unknown because its value is 0.
Namespace Alrevo.Logbook

    Public Enum eWaterType
        Unknown = 0
        Salt
        Fresh
        Brackish
        Chlorinated
    End Enum

End Namespace
