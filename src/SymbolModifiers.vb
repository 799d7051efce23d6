''' <summary>
''' Bit flags combined with Or to describe a symbol's declaration modifiers and conversion options,
''' each name being a single bit.
''' </summary>
<System.Flags()> _
Public Enum SymbolModifiers As Integer
    None = 0
    [WithEvents] = 1 << 0
    [Static] = 1 << 1
    Array = 1 << 3
    AsNew = 1 << 2
    [Optional] = 1 << 4
    [ParamArray] = 1 << 5
    [ByVal] = 1 << 6
    [ByRef] = 1 << 7
    [Declare] = 1 << 8
    [ReadOnly] = 1 << 9
    [WriteOnly] = 1 << 10
    [Default] = 1 << 11
    DefaultInstance = 1 << 12
    Enumerator = 1 << 13
    UseVB6Array = 1 << 16
    External = 1 << 14
    GlobalClass = 1 << 15
    UseZeroLBound = 1 << 17
    UseShiftedBounds = 1 << 18
    UseClassSuffix = 1 << 19
    UseVB6FixedStringNN = 1 << 20
    UseAutoNew = 1 << 21
    UseSystemString = 1 << 22
    ''' <summary>
    ''' Some bits carry several names (23, 24, 29, and 30 three times), so one set bit reads as
    ''' every name on it.
    ''' </summary>
    RenderAsInterface = 1 << 23
    MissingAs = 1 << 23
    IsAddressOfTarget = 1 << 30
    HasCallbackParameters = 1 << 30
    CanContainObject = 1 << 30
    ReturnVariable = 1 << 28
    ByrefString = 1 << 29
    DependsOnContainer = 1 << 29
    [Out] = 1 << 24
    GraphicMethod = 1 << 24
    Referenced = 1 << 26
    Disposable = 1 << 25
    ImplicitlyDeclared = 1 << 27
    ''' <summary>
    ''' Bit 31 is the Integer sign bit, so this value is negative.
    ''' </summary>
    RequiresGetPutSupport = 1 << 31

End Enum
