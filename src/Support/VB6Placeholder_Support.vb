' Strips a placeholder component down to its Name, Index, Left, Top, Width and Height properties
' and emits no code.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6Placeholder))>
Public Class VB6Placeholder_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim phComp As VBComponent = info.Component

        ' Get a list of properties to remove
        Dim delPropNames As New List(Of String)
        ' Names are gathered in a separate list and removed afterwards so Properties is not
        ' modified while it is being enumerated.
        For Each kvp As KeyValuePair(Of String, Object) In phComp.Properties
            Dim propName As String = kvp.Key

            If Not propName.IsAnyOf("Name", "Index", "Left", "Top", "Width", "Height") Then
                delPropNames.Add(propName)
            End If
        Next

        ' Remove extraneous properties
        phComp.RemoveProperties(delPropNames)

        Return String.Empty
    End Function
End Class
End Namespace
