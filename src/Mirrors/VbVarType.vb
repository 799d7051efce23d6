' Mirrors VBA.VBVarType, the enum Information.VarType returns, and maps it to
' Microsoft.VisualBasic.VariantType. vbArray (8192) is added to an element code, so an array of
' Long reports 8192 + 3 = 8195.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VBVarType")>
        <VB6TranslateAttribute("VariantType", EnumMappingType:=GetType(Microsoft.VisualBasic.VariantType))>
        Public Enum [VbVarType]
            vbArray = 8192
            vbBoolean = 11
            vbByte = 17
            vbCurrency = 6
            vbDataObject = 13
            vbDate = 7
            vbDecimal = 14
            vbDouble = 5
            vbEmpty = 0
            vbError = 10
            vbInteger = 2
            vbLong = 3
            vbNull = 1
            vbObject = 9
            vbSingle = 4
            vbString = 8
            vbUserDefinedType = 36
            vbVariant = 12
        End Enum
    End Class
End Namespace
