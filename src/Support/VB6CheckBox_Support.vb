' Renames a VB6 check box's Caption property to Text while parsing, and adds no components.
Option Strict On

Imports VBLibrary

Namespace Support

<VB6ControlSupport(GetType(VB6CheckBox))> _
Public Class VB6CheckBox_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        ' Rename the Caption property to Text.
        info.Component.RenameProperty("Caption", "Text")
        Return Nothing
    End Function

End Class
End Namespace
