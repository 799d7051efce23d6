<System.Flags()> _
Public Enum WarningKind
    None = 0

    Info = 1 << 0
    ''' <summary>
    ''' Issue must be fixed by hand after conversion
    ''' </summary>
    ToDo = 1 << 1
    ''' <summary>
    ''' All VBMigration should log it in its About dialog
    ''' </summary>
    Warning = 1 << 2
    ''' <summary>
    ''' Issue that have been dealt with but may or may not need to be fixed.
    ''' </summary>
    Issue = 1 << 3

    ''' <summary>
    ''' &amp;HF covers only the four kinds above, so a new bit is not part of All.
    ''' </summary>
    All = &HF

End Enum
