''' <summary>
''' Represent the ProjectReference kind
''' </summary>
Public Enum ProjectReferenceKind As Short
    ''' <summary>
    ''' This reference to a project reference has not yet been attempted to be resolved.
    ''' </summary>
    Unknown = 0

    ''' <summary>
    '''  This ProjectReference represents an intrinsic VB library
    ''' </summary>
    VBLibrary = 1

    ''' <summary>
    ''' This ProjectReference represents an external type library
    ''' </summary>
    TypeLib = 2
    ''' <summary>
    ''' This ProjectReference represent a project
    ''' </summary>
    Project = 3

End Enum
