' Mirrors VBA.VbDayOfWeek and maps it to Microsoft.VisualBasic.FirstDayOfWeek: Sunday is 1 through
' Saturday 7, and 0 selects the system setting.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbDayOfWeek")>
        <VB6TranslateAttribute("FirstDayOfWeek", EnumMappingType:=GetType(Microsoft.VisualBasic.FirstDayOfWeek))>
        Public Enum VbDayOfWeek
            vbFriday = 6
            vbMonday = 2
            vbSaturday = 7
            vbSunday = 1
            vbThursday = 5
            vbTuesday = 3
            vbUseSystemDayOfWeek = 0
            vbWednesday = 4
        End Enum
    End Class
End Namespace
