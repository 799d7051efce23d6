''' <summary>
''' Three nesting levels for a symbol, from project (0) to class member (2).
''' </summary>
Public Enum SymbolLevel
    Project = 0
    ProjectItem = 1
    ClassMember = 2
End Enum
