' Rewrites font names in the stored TextRTF value and emits no code. Courier and Fixedsys become
' Courier New, and a fixed list of other names, plus any name starting with WST_, become Arial.
Imports System.Text.RegularExpressions
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support

<VB6ControlSupport(GetType(VB6RichTextBox))>
Public Class VB6RichTextBox_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        ' Replace legacy font names in the RTF
        Dim rtfComp As VBComponent = info.Component
        Dim rtfValue As String = rtfComp.GetPropertyValue("TextRTF", String.Empty)

        If rtfValue.Length > 0 Then
            ' The lookbehind and lookahead restrict matches to a name that directly follows
            ' "\fcharset0 " and is followed by ";}", ignoring case. "\fcharset0 MS Sans Serif;}"
            ' becomes "\fcharset0 Arial;}", while the same words elsewhere in the text stay
            ' unchanged.
            rtfValue = Regex.Replace(rtfValue, "(?<=\\fcharset0 )(Courier|Fixedsys)(?=;})", "Courier New", RegexOptions.IgnoreCase)
            rtfValue = Regex.Replace(rtfValue, "(?<=\\fcharset0 )(Modern|MS Sans Serif|MS Serif|Roman|Script|Small Fonts|System|Terminal|WST_\w+)(?=;})", "Arial", RegexOptions.IgnoreCase)
            rtfComp.SetProperty("TextRTF", rtfValue)
        End If

        Return String.Empty
    End Function

End Class
End Namespace
