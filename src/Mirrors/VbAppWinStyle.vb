Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        ''' <summary>
        ''' The values match Microsoft.VisualBasic.AppWinStyle, the enum named by EnumMappingType.
        ''' </summary>
        <VB6ObjectAttribute("VBA.VbAppWinStyle")>
        <VB6TranslateAttribute("AppWinStyle", EnumMappingType:=GetType(Microsoft.VisualBasic.AppWinStyle))>
        Public Enum VbAppWinStyle
            ''' <summary>
            ''' Each member sets its value explicitly, so listing them alphabetically leaves the
            ''' numbers unchanged; they run 0 to 4 and then 6, and no member holds 5.
            ''' </summary>
            vbHide = 0
            vbMaximizedFocus = 3
            vbMinimizedFocus = 2
            vbMinimizedNoFocus = 6
            vbNormalFocus = 1
            vbNormalNoFocus = 4
        End Enum
    End Class
End Namespace
