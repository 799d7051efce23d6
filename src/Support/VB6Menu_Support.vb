' Turns a menu item whose Caption is "-" into a ToolStripSeparator component that keeps only its
' Index property.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6Menu))>
Public Class VB6Menu_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        Dim menuComp As VBComponent = info.Component

        ' Convert separator menu items
        If menuComp.NetTypeName = GetType(VB6Menu).FullName AndAlso menuComp.GetPropertyValue("Caption", String.Empty) = "-" Then
            menuComp.NetType = GetType(ToolStripSeparator)
            menuComp.NetTypeName = menuComp.NetType.FullName
            ' The index is read before Properties.Clear so it can be restored as the separator's
            ' only property.
            Dim menuIndex As Integer = menuComp.Index
            menuComp.Properties.Clear()
            menuComp.Properties.Add("Index", menuIndex)
        End If

        Return Nothing
    End Function

End Class
End Namespace
