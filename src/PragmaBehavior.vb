''' <summary>
''' Represents the way the parser should handle a specific pragma
''' </summary>
Public Enum PragmaBehavior
    ''' <summary>
    ''' Completely ignore the pragma during conversion and let pass to the following phase.
    ''' </summary>
    DoNothing = 0
    ''' <summary>
    ''' Remove the pragma from the text and save it to the SymbolReference. 
    ''' </summary>
    AssociateAtParsing = 1
    ''' <summary>
    ''' Keep the remark in the parsed statements list and try to associate them with code during code-generation. 
    ''' </summary>
    AssociateAtGeneration = 2
End Enum
