' Reads Picture as a string and, when it is nonempty, writes it back through SetProperty. An
' absent or empty Picture is left untouched.
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6Image))>
Public Class VB6Image_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component

        Dim imgdata = comp.GetPropertyValue("Picture", String.Empty)
        If imgdata.Length > 0 Then
            comp.SetProperty("Picture", imgdata)
        End If

        Return Nothing
    End Function

End Class
End Namespace
