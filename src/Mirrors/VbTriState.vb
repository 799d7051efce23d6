' Mirrors VBA.VbTriState and maps it to Microsoft.VisualBasic.TriState; True is -1 as in VB
' Booleans, and -2 is the vbUseDefault default used by the Strings formatting functions.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbTriState")>
        <VB6TranslateAttribute("TriState", EnumMappingType:=GetType(Microsoft.VisualBasic.TriState))>
        Public Enum [VbTriState]
            vbFalse = 0
            vbTrue = -1
            vbUseDefault = -2
        End Enum
    End Class
End Namespace
