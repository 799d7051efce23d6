' Mirrors VBA.VbDateTimeFormat and maps it to Microsoft.VisualBasic.DateFormat; members are listed
' alphabetically, so the values 0 to 4 appear out of order.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbDateTimeFormat")>
        <VB6TranslateAttribute("DateFormat", EnumMappingType:=GetType(Microsoft.VisualBasic.DateFormat))>
        Public Enum VbDateTimeFormat
            vbGeneralDate = 0
            vbLongDate = 1
            vbLongTime = 3
            vbShortDate = 2
            vbShortTime = 4
        End Enum
    End Class
End Namespace
