' Mirrors VBA.Constants as shared constants. StandardModule lets callers use them unqualified, as
' in a VB Module, and each translate name points at a ControlChars member or a named replacement.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Constants")>
        Public Class Constants
            <VB6TranslateAttribute("ControlChars.Back")>
            Public Const vbBack As String = ControlChars.Back
            <VB6TranslateAttribute("ControlChars.Cr")>
            Public Const vbCr As String = ControlChars.Cr
            <VB6TranslateAttribute("ControlChars.CrLf")>
            Public Const vbCrLf As String = ControlChars.CrLf
            <VB6TranslateAttribute("ControlChars.FormFeed")>
            Public Const vbFormFeed As String = ControlChars.FormFeed
            <VB6TranslateAttribute("ControlChars.Lf")>
            Public Const vbLf As String = ControlChars.Lf
            ''' <summary>
            ''' Its value equals vbCrLf, yet it translates to ControlChars.NewLine rather than
            ''' ControlChars.CrLf.
            ''' </summary>
            <VB6TranslateAttribute("ControlChars.NewLine")>
            Public Const vbNewLine As String = "" & ControlChars.CrLf & ""
            <VB6TranslateAttribute("ControlChars.NullChar")>
            Public Const vbNullChar As String = ControlChars.NullChar
            ''' <summary>
            ''' Declared as Nothing, so this is a null String reference; its translate name keeps
            ''' the VB6 spelling.
            ''' </summary>
            <VB6TranslateAttribute("vbNullString")>
            Public Const vbNullString As String = Nothing
            ''' <summary>
            ''' -2147221504 is &amp;H80040000; it translates to VBObjectError6 rather than to a
            ''' ControlChars member.
            ''' </summary>
            <VB6TranslateAttribute("VBObjectError6")>
            Public Const vbObjectError As Integer = -2147221504
            <VB6TranslateAttribute("ControlChars.Tab")>
            Public Const vbTab As String = ControlChars.Tab
            <VB6TranslateAttribute("ControlChars.VerticalTab")>
            Public Const vbVerticalTab As String = ControlChars.VerticalTab
        End Class
    End Class
End Namespace
