' Decides whether a Frame maps to a borderless type, named as the current NetTypeName plus
' "NoBorder". Without an array element, only an exact VB6Frame with BorderStyle 0 (the default is
' 1) converts. Caption is then renamed to Text and BorderStyle is dropped.
Imports VBLibrary
Imports VBLibrary.VBRUN

Namespace Support
<VB6ControlSupport(GetType(VB6Frame))>
Public Class VB6Frame_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component
        Dim convertToNoBorder = (comp.NetType Is GetType(VB6Frame) AndAlso comp.GetPropertyValue("BorderStyle", 1) = 0)

        Dim noBorderControlTypeName = comp.NetTypeName + "NoBorder"

        ' When FindFirstArrayComponent returns a component, that component alone decides,
        ' replacing this component's own check. It converts if its BorderStyle is 0 or its type
        ' name already ends in the NoBorder form.
        Dim firstElemComp = info.FindFirstArrayComponent
        If firstElemComp IsNot Nothing Then
            convertToNoBorder = firstElemComp.GetPropertyValue("BorderStyle", 1) = 0 OrElse
                                String.IsNullOrEmpty(firstElemComp.NetTypeName) = False AndAlso
                                firstElemComp.NetTypeName = noBorderControlTypeName
        End If

        If convertToNoBorder Then comp.NetTypeName = noBorderControlTypeName
        comp.RenameProperty("Caption", "Text")
        comp.RemoveProperty("BorderStyle")
        Return Nothing
    End Function

End Class
End Namespace
