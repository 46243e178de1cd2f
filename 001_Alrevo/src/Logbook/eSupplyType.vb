Namespace Alrevo.Logbook

    ''' <summary>
    ''' Values are explicit, so inserting a member cannot shift existing numbers; OC is the 0
    ''' default.
    ''' </summary>
    Public Enum eSupplyType
        OC = 0      ' Open Circuit
        SCR = 1     ' Semi-Closed Circuit
        CCR = 2     ' Closed Circuit
        PSCR = 3    ' Passive-Semi-Closed Circuit
        Sidemount = 4
        Surface = 5
        Bailout = 6
    End Enum

End Namespace
