' Code generation points MdiWindowListItem at a child menu whose WindowList flag is set. Parsing
' hides the menu when the root component is a UserControl.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6MainMenu))>
Public Class VB6MainMenu_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        ' Detect use of the "WindowList" property
        Dim menuComp As VBComponent = info.Component
        Dim retval As String = String.Empty

        For Each cComp As VBComponent In menuComp.Components
            ' Each matching child overwrites retval, so when several children have WindowList set
            ' only the last one is used. With none, an empty string is returned.
            If cComp.GetPropertyValue("WindowList", False) Then retval = "§t§t§0.MdiWindowListItem = Me.§1§n".FormatCode(info.CompRef, cComp.NetName)
        Next

        Return retval
    End Function

    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        If info.RootComponent.Symbol.Kind = SymbolKind.UserControl Then info.Component.SetProperty("Visible", False)
        Return Nothing
    End Function

End Class
End Namespace
