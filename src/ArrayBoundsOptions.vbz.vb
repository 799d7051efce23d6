''' <summary>
''' Array bounds modes; the first four take 0 to 3, and ForceVB6Array is 4.
''' </summary>
Public Enum ArrayBoundsOptions
   Unchanged
   ForceZero
   Shift
   VB6Array
   ForceVB6Array = 4
End Enum
