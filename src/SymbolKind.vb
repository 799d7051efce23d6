''' <summary>
''' Kinds of symbols, from solution and project through members and variables to operators; values
''' follow declaration order from zero, so Unknown is 34.
''' </summary>
Public Enum SymbolKind As Short
    Solution
    Project
    [Enum]
    [Type]
    [Class]
    ''' <summary>
    ''' Module is 5 here but 0 in ProjectItemKind.
    ''' </summary>
    [Module]
    Form
    UserControl
    DataEnvironment
    PropertyPage
    UserDocument
    [Sub]
    [Function]
    PropertyGet
    PropertyLet
    PropertySet
    [Property]
    [Event]
    Label
    EnumItem
    TypeItem
    ClassVar
    LocalVar
    Parameter
    [Const]
    [Literal]
    [Implements]
    Component
    PrimitiveType
    UnaryOperator
    BinaryOperator
    WithOperator
    CompilerConst
    PrjReference
    Unknown
End Enum
