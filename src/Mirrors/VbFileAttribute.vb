' Mirrors VBA.VbFileAttribute and maps it to Microsoft.VisualBasic.FileAttribute; apart from
' vbNormal (0), each value is a distinct power of two, so vbHidden Or vbReadOnly gives 3.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbFileAttribute")>
        <VB6TranslateAttribute("FileAttribute", EnumMappingType:=GetType(Microsoft.VisualBasic.FileAttribute))>
        Public Enum VbFileAttribute
            vbAlias = 64
            vbArchive = 32
            vbDirectory = 16
            vbHidden = 2
            vbNormal = 0
            vbReadOnly = 1
            vbSystem = 4
            vbVolume = 8
        End Enum
    End Class
End Namespace
