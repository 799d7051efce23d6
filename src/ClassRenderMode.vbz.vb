''' <summary>
''' Class rendering modes with explicit values, Class (0) through CallBackDelegate (5).
''' </summary>
Public Enum ClassRenderMode
   [Class] = 0
   ClassAndInterface = 1
   [Interface] = 2
   [Module] = 3
   Skeleton = 4
   CallBackDelegate = 5
End Enum
