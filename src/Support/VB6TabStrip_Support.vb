' Converts a VB6 tab strip's Tabs collection into one WinForms TabPage child per tab.
' ParseProperties reads keys prefixed Tabs.Tab<n>. and sets Text, ToolTipText, TextAlign,
' ImageIndex and Width on each page. It packs Key, ImageKey and Tag into the page's Tag. When no
' explicit ImageIndex exists, the index is derived from the ImageKey through the referenced image
' list. GeneratePropertyCode emits ToolTipText assignments for the same pages and relies on the
' <NetName>_TabPage<n> naming that both methods share.
Option Strict Off
Option Explicit On
Imports VBMigration.Functions
Imports VBLibrary
Imports VBLibrary.Framework
Imports VBLibrary.VB6PropertySupport

Namespace Support
    <VB6ControlSupport(GetType(VB6TabStrip))> _
    Public Class VB6TabStrip_Support
        Inherits VB6ControlSupportBase

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Appends one line per tab whose Object.ToolTipText is non-empty. For example, tab 2 of
        ''' TabStrip1 yields an assignment to Me.TabStrip1_TabPage2.ToolTipText with the text
        ''' quoted. With no tabs it returns an empty string.
        ''' </summary>
        Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String

            Dim comp As VBComponent = info.Component

            Dim propertyCode As New Text.StringBuilder

            ' tooltips
            ' --------------------
            ' must do this here since the object
            ' is a property of the TabPageCollection
            '--------------------

            ' add ToolTip code for each tab
            Dim numTabs As Integer = comp.GetPropertyValue(Of Integer)("Tabs.NumTabs", 0)
            ' Tabs are numbered from 1 to match the Tabs.Tab<n> keys.
            For iTab As Integer = 1 To numTabs
                ' add ToolTip property
                Dim propName As String = FormatString("Tabs.Tab§0.", iTab) + "Object.ToolTipText"
                Dim toolTipText As String = comp.GetPropertyValue(Of String)(propName, String.Empty)

                If String.IsNullOrEmpty(toolTipText) = False Then
                    Dim controlRef As String = FormatString("§0_TabPage§1", comp.NetName, iTab)
                    AppendCode(propertyCode, "§t§tMe.§0.ToolTipText = §1§n", controlRef, TranslateHelpers.EmbedInQuotes(toolTipText, False))
                End If
            Next

            Return propertyCode.ToString()
        End Function

        ''' <summary>
        ''' Returns only the tab pages, in tab order. Unlike the status bar and toolbar, no
        ''' companion control is created, and the pages are parented to the VB6 component itself.
        ''' </summary>
        Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()

            Dim comp As VBComponent = info.Component

            ' populate a list of Components to add to the ControlInfoCollection
            Dim list As New List(Of VBComponent)

            Dim propertyValueStr As String = comp.GetPropertyValue(Of String)("ImageList", String.Empty)

            ' get a reference to the vbImageList component
            Dim imageList As VBComponent = info.RootComponent.GetChildComponent(propertyValueStr, False)

            ' MoveProperties at the Tab level
            Dim numTabs As Integer = comp.GetPropertyValue(Of Integer)("Tabs.NumTabs", 0)
            For iTab As Integer = 1 To numTabs

                ' add child components
                ' add each TabPage
                ' --------------------------------
                ' MSComctlLib.Tab
                '---------------------------------
                Dim tabPage As New VBComponent(FormatString("§0_TabPage§1", comp.NetName, iTab), _
                                               GetType(System.Windows.Forms.TabPage), comp)
                tabPage.TypeName = "MSComctlLib.Tab"
                tabPage.NetWrapperType = GetType(VBLibrary.VB6Tab)
                list.Add(tabPage)

                Dim propertyPrefix As String = FormatString("Tabs.Tab§0.", iTab)

                ' Collects the Key, ImageKey and Tag entries and starts empty for each tab.
                Dim tagValue As String = String.Empty


                ' Key
                Dim propName As String = propertyPrefix + "Key"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("Key", propertyValueStr, String.Empty)

                ' ImageKey
                propName = propertyPrefix + "ImageKey"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("ImageKey", propertyValueStr, String.Empty)

                ' Caption
                propName = propertyPrefix + "Caption"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    ' The caption goes through FilterAmpersands before it becomes the page Text;
                    ' an empty caption leaves Text unset.
                    tabPage.Properties.Add("Text", FilterAmpersands(propertyValueStr))
                End If

                ' Tag
                propName = propertyPrefix + "Object.Tag"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                tagValue += VB6Utils.GetTagPropertyText("Tag", propertyValueStr, String.Empty)

                ' Tooltip
                propName = propertyPrefix + "Object.ToolTipText"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                If propertyValueStr.Length > 0 Then
                    tabPage.Properties.Add("ToolTipText", propertyValueStr)
                End If

                ' Alignment
                propName = propertyPrefix + "Alignment"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)
                ' Index order maps 0 to Left, 1 to Right and 2 to Center; a missing Alignment
                ' reads as empty and sets nothing.
                If IsAnyOfChar(propertyValueStr, {"0"c, "1"c, "2"c}) Then
                    Dim items As HorizontalAlignment() = _
                         {HorizontalAlignment.Left, HorizontalAlignment.Right, HorizontalAlignment.Center}
                    tabPage.Properties.Add("TextAlign", items(CType(propertyValueStr, Integer)))
                End If

                ' ImageIndex
                ' ----------------------------------------
                ' get the index of the image from the 
                ' vbImageList.CommonControls collection
                ' ----------------------------------------
                propName = propertyPrefix + "ImageIndex"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, String.Empty)

                ' derive the property value from the ImageKey
                ' if there is no explicit ImageIndex value
                If propertyValueStr.Length = 0 Then
                    ' Runs only when ImageIndex is absent; its result is then treated like an
                    ' explicit index.
                    propertyValueStr = VBComponent.GetImageIndex(imageList, comp.GetPropertyValue(Of String)(propertyPrefix + "ImageKey", String.Empty))
                End If
                If propertyValueStr.Length > 0 AndAlso IsNumeric(propertyValueStr) Then
                    ' Subtracts one, so a stored 3 becomes ImageIndex 2; an empty or non-numeric
                    ' result is dropped.
                    tabPage.Properties.Add("ImageIndex", (CType(propertyValueStr, Integer) - 1))
                End If

                ' Width - derived from the Tabs collection item Object.Width
                ' -----------------------------------------------
                ' the default is 1440 twips = 1 inch
                '------------------------------------------------
                propName = propertyPrefix + "Object.Width"
                propertyValueStr = comp.GetPropertyValue(Of String)(propName, "1440")
                If propertyValueStr.Length > 0 AndAlso IsNumeric(propertyValueStr) Then

                    ' Example: the 1440 default gives 1440 / 26.4583 ≈ 54.4, which rounds to 54.
                    tabPage.Properties.Add("Width", CType(CType(propertyValueStr, Integer) / 26.4583, Integer))
                End If


                ' set the Tabs.Tab#.Tag value in the tabPage Tag
                ' create the Tag property text using the 
                ' Object.Key and Object.Tag values
                If tagValue.Length > 0 Then tabPage.SetProperty("Tag", tagValue)

            Next

            Return list.ToArray

        End Function


    End Class
End Namespace
