''' <summary>
''' Indicates the kind of the message
''' </summary>
Public Enum ParserMessageKind
    ''' <summary>
    ''' Message represents a single line (before parsing occurs)
    ''' </summary>
    Info = 0

    ''' <summary>
    ''' Message represent a warning
    ''' </summary>
    Warning = 1

    ''' <summary>
    ''' Message represent an issue - something that cannot be automatically fixed
    ''' </summary>
    Issue = 2

    ''' <summary>
    ''' Message represents error - something that would not compile
    ''' </summary>
    [Error] = 3

    ''' <summary>
    ''' Message represents an failure - something that stopped the parser with unknown cause.
    ''' </summary>
    Exception = 4

    ''' <summary>
    ''' Message represents a failure (errors caught and handled manually)
    ''' </summary>
    Failure = 5


End Enum
