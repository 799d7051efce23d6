' Prepares VB6 Line and Shape components. When the container's NetType does not implement
' IVB6ComponentContainer, the container's NetName is recorded as a Container property. Shapes
' whose container ScaleMode is not twips get their four geometry values rescaled.
Imports VBLibrary
Imports VBLibrary.VBRUN

Namespace Support
<VB6ControlSupport(GetType(VB6Line))>
<VB6ControlSupport(GetType(VB6Shape))>
Public Class VB6LineShape_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component
        If GetType(IVB6ComponentContainer).IsAssignableFrom(comp.Container.NetType) = False Then
            comp.Properties.Add("Container", comp.Container.NetName)
        End If

        If comp.NetType Is GetType(VB6Shape) Then
            Dim scale = comp.Container.GetPropertyValue("ScaleMode", ScaleModeConstants.vbTwips)
            If scale <> ScaleModeConstants.vbTwips Then
                ' Each value is divided by the twips unit-to-pixel ratio and multiplied by the
                ' container scale's ratio. Horizontal ratios (True) apply to Left and Width,
                ' vertical ones to Top and Height. ScaleMode defaults to twips, which skips this
                ' step.
                comp.Properties("Left") = comp.GetPropertyValue("Left", 0!) / VB6Utils.UnitToPixelRatio(ScaleModeConstants.vbTwips, True) * VB6Utils.UnitToPixelRatio(scale, True)
                comp.Properties("Top") = comp.GetPropertyValue("Top", 0!) / VB6Utils.UnitToPixelRatio(ScaleModeConstants.vbTwips, False) * VB6Utils.UnitToPixelRatio(scale, False)
                comp.Properties("Width") = comp.GetPropertyValue("Width", 0!) / VB6Utils.UnitToPixelRatio(ScaleModeConstants.vbTwips, True) * VB6Utils.UnitToPixelRatio(scale, True)
                comp.Properties("Height") = comp.GetPropertyValue("Height", 0!) / VB6Utils.UnitToPixelRatio(ScaleModeConstants.vbTwips, False) * VB6Utils.UnitToPixelRatio(scale, False)
            End If
        End If

        Return Nothing
    End Function

End Class
End Namespace
