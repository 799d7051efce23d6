' Converts a ListView control description into a pair of components plus one ColumnHeader
' component per column. ParseProperties runs on the parsed properties: it creates a companion
' component with a "_Control" suffix that receives most visual properties, translates enumerated
' values into .NET enum values, and builds "_Column" components from the ColumnHeader(n) entries.
' GeneratePropertyCode emits lines that shrink the original component, attach the companion as its
' ListView, and add the column components to the companion's Columns collection. Both methods use
' the NumItems count and the "§0_Column§1" naming pattern.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support

<VB6ControlSupport(GetType(VB6ListView))>
Public Class VB6ListView_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim comp As VBComponent = info.Component
        Dim compRef As String = info.CompRef
        ' The companion reference is built with the same "_Control" suffix that ParseProperties
        ' appends to the component's NetName.
        Dim controlCompRef As String = compRef & "_Control"

        ' The original component is reduced to a 2 by 2 size and pointed at the companion, which
        ' carries the layout values copied over in ParseProperties.
        Dim outputCode As String =
            "§t§t§0.Size = New System.Drawing.Size(2, 2)§n".FormatCode(compRef) &
            "§t§t§0.ListView = §1§n".FormatString(compRef, controlCompRef)

        ' Add column header data to output code
        Dim numItems As Integer = comp.GetPropertyValue("NumItems", 0)
        ' With NumItems missing, zero or negative, the AddRange line is skipped entirely, so no
        ' empty array literal is emitted.
        If numItems <= 0 Then
            Return outputCode
        End If
        outputCode &= "§t§t§0.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {".FormatString(controlCompRef)
        ' Column names are numbered from 1, so NumItems = 3 gives "...ColumnHeader() {X_Column1,
        ' X_Column2, X_Column3})" with X as the component reference. The comma is written only
        ' before the second and later names.
        For i As Integer = 1 To numItems
            If i > 1 Then outputCode &= ", "
            outputCode &= "§0_Column§1".FormatString(compRef, i)
        Next
        outputCode &= "})§n".FormatString()

        Return outputCode
    End Function

    ''' <summary>
    ''' Returns the companion and the column components as new controls. The original component
    ''' keeps Left, Top and any property not moved below.
    ''' </summary>
    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        ' Replace hex representation of image
        Dim listViewComp As VBComponent = info.Component

        ResourceUtils.ReplaceBinaryProperty(listViewComp, "Picture", info.FileBytes, VB6BinaryFormat.Text, Nothing)

        ' Create ListView peer control
        Dim addControls As New List(Of VBComponent)

        ' The companion is created in the same container as the ListView and linked through
        ' CompanionComponent. ShowItemToolTips is always turned on for it.
        Dim lvComp As New VBComponent(listViewComp.NetName & "_Control", GetType(ListView), listViewComp.Container)
        lvComp.TypeName = "MSComctlLib.ListView"
        listViewComp.CompanionComponent = lvComp
        addControls.Add(lvComp)
        lvComp.Properties.Add("ShowItemToolTips", True)

        ' Replace hex representation of image
        ResourceUtils.ReplaceBinaryProperty(listViewComp, "Picture", info.FileBytes, VB6BinaryFormat.Ole, Nothing)

        ' Move control properties to the Control subobject
        Dim dummyValue As New Object
        Dim commonProperties() As String = New String() {"Left", "Top", "Width", "Height", "Font.Name", "Font.Size",
            "Font.Charset", "Font.Weight", "Font.Underline", "Font.Italic", "Font.Strikethrough", "BackColor",
            "CausesValidation", "Enabled", "ForeColor", "TabIndex", "TabStop", "Tag", "Visible", "ToolTipText",
            "AllowReorder", "FullRowSelect", "GridLines", "HideSelection", "HotTracking", "HoverSelection",
            "LabelWrap", "Picture"}

        ' Each listed property present on the original is copied to the companion and then removed
        ' from the original. AllowReorder is renamed to AllowColumnReorder and Picture to
        ' BackgroundImage. Left and Top are copied but kept on both components.
        For Each propName As String In commonProperties
            If listViewComp.Properties.ContainsKey(propName) Then
                Dim newPropName As String = propName
                Select Case propName
                    Case "AllowReorder" : newPropName = "AllowColumnReorder"
                    Case "Picture" : newPropName = "BackgroundImage"
                End Select
                lvComp.Properties.Add(newPropName, listViewComp.GetPropertyValue(propName, dummyValue))
                If Not propName.IsAnyOf("Left", "Top") Then listViewComp.RemoveProperty(propName)
            End If
        Next
        ' Checkboxes is copied but, unlike the list above, left on the original component.
        If listViewComp.Properties.ContainsKey("Checkboxes") Then lvComp.Properties.Add("Checkboxes", listViewComp.GetPropertyValue("Checkboxes", False))

        Dim propText As String
        propText = VBComponent.GetNetControlName(listViewComp.GetPropertyValue("Icons", String.Empty))
        ' Icons names an image list control. Its .NET name plus ".ImageList" becomes
        ' LargeImageList, and an empty name adds nothing.
        If propText.Length > 0 Then lvComp.Properties.Add("LargeImageList", propText & ".ImageList")
        propText = listViewComp.GetPropertyValue("SmallIcons", String.Empty)
        ' SmallIcons falls back to ColHdrIcons. The chosen name is written back to SmallIcons and
        ' also drives SmallImageList, so a ListView with only column header icons still gets a
        ' small image list.
        If propText.Length = 0 Then propText = listViewComp.GetPropertyValue("ColHdrIcons", String.Empty)
        If propText.Length > 0 Then
            listViewComp.SetProperty("SmallIcons", propText)
            lvComp.Properties.Add("SmallImageList", VBComponent.GetNetControlName(propText) & ".ImageList")
        End If

        propText = listViewComp.GetPropertyValue("Arrange", "0")
        ' propText is converted implicitly to an array index, so "1" selects
        ' ListViewAlignment.Left, and any other text adds no Alignment property. BorderStyle, View
        ' and column TextAlign below follow the same pattern.
        If propText.IsAnyOfChar("0", "1", "2") Then
            Dim vals() As ListViewAlignment = {ListViewAlignment.Default, ListViewAlignment.Left, ListViewAlignment.Top}
            lvComp.Properties.Add("Alignment", vals(propText))
        End If

        propText = listViewComp.GetPropertyValue("BorderStyle", String.Empty)
        If propText.IsAnyOfChar("0", "1") Then
            Dim vals() As BorderStyle = {BorderStyle.None, BorderStyle.Fixed3D}
            lvComp.Properties.Add("BorderStyle", vals(propText))
        End If

        ' Only the exact value "-1" hides the header.
        If listViewComp.GetPropertyValue("HideColumnHeaders", String.Empty) = "-1" Then
            lvComp.Properties.Add("HeaderStyle", ColumnHeaderStyle.None)
        End If

        propText = listViewComp.GetPropertyValue("LabelEdit", "0") ' Manual = 1, Automatic = 0
        ' LabelEdit becomes True only when the source value is "0".
        lvComp.Properties.Add("LabelEdit", propText = "0")

        propText = listViewComp.GetPropertyValue("MultiSelect", "0")
        ' Any MultiSelect value other than "0" turns multi-selection on.
        lvComp.Properties.Add("MultiSelect", propText <> "0")

        propText = listViewComp.GetPropertyValue("View", String.Empty)
        If propText.IsAnyOfChar("0", "1", "2", "3") Then
            Dim vals() As View = {View.LargeIcon, View.SmallIcon, View.List, View.Details}
            lvComp.Properties.Add("View", vals(propText))
        End If

        propText = listViewComp.GetPropertyValue("PictureAlignment", "0")
        ' Values 0 to 3 all map to ImageLayout.None without tiling. 4 gives Center, and 5 gives
        ' Tile with BackgroundImageTiled set to True. Values outside 0 to 5 add neither property.
        If propText.IsAnyOfChar("0", "1", "2", "3", "4", "5") Then
            Dim layout As ImageLayout = ImageLayout.None
            Dim tiled As Boolean = False
            Select Case propText
                Case "4"
                    layout = ImageLayout.Center
                Case "5"
                    layout = ImageLayout.Tile
                    tiled = True
            End Select

            lvComp.Properties.Add("BackgroundImageLayout", layout)
            lvComp.Properties.Add("BackgroundImageTiled", tiled)
        End If

        ' A SortOrder of "-1" is rewritten to 1. Other values are left unchanged.
        If listViewComp.GetPropertyValue("SortOrder", String.Empty) = "-1" Then listViewComp.SetProperty("SortOrder", 1)

        Dim listImages As VBComponent = Nothing
        propText = listViewComp.GetPropertyValue("ColHdrIcons", String.Empty)
        ' The column header image list is looked up once by its ColHdrIcons name and reused for
        ' every column's ImageKey lookup below.
        listImages = info.RootComponent.GetChildComponent(propText, False)

        ' Each column is created under the ListView's Parent and wrapped as VB6ColumnHeader.
        For index As Integer = 1 To listViewComp.GetPropertyValue("NumItems", 0)
            Dim colComp As New VBComponent(
                "§0_Column§1".FormatString(listViewComp.NetName, index),
                GetType(ColumnHeader), listViewComp.Parent)
            colComp.TypeName = "MSComctlLib.ColumnHeader"
            colComp.NetWrapperType = GetType(VB6ColumnHeader)
            addControls.Add(colComp)

            Dim textPrefix As String = "ColumnHeader(§0).".FormatString(index)
            Dim tagText As String = String.Empty

            propText = listViewComp.GetPropertyValue(textPrefix & "Key", String.Empty)
            ' Key, ImageKey and Object.Tag are each turned into text by GetTagPropertyText and
            ' concatenated. Tag is set only when the combined text is non-empty.
            tagText &= GetTagPropertyText("Key", propText, String.Empty)

            propText = listViewComp.GetPropertyValue(textPrefix & "ImageKey", String.Empty)
            tagText &= GetTagPropertyText("ImageKey", propText, String.Empty)

            propText = listViewComp.GetPropertyValue(textPrefix & "Text", String.Empty)
            If propText.Length > 0 Then colComp.Properties.Add("Text", propText)

            propText = listViewComp.GetPropertyValue(textPrefix & "Object.Tag", String.Empty)
            tagText &= GetTagPropertyText("Tag", propText, String.Empty)

            If tagText.Length > 0 Then
                colComp.SetProperty("Tag", tagText)
            End If

            propText = listViewComp.GetPropertyValue(textPrefix & "Alignment", String.Empty)
            If propText.IsAnyOfChar("0", "1", "2") Then
                Dim vals() As HorizontalAlignment = {HorizontalAlignment.Left, HorizontalAlignment.Right, HorizontalAlignment.Center}
                colComp.Properties.Add("TextAlign", vals(propText))
            End If

            ' Handle object-based references to icons
            propText = listViewComp.GetPropertyValue(textPrefix & "ImageIndex", String.Empty)
            ' Without an explicit ImageIndex, the index is resolved from the column's ImageKey
            ' through the header image list. A numeric result is decreased by one, so "3" is
            ' stored as 2.
            If propText.Length = 0 Then propText = VBComponent.GetImageIndex(listImages, listViewComp.GetPropertyValue(textPrefix & "ImageKey", String.Empty))
            If propText.Length > 0 AndAlso IsNumeric(propText) Then colComp.SetProperty("ImageIndex", CInt(propText) - 1)

            propText = listViewComp.GetPropertyValue(textPrefix & "Object.Width", "1440")
            ' Width defaults to 1440 when absent. The value is divided by 26.4583 and rounded, so
            ' 1440 becomes 54 and 2880 becomes 109.
            If propText.Length > 0 AndAlso IsNumeric(propText) Then colComp.Properties.Add("Width", CInt(CInt(propText) / 26.4583))
        Next

        ' Return the list of controls to add
        Return addControls.ToArray
    End Function

End Class
End Namespace
