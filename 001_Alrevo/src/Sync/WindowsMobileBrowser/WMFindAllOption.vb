' Combinable bit flags: None is zero and every other member holds its own distinct single bit.
Namespace Alrevo.Sync.WindowsMobileBrowser
    <Flags()> _
    Public Enum WMFindAllOption
        None = &H0
        Children = &H1000
        NoHidden = &H2000
        FoldersOnly = &H4000
        NoROM = &H8000
    End Enum
End Namespace
