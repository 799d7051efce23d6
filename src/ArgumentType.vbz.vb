''' <summary>
''' Short-backed enumeration of argument forms: Missing, Variable or Expression.
''' </summary>
Public Enum ArgumentType As Short
   Missing
   Variable
   Expression
End Enum
