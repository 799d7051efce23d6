' Mirrors VBA.VbMsgBoxResult, the button codes 1 to 7 returned by Interaction.MsgBox, and maps it
' to Microsoft.VisualBasic.MsgBoxResult.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbMsgBoxResult")>
        <VB6TranslateAttribute("MsgBoxResult", EnumMappingType:=GetType(Microsoft.VisualBasic.MsgBoxResult))>
        Public Enum [VbMsgBoxResult]
            vbAbort = 3
            vbCancel = 2
            vbIgnore = 5
            vbNo = 7
            vbOK = 1
            vbRetry = 4
            vbYes = 6
        End Enum
    End Class
End Namespace
