' Mirrors VBA.VbMsgBoxStyle and maps it to Microsoft.VisualBasic.MsgBoxStyle. Values from separate
' groups are added together: buttons 0 to 5, icons 16 to 64, default buttons in steps of 256, and
' modality and options from 4096 up. For example, vbYesNo + vbQuestion = 36.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.VbMsgBoxStyle")>
        <VB6TranslateAttribute("MsgBoxStyle", EnumMappingType:=GetType(Microsoft.VisualBasic.MsgBoxStyle))>
        Public Enum [VbMsgBoxStyle]
            vbAbortRetryIgnore = 2
            ''' <summary>
            ''' vbApplicationModal, vbDefaultButton1 and vbOKOnly all equal 0, so each is what a
            ''' style means when its group is left out.
            ''' </summary>
            vbApplicationModal = 0
            vbCritical = 16
            vbDefaultButton1 = 0
            vbDefaultButton2 = 256
            vbDefaultButton3 = 512
            vbDefaultButton4 = 768
            vbExclamation = 48
            vbInformation = 64
            vbMsgBoxHelpButton = 16384
            vbMsgBoxRight = 524288
            vbMsgBoxRtlReading = 1048576
            vbMsgBoxSetForeground = 65536
            vbOKCancel = 1
            vbOKOnly = 0
            vbQuestion = 32
            vbRetryCancel = 5
            vbSystemModal = 4096
            vbYesNo = 4
            vbYesNoCancel = 3
        End Enum
    End Class
End Namespace
