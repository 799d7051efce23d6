' Emits a single Orientation assignment for the scroll bar. An even VB6 Orientation value (0 when
' absent) maps to cc2OrientationVertical, and an odd one maps to cc2OrientationHorizontal.
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6FlatScrollBar))>
Public Class VB6FlatScrollBar_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function GeneratePropertyCode(info As ControlSupportInfo) As String
        Dim comp = info.Component

        Dim fcode = "§t§t§0.Orientation = MSComCtl2.OrientationConstants."
        If comp.GetPropertyValue("Orientation", 0) Mod 2 = 0 Then
            fcode += "cc2OrientationVertical"
        Else
            fcode += "cc2OrientationHorizontal"
        End If
        Return OutputCode.FormatCode(fcode & "§n", info.CompRef)
    End Function

End Class
End Namespace
