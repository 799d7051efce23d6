Imports VBLibrary
Imports VBLibrary.VBRUN

Namespace Support
<VB6ControlSupport(GetType(VB6Label))>
Public Class VB6Label_Support
    Inherits VB6ControlSupportBase

    ''' <summary>
    ''' Changes info.Component in place rather than building new components.
    ''' </summary>
    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        ' The VB6 Caption becomes the Text property.
        info.Component.RenameProperty("Caption", "Text")
        ' No component array is created here, so callers receive Nothing.
        Return Nothing
    End Function

End Class
End Namespace
