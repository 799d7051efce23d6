''' <summary>
''' Identifies the kind of <see cref="ProjectItem"/>
''' </summary>
''' <remarks>The first 6 constants are identical with vbext_ComponentType - needed for reliable serialization</remarks>
Public Enum ProjectItemKind As Short
    ' These enumeration constants specify the Visual Basic Extensibility component type. 
    [Module] = 0
    [Class] = 1
    Form = 2
    MDIForm = 3
    UserControl = 4
    DataEnvironment = 5

    ''' <summary>
    ''' Values from 6 on belong to this enum only and must not be read as vbext_ComponentType
    ''' values.
    ''' </summary>
    PropertyPage = 6
    UserDocument = 7
End Enum
