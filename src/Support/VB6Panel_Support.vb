' Emits initialization lines for a status bar panel: AutoSize, Size, tooltip, border style and
' sides, and image and text alignment. Each line is built from the component's stored values, with
' defaults when a value is absent. The six source properties it consumes are then added to
' ExcludedProperties.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6Panel))>
Public Class VB6Panel_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------
    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim panelComp As VBComponent = info.Component
        Dim compRef As String = info.CompRef
        Dim output As String = String.Empty

        ' AutoSize is True only for AutoSize 2 combined with Style 0. Any other combination writes
        ' False explicitly.
        If panelComp.GetPropertyValue("AutoSize", 0) = 2 AndAlso panelComp.GetPropertyValue("Style", 0) = 0 Then
            output &= "§t§t§0.AutoSize = True§n".FormatString(compRef)
        Else
            output &= "§t§t§0.AutoSize = False§n".FormatString(compRef)
        End If

        Dim width As Integer = panelComp.GetPropertyValue("Width", 0)
        Dim height As Integer = panelComp.GetPropertyValue("Height", 0)
        ' Width and Height are emitted as stored, with 0 for a missing value.
        output &= "§t§t§0.Size = New System.Drawing.Size(§1, §2)§n".FormatString(compRef, width, height)

        Dim toolTipText As String = panelComp.GetPropertyValue("ToolTipText", String.Empty)
        ' EmbedInQuotes turns the tooltip into a quoted literal. An empty tooltip writes no line.
        If toolTipText.Length > 0 Then output &= "§t§t§0.ToolTipText = §1§n".FormatString(compRef, toolTipText.EmbedInQuotes(False))

        output &= "§t§t§0.DoubleClickEnabled = True§n".FormatString(compRef)

        ' Map BorderStyle
        Dim borderStyle As Integer = panelComp.GetPropertyValue("Bevel", 1)  ' Converted Border3DStyle values
        ' Bevel defaults to 1 when absent, and Choose picks one of the three Border3DStyle names
        ' from it. Any nonzero Bevel is converted to True below and also writes BorderSides with
        ' all four sides.
        Dim borderText As String = borderStyle.Choose("Flat", "SunkenOuter", "RaisedOuter")
        output &= "§t§t§0.BorderStyle = System.Windows.Forms.Border3DStyle.§1§n".FormatString(compRef, borderText)

        ' Assume that we have a bevel of some kind for the BorderSides property
        If borderStyle Then output &= "§t§t§0.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)§n".FormatString(compRef)

        ' Handle alignments
        Dim alignValue As Integer = panelComp.GetPropertyValue("Alignment", 0)
        Dim contentAlign As String = "MiddleLeft"
        Dim imageAlign As String = "MiddleLeft"
        ' Alignment 0, or any unlisted value, keeps both alignments at MiddleLeft. 1 centres only
        ' the text. 2 right-aligns both text and image and places the text before the image.
        Select Case alignValue
            Case 1 : contentAlign = "MiddleCenter"
            Case 2 : contentAlign = "MiddleRight" : imageAlign = "MiddleRight"
                output &= "§t§t§0.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage§n".FormatString(compRef)
        End Select
        output &= "§t§t§0.ImageAlign = System.Drawing.ContentAlignment.§1§n".FormatString(compRef, imageAlign)
        output &= "§t§t§0.TextAlign = System.Drawing.ContentAlignment.§1§n".FormatString(compRef, contentAlign)

        ' Exclude properties unsupported by the .Net control
        panelComp.ExcludedProperties.AddRange(New String() {"Width", "Height", "ToolTipText", "Bevel", "AutoSize", "Alignment"})

        Return output
    End Function

End Class
End Namespace
