' Converts a VB6 status bar into a WinForms StatusStrip companion with one ToolStripStatusLabel
' per panel. ParseProperties works from the component's flat property bag. It moves the shared
' appearance properties onto the new strip and maps Align to Dock. It then reads each panel from
' keys prefixed Panels.Panel<n>. and folds Key, Style, AutoSize, Text, MinWidth and Tag into a
' single Tag string. GeneratePropertyCode emits code that links the wrapper to its strip and adds
' the panels under the same <name>_Panel<n> pattern. Both methods read the count from
' Panels.NumPanels.
Option Strict Off
Option Explicit On

Imports System.ComponentModel.Design
Imports VBMigration.Functions
Imports VBLibrary
Imports VBLibrary.Framework
Imports VBLibrary.VB6PropertySupport

Namespace Support
    <VB6ControlSupport(GetType(VB6StatusBar))> _
    Public Class VB6StatusBar_Support
        Inherits VB6ControlSupportBase

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds the code as one string: a 2×2 Size and a StatusStrip link for the wrapper, then a
        ''' single AddRange of every panel label. Example: CompRef StatusBar1 with three panels
        ''' gives StatusBar1_Control.Items.AddRange(New System.Windows.Forms.ToolStripItem()
        ''' {StatusBar1_Panel1, StatusBar1_Panel2, StatusBar1_Panel3}).
        ''' </summary>
        Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
            Dim propertyCode As String

            Dim comp As VBComponent = info.Component

            ' get the vb6 control name
            Dim vControlName As String = info.CompRef
            ' The strip name pairs with the _Control component that ParseProperties creates.
            Dim netControlName As String = vControlName & "_Control"

            ' get the property code
            propertyCode = "§t§t§0.Size = New System.Drawing.Size(2, 2)§n"
            propertyCode = FormatCode(propertyCode, vControlName) + FormatString("§t§t§0.StatusStrip = §1§n", vControlName, netControlName)

            Dim numPanels As Integer = comp.GetPropertyValue(Of Integer)("Panels.NumPanels", 0)
            ' With a zero or negative count no AddRange line is emitted, so an empty status bar
            ' still gets its Size and StatusStrip lines.
            If numPanels <= 0 Then Return propertyCode

            propertyCode += FormatString("§t§t§0.Items.AddRange(New System.Windows.Forms.ToolStripItem() {", netControlName)
            For iPanel As Integer = 1 To numPanels

                ' A comma goes before every name except the first, so the array literal has no
                ' trailing separator.
                If iPanel > 1 Then propertyCode += ", "
                propertyCode += FormatString("§0_Panel§1", vControlName, iPanel)

            Next iPanel
            propertyCode += FormatString("})§n")

            Return propertyCode
        End Function

        ''' <summary>
        ''' Returns the new components in order: the StatusStrip first, then one label per panel.
        ''' Afterwards the VB6 component keeps only what was not moved, plus Left and Top.
        ''' </summary>
        Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()

            Dim comp As VBComponent = info.Component

            ' populate a list of Components to add to the ControlInfoCollection
            Dim list As New List(Of VBComponent)

            ' create the .NET StatusStrip control that holds the panels
            Dim statusBarControl As New VBComponent(comp.NetName & "_Control", GetType(System.Windows.Forms.StatusStrip), comp.Container)
            statusBarControl.TypeName = "MSComctlLib.StatusBar"
            list.Add(statusBarControl)

            ' Links the VB6 component to its strip; the moves below copy properties onto
            ' statusBarControl, not onto comp.
            comp.CompanionComponent = statusBarControl

            ' the default behavior of the VB6 control is ShowTips = True
            If Not comp.Properties.ContainsKey("ShowTips") Then
                ' This must run before the move loop below, so that the default reaches the strip
                ' as ShowItemToolTips.
                comp.Properties.Add("ShowTips", True)
            End If

            Dim propertyValue As Object = New Object()

            ' MoveProperties
            Dim propertyList As String()
            propertyList = New String() {"Left", "Top", "Width", "Height", "Font.Name", _
                                         "Font.Size", "Font.Charset", "Font.Weight", _
                                         "Font.Underline", "Font.Italic", "Font.Strikethrough", _
                                         "BackColor", "CausesValidation", "Enabled", "ForeColor", _
                                         "ToolTipText", "TabIndex", "TabStop", "Tag", "Visible", _
                                         "ShowTips"}
            ' Each listed property that exists is copied to the strip, renamed where needed;
            ' absent ones are skipped, so the strip keeps its own defaults for them.
            For Each propName As String In propertyList
                If comp.Properties.ContainsKey(propName) Then

                    ' var holds new name for some props
                    Dim newName As String = propName
                    If propName = "ShowTips" Then newName = "ShowItemToolTips"

                    ' add property and remove from comp
                    statusBarControl.Properties.Add(newName, comp.GetPropertyValue(Of Object)(propName, propertyValue))
                    ' Left and Top are copied but also stay on the VB6 component; every other
                    ' listed property is removed from it once copied.
                    If Functions.IsAnyOf(propName, {"Left", "Top"}) = False Then comp.RemoveProperty(propName)
                End If
            Next

            ' VB6-only properties are not moved to the .NET control, including:
            ' MousePointer, MouseIcon, Picture.

            ' ================================================
            ' new .NET properties based on existing properties
            ' ================================================

            ' Align -> Dock
            Dim propertyValueStr As String = comp.GetPropertyValue(Of String)("Align", String.Empty)
            ' Only Align values the guard accepts as 0 through 4 index the array, so 2 gives
            ' DockStyle.Bottom; anything else leaves Dock unset.
            If Functions.IsAnyOfChar(propertyValueStr, {"0"c, "1"c, "2"c, "3"c, "4"c}) = True Then
                Dim items As DockStyle() = {DockStyle.None, DockStyle.Top, DockStyle.Bottom, DockStyle.Left, DockStyle.Right}
                statusBarControl.Properties.Add("Dock", items(CType(propertyValueStr, Integer)))
            End If

            ' add child components
            ' add StatusBarPanel
            Dim numPanels As Integer = comp.GetPropertyValue(Of Integer)("Panels.NumPanels", 0)
            ' The loop starts at 1 to match the one-based Panels.Panel<n> keys; a missing count
            ' gives 0 and creates no panels.
            For iPanel As Integer = 1 To numPanels
                ' Panels hang off comp.Parent, not off the strip, and are named
                ' <NetName>_Panel<n>, which are the names GeneratePropertyCode adds to the strip.
                Dim statusBarPanel As New VBComponent(FormatString("§0_Panel§1", comp.NetName, iPanel), _
                                                      GetType(System.Windows.Forms.ToolStripStatusLabel), comp.Parent)
                statusBarPanel.TypeName = "MSComctlLib.Panel"
                statusBarPanel.NetWrapperType = GetType(VBLibrary.VB6Panel)
                list.Add(statusBarPanel)

                Dim propertyPrefix As String = FormatString("Panels.Panel§0.", iPanel)

                ' Key
                Dim propName As String = propertyPrefix + "Key"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                ' TagText starts with the Key entry and collects further entries below; it becomes
                ' the label's Tag only if something ends up in it.
                Dim TagText As String = VB6Utils.GetTagPropertyText("Key", propertyValueStr, String.Empty)

                ' Style
                propName = propertyPrefix + "Style"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "0")
                TagText += VB6Utils.GetTagPropertyText("Style", propertyValueStr, "0")
                ' Kept as an integer for the Enabled step below.
                Dim panelStyle As Integer = comp.GetPropertyValue(Of Integer)(propName, 0)

                ' AutoSize
                propName = propertyPrefix + "AutoSize"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "0")
                TagText += VB6Utils.GetTagPropertyText("AutoSize", propertyValueStr, "0")

                ' Text
                propName = propertyPrefix + "Text"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                ' Empty text sets neither the label's Text nor a Tag entry.
                If propertyValueStr.Length > 0 Then
                    statusBarPanel.Properties.Add("Text", propertyValueStr)
                    TagText += VB6Utils.GetTagPropertyText("Text", propertyValueStr, String.Empty)
                End If

                ' MinWidth
                ' -------------------------------------
                ' the ToolStripStatusLabel doesn't track
                ' the MinWidth like the StatusBar control
                ' does. instead, we store the MinWidth
                ' in the Tag.
                '
                ' note: VB6 MinWidth is in twips, but 
                ' the .NET Min width is in pixels
                '-------------------------------------
                Dim minWidth As Integer = 0
                propName = propertyPrefix + "MinWidth"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    ' A non-numeric MinWidth is skipped. Example: 1440 gives 1440 / 1.764 ≈ 816.3,
                    ' which rounds to 816, and only this converted value goes into the Tag.
                    If Integer.TryParse(propertyValueStr, minWidth) Then
                        propertyValueStr = CType((CType(propertyValueStr, Integer) / 1.764), Integer).ToString
                        TagText += VB6Utils.GetTagPropertyText("MinWidth", propertyValueStr, String.Empty)
                    End If
                End If

                ' Picture (Image)
                propName = propertyPrefix + "Picture"
                If comp.Properties.ContainsKey(propName) Then
                    ' The binary picture value must be replaced before it is read, because the
                    ' label's Image takes whatever the property holds afterwards.
                    ResourceUtils.ReplaceBinaryProperty(comp, propName, info.FileBytes, VB6BinaryFormat.Icon, Nothing)
                    statusBarPanel.Properties.Add("Image", comp.Properties.Item(propName))
                End If

                ' Enabled
                propName = propertyPrefix + "Enabled"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    '--------------------------------------
                    ' only apply Enabled of the Panel if
                    ' the panel Style is sbrNormal
                    '--------------------------------------
                    If panelStyle = 0 Then statusBarPanel.Properties.Add("Enabled", CType(propertyValueStr, Boolean))
                End If

                ' Visible
                propName = propertyPrefix + "Visible"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    '  apply Visible of the Panel 
                    statusBarPanel.Properties.Add("Visible", CType(propertyValueStr, Boolean))
                End If

                ' AutoSize
                propName = propertyPrefix + "AutoSize"
                ' AutoSize is read a second time, now to set the label property; values outside
                ' 0–2 are left off the label, while the Tag entry above still records them.
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "0")
                If Functions.IsAnyOfChar(propertyValueStr, {"0"c, "1"c, "2"c}) Then
                    statusBarPanel.Properties.Add("AutoSize", CType(propertyValueStr, Integer))
                End If

                ' Alignment
                propName = propertyPrefix + "Alignment"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "0")
                If Functions.IsAnyOfChar(propertyValueStr, {"0"c, "1"c, "2"c}) Then
                    ' Alignment defaults to 0 and passes through as a plain integer only when it
                    ' is 0, 1 or 2.
                    statusBarPanel.Properties.Add("Alignment", CType(propertyValueStr, Integer))
                End If

                ' Bevel
                propName = propertyPrefix + "Bevel"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "1")
                If Functions.IsAnyOfChar(propertyValueStr, {"0"c, "1"c, "2"c}) Then
                    ' Bevel defaults to 1, so a panel without the key still gets Bevel 1.
                    statusBarPanel.Properties.Add("Bevel", CType(propertyValueStr, Integer))
                End If

                ' ToolTipText
                propName = propertyPrefix + "Object.ToolTipText"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    statusBarPanel.Properties.Add("ToolTipText", propertyValueStr)
                End If

                ' Tag
                ' ------------------------------------
                ' the Tag holds a delimited list of
                ' property-value pairs, including the
                ' panel's own Tag text
                '------------------------------------
                propName = propertyPrefix + "Object.Tag"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                TagText += VB6Utils.GetTagPropertyText("Tag", propertyValueStr, String.Empty)
                ' The Tag is written only when at least one entry was collected.
                If TagText.Length > 0 Then statusBarPanel.SetProperty("Tag", TagText)

                ' Width
                ' --------------------------------------
                ' Panel Width property maps to ToolStripStatusLabel.Width
                ' the VB6 control default width = 2592 twips
                ' --------------------------------------
                propName = propertyPrefix + "Object.Width"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "2592")
                If propertyValueStr.Length > 0 AndAlso IsNumeric(propertyValueStr) Then
                    Dim pw As Integer = CType(propertyValueStr, Integer)
                    ' Height comes from the strip, which received the control's Height in the move
                    ' loop; if Height was absent, 375 is used.
                    Dim TotalHeight As Integer = statusBarControl.GetPropertyValue(Of Integer)("Height", 375)
                    ' CType rounds to the nearest integer. Example: the default width 2592 /
                    ' 26.4583 ≈ 97.96 gives 98, and a height of 375 / 26.4583 ≈ 14.17 gives 14.
                    statusBarPanel.Properties.Add("Width", CType(pw / 26.4583, Integer))
                    statusBarPanel.Properties.Add("Height", CType(TotalHeight / 26.4583, Integer))
                End If

            Next

            ' The VB6 status bar itself is not in the array; only the strip and its panels are.
            Return list.ToArray

        End Function


    End Class
End Namespace
