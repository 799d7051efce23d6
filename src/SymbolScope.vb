''' <summary>
''' Access scope of a symbol, from None as 0 to Protected as 4.
''' </summary>
Public Enum SymbolScope As Short
    None
    [Public]
    [Friend]
    [Private]
    [Protected]


End Enum
