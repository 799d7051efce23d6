Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
''' <summary>
''' The attribute links this support class to the VB6MaskEdBox control type.
''' </summary>
<VB6ControlSupport(GetType(VB6MaskEdBox))>
Public Class VB6MaskEdBox_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        Dim maskEdComp As VBComponent = info.Component
        ' A missing PromptInclude counts as True and gives 3. False gives 0.
        Dim maskFormat As Integer = If(maskEdComp.GetPropertyValue("PromptInclude", True), 3, 0)
        ' The derived number is added to the same component's properties, so PromptInclude set to
        ' True yields TextMaskFormat 3.
        maskEdComp.Properties.Add("TextMaskFormat", maskFormat)
        ' No new components are returned; the only change is made in place on info.Component.
        Return Nothing
    End Function

End Class
End Namespace
