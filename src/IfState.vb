''' <summary>
''' Represents the evaluated state of an If-Then-Else or If# directive block in the code.
''' </summary>
Public Enum IfState
    'Important: Don't change the values of these members - cf. IfDirectivesProcessor
    Complete = 2
    ''' <summary>
    ''' True is 0 and False is 1, so a member cannot be got by converting a Boolean.
    ''' </summary>
    [False] = 1
    [True] = 0
End Enum
