Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        ''' <summary>
        ''' vbTextCompare ignores case. vbBinaryCompare compares character codes.
        ''' </summary>
        <VB6ObjectAttribute("VBA.VbCompareMethod")>
        <VB6TranslateAttribute("CompareMethod", EnumMappingType:=GetType(Microsoft.VisualBasic.CompareMethod))>
        Public Enum VbCompareMethod
            ''' <summary>
            ''' Explicit values keep the alphabetical order from renumbering members, so 0 and 1
            ''' match CompareMethod.Binary and CompareMethod.Text in the mapped enum.
            ''' </summary>
            vbBinaryCompare = 0
            vbDatabaseCompare = 2
            vbTextCompare = 1
        End Enum
    End Class
End Namespace
