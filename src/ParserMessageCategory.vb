''' <summary>
''' Identifies the type of message returned from the parser.
''' </summary>
Public Enum ParserMessageCategory
    'Config file generated parse messages.

    ''' <summary>
    ''' Warning: Pragma comment could not be associated with any code and therefore lost or manual action is required.
    ''' </summary>
    PragmaWarning = 61476
    ''' <summary>
    ''' These decimal values fall in the same range as the hex members below; for example 61492 is
    ''' &amp;HF034.
    ''' </summary>
    TypeLibWarning = 61492

    ''' <summary>
    ''' Warning: Project is not the current VB6/VBA version.
    ''' </summary>
    OutdatedProjectWarning = 61460

    'User defined parse messages.
    ''' <summary>
    ''' Error: User aborted the processing.
    ''' </summary>
    UserAbortedError = 61816
    ''' <summary>
    ''' Error: Pragma comment could not be associated with any code.
    ''' </summary>
    PragmaError = 61784
    ''' <summary>
    ''' Error: An error with the processed resource made it impossible to continue the conversion. 
    ''' </summary>
    ResourceError = 61752
    ''' <summary>
    ''' Error: Parsing failed due to invalid VB6/VBA code. 
    ''' </summary>
    ParsingError = 61720
    ''' <summary>
    ''' Error: Error during type library processing. 
    ''' </summary>
    TypeLibError = 61768
    ''' <summary>
    ''' Error: An error occured during writing of the converted code.
    ''' </summary>
    WriteError = 61800
    ''' <summary>
    ''' Error: An error occured during code generation.
    ''' </summary>
    GenerationError = 61736

    ''' <summary>
    ''' Error: Exception during parsing and all statements after it ignored
    ''' </summary>
    BinaryParsingWarning = 61508


    ''' <summary>
    ''' Info, Warning and Error are 61441, 61444 and 61704, and no other member has these values.
    ''' Members are not sequential, so a value must match one of them exactly.
    ''' </summary>
    Info = &HF001
    Warning = &HF004
    [Error] = &HF108

End Enum
