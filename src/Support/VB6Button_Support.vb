' Generates designer code for a VB6 button's properties. It emits a ToolTipText assignment when
' the tooltip is not empty. When NumButtonMenus is positive, it also emits one
' DropDownItems.AddRange statement listing menu items named after the control reference.
Imports VBLibrary

Namespace Support

<VB6ControlSupport(GetType(VB6Button))> _
Public Class VB6Button_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim vbComp As VBComponent = info.Component
        Dim compRef As String = info.CompRef
        Dim code As String = String.Empty

        Dim toolTipText As String = vbComp.GetPropertyValue(Of String)("ToolTipText", String.Empty)
        If toolTipText.Length > 0 Then
            code &= OutputCode.FormatString("§t§t§0.ToolTipText = §1§n", compRef, TranslateHelpers.EmbedInQuotes(toolTipText, False))
        End If

        Dim numButtonMenus As Integer = vbComp.GetPropertyValue(Of Integer)("NumButtonMenus", 0)
        ' A zero or negative count returns only the tooltip code, which may be empty.
        If numButtonMenus <= 0 Then Return code

        code &= OutputCode.FormatString("§t§t§0.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {", compRef)
        ' For compRef "Me.Btn" and three menus, the list reads "Me.Btn_MenuItem1,
        ' Me.Btn_MenuItem2, Me.Btn_MenuItem3", with a comma only before the second and later
        ' items.
        For i As Integer = 1 To numButtonMenus
            If i > 1 Then code &= ", "
            code &= OutputCode.FormatString("§0_MenuItem§1", compRef, i)
        Next
        Return code & OutputCode.FormatString("})§n")
    End Function

End Class
End Namespace
