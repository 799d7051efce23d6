' Handles VB6 list boxes, combo boxes and checked list boxes. ParseProperties may retype a list
' box as its CheckedList variant. It also replaces the List and ItemData properties with item
' arrays decoded from the file bytes. GeneratePropertyCode uses those arrays to build one
' ItemDataValues assignment with items and data interleaved.
Imports System.Collections.Generic
Imports VBLibrary
Imports VBLibrary.VBRUN

Namespace Support
<VB6ControlSupport(GetType(VB6ComboBox))>
<VB6ControlSupport(GetType(VB6CheckedListBox))>
<VB6ControlSupport(GetType(VB6ListBox))>
Public Class VB6ListBox_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function GeneratePropertyCode(info As ControlSupportInfo) As String
        Dim comp = info.Component
        Dim items = comp.GetPropertyValue(Of String())("List", Nothing)
        Dim itemData = comp.GetPropertyValue(Of String())("ItemData", Nothing)

        ' No code is produced when either array is missing or List is empty.
        If items Is Nothing OrElse itemData Is Nothing OrElse items.Length <= 0 Then Return String.Empty
        Dim newItemData = New List(Of String)

        ' Output alternates item text and data value. Example: List {"A","B"} with ItemData {"5"}
        ' gives A, 5, B, 0, so a missing value becomes "0". When ItemData is longer than List,
        ' every value becomes "0".
        For i = 0 To items.Length - 1
            newItemData.Add(items(i))
            Dim itemDataValue = "0"
            If itemData.Length <= items.Length AndAlso i < itemData.Length Then
                itemDataValue = itemData(i).ToString
            End If
            newItemData.Add(itemDataValue)
        Next

        Dim itemDataCode = TranslateHelpers.EmbedInQuotes(Functions.ArrayToCodeString(newItemData.ToArray), False)
        Return OutputCode.FormatString("§t§t§0.ItemDataValues = §1§n", info.CompRef, itemDataCode)
    End Function

    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component

        ' Only the exact VB6ListBox type name is a candidate for conversion. The checked type name
        ' is formed by replacing "List" with "CheckedList" in the name. For a control array, the
        ' first element decides by its Style or by an already converted type name.
        Dim isListBox = Functions.IsAnyOf(comp.NetTypeName, GetType(VB6ListBox).FullName)
        Dim convertToCheckedList = isListBox AndAlso comp.GetPropertyValue("Style", 0) = ListBoxConstants.vbListBoxCheckbox
        Dim checkedListTypeName = comp.NetTypeName.Replace("List", "CheckedList")
        If isListBox Then
            Dim firstElemComp = info.FindFirstArrayComponent
            If firstElemComp IsNot Nothing Then
                convertToCheckedList = firstElemComp.GetPropertyValue("Style", 0) = ListBoxConstants.vbListBoxCheckbox OrElse
                                String.IsNullOrEmpty(firstElemComp.NetTypeName) = False AndAlso
                                firstElemComp.NetTypeName = checkedListTypeName
            End If
        End If

        If convertToCheckedList Then comp.NetTypeName = checkedListTypeName

        ' MSWLess.WLList and MSWLess.WLCombo have their List decoded in ToolboxBar format, and
        ' their ItemData is not replaced. All other types decode both properties as
        ' ListControlItems.
        If Functions.IsAnyOf(comp.TypeName, "MSWLess.WLList", "MSWLess.WLCombo") = False Then
            ResourceUtils.ReplaceBinaryProperty(comp, "List", info.FileBytes, VB6BinaryFormat.ListControlItems, Nothing)
            ResourceUtils.ReplaceBinaryProperty(comp, "ItemData", info.FileBytes, VB6BinaryFormat.ListControlItems, Nothing)
        Else
            ResourceUtils.ReplaceBinaryProperty(comp, "List", info.FileBytes, VB6BinaryFormat.ToolboxBar, Nothing)
        End If
        Return Nothing
    End Function

End Class
End Namespace
