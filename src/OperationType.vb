''' <summary> 
''' Value that represents the type of notification being sent by VBMigration.
''' </summary>
Public Enum OperationType
    ''' <summary>
    ''' Members have no explicit values, so each value is its position counted from zero:
    ''' SolutionRead is 0, ProjectRead 8, ProjectItemRead 16, and inserting or moving a member
    ''' renumbers every later one.
    ''' </summary>
    SolutionRead
    SolutionParsed
    SolutionParseStatementsCompleted
    SolutionCreateProjectReferencesCompleted
    SolutionResolveSymbolTypesCompleted
    SolutionParseExpressionsCompleted
    SolutionConvertCompleted
    SolutionWritten

    ProjectRead
    ProjectParsed
    ProjectParseStatementsCompleted
    ProjectCreateProjectReferencesCompleted
    ProjectResolveSymbolTypesCompleted
    ProjectParseExpressionsCompleted
    ProjectConvertCompleted
    ProjectWritten

    ''' <summary>
    ''' The item stages have no reference-creation or written step.
    ''' </summary>
    ProjectItemRead
    ProjectItemParsed
    ProjectItemParseStatementsCompleted
    ProjectItemResolveSymbolTypesCompleted
    ProjectItemParseExpressionsCompleted
    ProjectItemConvertCompleted


End Enum
