' Converts a VB6 toolbar into a WinForms ToolStrip companion with one ToolStrip item per button,
' plus a menu item for each button menu under a drop-down button. ParseProperties first moves the
' shared properties to the strip and derives AllowItemReorder, Dock, ImageList and button size. It
' then walks the keys prefixed Buttons.Button<n>., where each button's Style picks the item type
' and decides which later properties apply. Caption, image index, Tag entries, width and text
' layout follow for each button. GeneratePropertyCode emits code linking the wrapper to its strip
' and adding the buttons by the <name>_Button<n> pattern.
Option Strict Off
Option Explicit On

Imports System.ComponentModel.Design
Imports VBMigration.Functions
Imports VBLibrary
Imports VBLibrary.Framework
Imports VBLibrary.VB6PropertySupport

Namespace Support
    <VB6ControlSupport(GetType(VB6Toolbar))> _
    Public Class VB6Toolbar_Support
        Inherits VB6ControlSupportBase

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Produces Size and ToolStrip lines, then one AddRange of all buttons. For two buttons on
        ''' Toolbar1 that is Toolbar1_Control.Items.AddRange(New
        ''' System.Windows.Forms.ToolStripItem() {Toolbar1_Button1, Toolbar1_Button2}). Button menu
        ''' items are not listed here.
        ''' </summary>
        Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String

            Dim propertyCode As String
            Dim comp As VBComponent = info.Component

            ' get the vb6 control name
            Dim vControlName As String = info.CompRef
            Dim netControlName As String = vControlName & "_Control"

            ' get the property code
            propertyCode = "§t§t§0.Size = New System.Drawing.Size(2, 2)§n"
            propertyCode = FormatCode(propertyCode, vControlName) + FormatString("§t§t§0.ToolStrip = §1§n", vControlName, netControlName)

            Dim numButtons As Integer = comp.GetPropertyValue(Of Integer)("Buttons.NumButtons", 0)
            ' With a zero or negative count, only the Size and ToolStrip lines are returned.
            If numButtons <= 0 Then Return propertyCode

            propertyCode += FormatString("§t§t§0.Items.AddRange(New System.Windows.Forms.ToolStripItem() {", netControlName)
            For iButton As Integer = 1 To numButtons

                If iButton > 1 Then propertyCode += ", "
                propertyCode += FormatString("§0_Button§1", vControlName, iButton)

            Next iButton
            propertyCode += FormatString("})§n")

            Return propertyCode
        End Function

        ''' <summary>
        ''' Returns the strip first, then each button directly followed by its own menu items, in
        ''' button order.
        ''' </summary>
        Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()

            Dim comp As VBComponent = info.Component

            ' populate a list of Components to add to the ControlInfoCollection
            Dim list As New List(Of VBComponent)

            ' create the .NET ToolStrip control that holds the buttons
            Dim toolbarControl As New VBComponent(comp.NetName & "_Control", GetType(System.Windows.Forms.ToolStrip), comp.Container)
            toolbarControl.TypeName = "MSComctlLib.Toolbar"
            list.Add(toolbarControl)

            comp.CompanionComponent = toolbarControl

            ' Runs after the companion link is set and before any property is moved.
            comp.MoveChildComponentsToContainer()

            ' VB6-only properties are not moved to the .NET control, including:
            ' Appearance

            Dim propertyValue As Object = New Object()
            Dim propertyList As String()
            propertyList = New String() {"Left", "Top", "Width", "Height", "Font.Name", _
                                         "Font.Size", "Font.Charset", "Font.Weight", _
                                         "Font.Underline", "Font.Italic", "Font.Strikethrough", _
                                         "BackColor", "CausesValidation", "Enabled", "ForeColor", _
                                         "TabIndex", "TabStop", "Tag", "Visible", _
                                         "ToolTipText", "ToolTips", "Wrappable"}

            ' Moves each present property, renaming Wrappable to CanOverflow and ToolTips to
            ' ShowItemToolTips; absent ones are skipped.
            For Each propName As String In propertyList
                If comp.Properties.ContainsKey(propName) Then

                    Dim newName As String = propName
                    If propName = "Wrappable" Then newName = "CanOverflow"
                    If propName = "ToolTips" Then newName = "ShowItemToolTips"

                    ' add property and remove from comp
                    toolbarControl.Properties.Add(newName, comp.GetPropertyValue(Of Object)(propName, propertyValue))
                    ' Left and Top are copied but kept on comp; the rest are removed once copied.
                    If Functions.IsAnyOf(propName, {"Left", "Top"}) = False Then comp.RemoveProperty(propName)

                End If
            Next

            ' ================================================
            ' new .NET properties based on existing properties
            ' ================================================

            ' AllowCustomize
            Dim propertyValueStr As String = comp.GetPropertyValue(Of String)("AllowCustomize", "-1")
            ' The -1 default converts to True and a stored 0 to False, so reordering is on unless
            ' AllowCustomize is 0.
            toolbarControl.Properties.Add("AllowItemReorder", CType(propertyValueStr, Boolean))

            ' ButtonWidth, ButtonHeight in twips - need to be converted to pixels 
            Dim buttonWidth As Single = comp.GetPropertyValue(Of Single)("ButtonWidth", 609)
            ' The locals keep the twip values, with defaults 609 and 953. Only the copies written
            ' back to comp are divided, and the per-button sizes below use the locals.
            Dim buttonHeight As Single = comp.GetPropertyValue(Of Single)("ButtonHeight", 953)

            ' convert twips to pixels
            comp.SetProperty("ButtonWidth", buttonWidth / 1.765F)
            ' Example: 609 / 1.765 ≈ 345.0 is stored as ButtonWidth on comp.
            comp.SetProperty("ButtonHeight", buttonHeight / 1.765F)

            ' Read once and applied to every button's TextImageRelation and TextAlign; when absent
            ' it means bottom.
            Dim TextAlignment As MSComctlLib.ToolbarTextAlignConstants = _
                comp.GetPropertyValue(Of MSComctlLib.ToolbarTextAlignConstants)("TextAlignment", MSComctlLib.ToolbarTextAlignConstants.tbrTextAlignBottom)

            ' get a reference to the vbImageList component
            propertyValueStr = comp.GetPropertyValue(Of String)("ImageList", String.Empty)
            If propertyValueStr.Length > 0 Then
                ' Stores the text <control net name>.ImageList as the value, an expression naming
                ' the image list's ImageList member rather than a component.
                toolbarControl.Properties.Add("ImageList", VBComponent.GetNetControlName(propertyValueStr) & ".ImageList")
            End If

            ' get a reference to the vbImageList component
            Dim imageList As VBComponent = info.RootComponent.GetChildComponent(propertyValueStr, False)

            ' Align -> Dock
            propertyValueStr = comp.GetPropertyValue(Of String)("Align", "0")
            ' Align defaults to 0, so a toolbar without it still gets Dock None; a value of 1
            ' gives Top.
            If Functions.IsAnyOfChar(propertyValueStr, {"0"c, "1"c, "2"c, "3"c, "4"c}) = True Then
                Dim items As DockStyle() = {DockStyle.None, DockStyle.Top, DockStyle.Bottom, DockStyle.Left, DockStyle.Right}
                toolbarControl.Properties.Add("Dock", items(CType(propertyValueStr, Integer)))
            End If

            ' MoveProperties at the Button level
            Dim numButtons As Integer = comp.GetPropertyValue(Of Integer)("Buttons.NumButtons", 0)
            ' Buttons are numbered from 1 to match the Buttons.Button<n> keys.
            For iButton As Integer = 1 To numButtons

                Dim buttonType As Type
                Dim tagValue As String = String.Empty

                ' get the property prefix
                Dim propertyPrefix As String = FormatString("Buttons.Button§0.", iButton)

                ' ButtonStyleConstants - this must be done first
                Dim propName As String = propertyPrefix + "Style"
                ' The style decides the item type below and later gates Caption, width and the
                ' type-specific blocks, which is why it is read before anything else.
                Dim ButtonStyle As MSComctlLib.ButtonStyleConstants = _
                    comp.GetPropertyValue(Of MSComctlLib.ButtonStyleConstants)(propName, MSComctlLib.ButtonStyleConstants.tbrDefault)

                Select ButtonStyle
                    Case MSComctlLib.ButtonStyleConstants.tbrSeparator
                        buttonType = GetType(System.Windows.Forms.ToolStripSeparator)
                    Case MSComctlLib.ButtonStyleConstants.tbrPlaceholder
                        buttonType = GetType(System.Windows.Forms.ToolStripLabel)
                    Case MSComctlLib.ButtonStyleConstants.tbrDropdown
                        buttonType = GetType(System.Windows.Forms.ToolStripDropDownButton)
                    ' Every other style, including tbrDefault, becomes a plain ToolStripButton.
                    Case Else
                        buttonType = GetType(System.Windows.Forms.ToolStripButton)
                End Select

                Dim buttonName As String = FormatString("§0_Button§1", comp.NetName, iButton)
                ' Buttons are parented to comp.Parent and named <NetName>_Button<n>, which are the
                ' names GeneratePropertyCode lists.
                Dim button As New VBComponent(buttonName, buttonType, comp.Parent)
                button.TypeName = "MSComctlLib.Button"
                button.NetWrapperType = GetType(VBLibrary.VB6Button)
                list.Add(button)

                ' Key
                propName = propertyPrefix + "Key"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("Key", propertyValueStr, String.Empty)

                ' ImageKey
                propName = propertyPrefix + "ImageKey"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("ImageKey", propertyValueStr, String.Empty)

                ' Style
                propName = propertyPrefix + "Style"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "0")
                ' The Style is read again as text for the Tag, with 0 as its default, separately
                ' from the enum read above.
                tagValue += VB6Utils.GetTagPropertyText("Style", propertyValueStr, "0")

                ' Tag
                propName = propertyPrefix + "Object.Tag"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("Tag", propertyValueStr, String.Empty)

                ' Description - no direct equivelant tag - must add to the Tag so we can retain it
                propName = propertyPrefix + "Description"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("Description", propertyValueStr, String.Empty)

                ' set the Buttons.Button#.Tag value in the toolbarButton Tag
                ' create the Tag property text using the 
                ' other property values
                If tagValue.Length > 0 Then button.Properties.Add("Tag", tagValue)

                '  ImageIndex
                propName = propertyPrefix + "ImageIndex"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)

                ' derive the property value from the ImageKey
                ' if there is no explicit ImageIndex value
                If propertyValueStr.Length = 0 Then
                    ' Falls back to the ImageKey through the image list found earlier; an empty or
                    ' non-numeric result sets no ImageIndex.
                    propertyValueStr = VBComponent.GetImageIndex(imageList, comp.GetPropertyValue(Of String)(propertyPrefix + "ImageKey", String.Empty))
                End If

                If propertyValueStr.Length > 0 AndAlso IsNumeric(propertyValueStr) Then
                    ' Shifted down by one, so a stored 1 becomes ImageIndex 0.
                    button.Properties.Add("ImageIndex", (CType(propertyValueStr, Integer) - 1))
                End If

                ' Caption
                propName = propertyPrefix + "Caption"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                ' Placeholders and separators never get Text, even when a caption is stored.
                If propertyValueStr.Length > 0 AndAlso _
                     ButtonStyle <> MSComctlLib.ButtonStyleConstants.tbrPlaceholder AndAlso _
                     ButtonStyle <> MSComctlLib.ButtonStyleConstants.tbrSeparator Then
                    button.Properties.Add("Text", propertyValueStr)
                End If

                ' Tooltip
                propName = propertyPrefix + "Object.ToolTipText"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    button.Properties.Add("ToolTipText", propertyValueStr)
                End If

                ' Enabled
                propName = propertyPrefix + "Enabled"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                ' Only an explicit 0 is carried over, as the string 0; an absent value or any
                ' other value leaves Enabled at its default.
                If propertyValueStr = "0" Then
                    button.Properties.Add("Enabled", "0")
                End If

                ' Visible
                propName = propertyPrefix + "Visible"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr = "0" Then
                    button.Properties.Add("Visible", "0")
                End If

                '  AutoSize = False
                button.Properties.Add("AutoSize", False)

                ' width/height
                '-------------------------------------
                ' Button Width property maps to ToolStripButton.Width
                ' the default width is the toolbar's ButtonWidth;
                ' separators are 180 twips wide
                '--------------------------------------
                propName = propertyPrefix + "Object.Width"
                ' An explicit Object.Width wins; otherwise the toolbar's ButtonWidth in twips is
                ' the default.
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, buttonWidth.ToString())
                Select Case ButtonStyle
                    Case MSComctlLib.ButtonStyleConstants.tbrSeparator
                        ' Separators ignore any stored width and use 180.
                        propertyValueStr = "180"
                    ' Drop-downs add 26.4583 × 9 ≈ 238.1 to the width, so 609 becomes 847.1247,
                    ' which converts to 847.
                    Case MSComctlLib.ButtonStyleConstants.tbrDropdown
                        ' add width of the drop-down triangle button
                        propertyValueStr = (CType(propertyValueStr, Integer) + 26.4583 * 9).ToString()
                End Select
                ' Examples: 609 / 26.4583 ≈ 23.0 gives 23, a separator's 180 gives 7, and a
                ' drop-down's 847 gives 32. The Height that follows uses the toolbar's
                ' ButtonHeight for every button, so 953 gives 36.
                button.Properties.Add("Width", CType(CType(propertyValueStr, Integer) / 26.4583, Integer))

                ' Height
                button.Properties.Add("Height", CType(buttonHeight / 26.4583, Integer))

                ' TextImageRelation (ButtonDisplayMode)
                propertyValueStr = If(TextAlignment = MSComctlLib.ToolbarTextAlignConstants.tbrTextAlignBottom, "1", "4")
                ' Bottom text alignment gives relation 1 and TextAlign 512; any other alignment
                ' gives 4 and 64, both stored as integers.
                button.Properties.Add("TextImageRelation", CType(propertyValueStr, Integer))

                ' TextAlign
                propertyValueStr = If(TextAlignment = MSComctlLib.ToolbarTextAlignConstants.tbrTextAlignBottom, "512", "64")
                button.Properties.Add("TextAlign", CType(propertyValueStr, Integer))

                ' ImageScaling
                button.Properties.Add("ImageScaling", 0)

                ' ToolStripButton-specific properties ==============================
                If buttonType Is GetType(System.Windows.Forms.ToolStripButton) Then

                    propName = propertyPrefix + "MixedState"
                    ' MixedState True sets CheckState to 2; only plain ToolStripButton items reach
                    ' this block.
                    If comp.GetPropertyValue(Of Boolean)(propName, False) = True Then
                        button.Properties.Add("CheckState", "2")
                    End If

                    propName = propertyPrefix + "Value"
                    ' Only a Value of exactly 1 marks the button as checked.
                    If comp.GetPropertyValue(Of String)(propName, "0") = "1" Then
                        button.Properties.Add("Checked", True)
                    End If

                End If

                ' ToolStripDropDownButton-specific properties ==============================
                If buttonType Is GetType(System.Windows.Forms.ToolStripDropDownButton) Then

                    ' Add a MenuItem for each ButtonMenu
                    Dim numButtonMenus As Integer = comp.GetPropertyValue(Of Integer)(propertyPrefix + "ButtonMenus.NumButtonMenus", 0)
                    ' The menu count is stored on the button and also drives the loop below.
                    button.Properties.Add("NumButtonMenus", numButtonMenus)

                    For iMenu As Integer = 1 To numButtonMenus

                        ' add each ButtonMenus.ButtonMenu# item
                        ' --------------------------------
                        ' MSComctlLib.ButtonMenu
                        '---------------------------------
                        Dim buttonMenuName As String = FormatString("§0_MenuItem§1", buttonName, iMenu)
                        ' Menu items are named after their button, as in
                        ' Toolbar1_Button3_MenuItem2, and share comp.Parent.
                        Dim buttonMenu As New VBComponent(buttonMenuName, GetType(System.Windows.Forms.ToolStripMenuItem), comp.Parent)
                        buttonMenu.TypeName = "MSComctlLib.ButtonMenu"
                        list.Add(buttonMenu)

                        Dim menuPropertyPrefix As String = propertyPrefix + FormatString("ButtonMenus.ButtonMenu§0.", iMenu)
                        ' Reset so the button's Tag entries, already added above, do not carry
                        ' into the menu item's Tag.
                        tagValue = String.Empty

                        ' Text - must use to name the MenuItem control
                        propName = menuPropertyPrefix + "Text"
                        propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                        ' Text is always added, even when it is empty.
                        buttonMenu.Properties.Add("Text", propertyValueStr)

                        ' Key
                        propName = menuPropertyPrefix + "Key"
                        propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                        tagValue += VB6Utils.GetTagPropertyText("Key", propertyValueStr, String.Empty)

                        ' Tag
                        propName = menuPropertyPrefix + "Object.Tag"
                        propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                        tagValue += VB6Utils.GetTagPropertyText("Tag", propertyValueStr, String.Empty)

                        ' set the Tag property if it is not 'nothing
                        If tagValue.Length > 0 Then buttonMenu.Properties.Add("Tag", tagValue)

                        ' Enabled
                        propName = menuPropertyPrefix + "Enabled"
                        propertyValueStr = comp.GetPropertyValue(Of String)(propName, "1")
                        If propertyValueStr = "0" Then
                            ' Menu Enabled defaults to 1; only 0 turns it off.
                            buttonMenu.Properties.Add("Enabled", False)
                        End If

                        ' Visible
                        propName = menuPropertyPrefix + "Object.Visible"
                        propertyValueStr = comp.GetPropertyValue(Of String)(propName, "1")
                        If propertyValueStr = "0" Then
                            ' A hidden menu item is expressed as Available False rather than
                            ' Visible.
                            buttonMenu.Properties.Add("Available", False)
                        End If
                    Next

                End If

            Next

            Return list.ToArray
        End Function

    End Class
End Namespace
