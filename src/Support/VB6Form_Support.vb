Imports System.Collections.Generic
Imports VBLibrary
Imports VBLibrary.VBRUN
Imports VBMigration.Support

Namespace Support
<VB6ControlSupport(GetType(VB6Form))>
<VB6ControlSupport(GetType(VB6MdiForm))>
Public Class VB6Form_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function GeneratePropertyCode(info As ControlSupportInfo) As String
        Dim result = ProcessClientSize(info)
        ' Adds exclusions only; the emitted code comes solely from ProcessClientSize.
        ProcessScaleMode(info)
        Return result
    End Function

    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component
        Dim menuComp = comp.GetMenuComponent()
        If menuComp IsNot Nothing Then
            comp.Properties.Add("MainMenuStrip", menuComp)
            ' For the default form type, ProcessClientSize adds these 24 pixels to the client
            ' height.
            comp.DeltaTop = 24
        End If

        If info.Pragmas IsNot Nothing AndAlso Not comp.Properties.ContainsKey("Font.Name") Then
            Dim formFont = info.Pragmas.Search("formfont")
            If formFont IsNot Nothing Then
                comp.Properties.Add("Font.Name", formFont.Arguments(0))
                If formFont.Arguments.Length >= 2 Then
                    comp.Properties.Add("Font.Size", formFont.Arguments(1))
                End If
            End If
        End If

        If Not comp.Properties.ContainsKey("StartUpPosition") Then
            comp.Properties.Add("StartUpPosition", 0)
        End If

        ' LinkTopic is kept only when LinkMode is nonzero. An empty or absent LinkTopic is left as
        ' it is.
        If comp.GetPropertyValue("LinkTopic", String.Empty).Length > 0 Then
            If comp.GetPropertyValue("LinkMode", 0) = 0 Then
                comp.Properties.Remove("LinkTopic")
            End If
        End If

        comp.RenameProperty("Caption", "Text")
        Return Nothing
    End Function

End Class
End Namespace
