''' <summary>
''' Holds two boolean values. Intended for properties that have a default (usually true/false) value and an optional assignment.
''' </summary>
Public Enum ThreeValueMode
    
    ''' <summary>
    ''' Has a value that is true.
    ''' </summary>
    Yes
    ''' <summary>
    ''' Has a value that is false.
    ''' </summary>
    No
    ''' <summary>
    ''' Value is explicitly forced.
    ''' </summary>
    Force
    Auto
End Enum
