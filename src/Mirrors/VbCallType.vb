' Mirrors VBA.VbCallType with its VB6 values, naming Microsoft.VisualBasic.CallType as the enum it
' maps to.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbCallType")>
        <VB6TranslateAttribute("CallType", EnumMappingType:=GetType(Microsoft.VisualBasic.CallType))>
        Public Enum VbCallType
            VbGet = 2
            VbLet = 4
            VbMethod = 1
            VbSet = 8
        End Enum
    End Class
End Namespace
