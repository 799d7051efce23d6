''' <summary>
''' Represent a warning category
''' </summary>
''' <remarks>
''' The need to register types and we want to allow subclasses of warnings to be added dynamically
''' so I need full class names and type arrays (not enom not simple strings)
''' </remarks>
Public Enum WarningCategory
    ''' <summary>
    ''' This is not a Flags enum, so its values do not combine with Or.
    ''' </summary>
    Syntax = 0
    Language = 1
    CodeAnalysis = 2
    Library = 3

End Enum
