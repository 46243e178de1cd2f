' Entry kinds for a dive; a default-initialized value reads as Unknown.
Namespace Alrevo.Logbook

    Public Enum eEntryType
        Unknown = 0
        Shore
        Boat
        Pool
        Aquarium
        Jetty
        Ice
    End Enum

End Namespace
