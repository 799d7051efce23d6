''' <summary>
''' Short-backed enumeration of argument kinds, Any (0) through Expression (10).
''' </summary>
Public Enum ArgumentKind As Short
   Any = 0
   Scalar = 1
   [Object] = 2
   [ReDim] = 3
   Type = 4
   Method = 5
   Input = 6
   Print = 7
   [RaiseEvent] = 8
   CompilerDirective = 9
   Expression = 10
End Enum
