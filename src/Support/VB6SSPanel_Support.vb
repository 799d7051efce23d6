' Moves the panel's child components to its container through MoveChildComponentsToContainer
' during parsing and returns Nothing instead of a list of new components.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6SSPanel))>
Public Class VB6SSPanel_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        info.Component.MoveChildComponentsToContainer()
        Return Nothing
    End Function

End Class
End Namespace
