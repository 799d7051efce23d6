' Adjusts a date picker's parsed properties. Format is replaced by the value from
' ResourceUtils.GetDumpedProperty when one exists, and a nonzero DateIsNull becomes Checked =
' False.
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6DTPicker))>
Public Class VB6DTPicker_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component
        comp.RemoveProperty("Format")
        Dim format = ResourceUtils.GetDumpedProperty(comp, "Format")
        If format IsNot Nothing Then comp.Properties.Add("Format", format)

        If comp.GetPropertyValue("DateIsNull", 0) <> 0 Then
            comp.Properties.Add("Checked", False)
            comp.RemoveProperty("DateIsNull")
        End If

        Return Nothing
    End Function

End Class
End Namespace
