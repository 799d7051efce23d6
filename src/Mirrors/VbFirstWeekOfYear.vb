' Mirrors VBA.VbFirstWeekOfYear and maps it to Microsoft.VisualBasic.FirstWeekOfYear; 0 selects
' the system setting and 1 to 3 select the named rules.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbFirstWeekOfYear")>
        <VB6TranslateAttribute("FirstWeekOfYear", EnumMappingType:=GetType(Microsoft.VisualBasic.FirstWeekOfYear))>
        Public Enum VbFirstWeekOfYear
            vbFirstFourDays = 2
            vbFirstFullWeek = 3
            vbFirstJan1 = 1
            vbUseSystem = 0
        End Enum
    End Class
End Namespace
