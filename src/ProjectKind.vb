''' <summary>
''' Identifies the VB project kind
''' </summary>
Public Enum ProjectKind As Short


    ''' <summary>
    ''' Exe is 0, so a Short that was never assigned reads as Exe.
    ''' </summary>
    Exe = 0
    ActiveXExe = 1

    ActiveXDll = 2

    ''' <summary>
    ''' Not used - only for backward-compatibility
    ''' </summary>
    Control = 3
    Unknown = -1

End Enum
