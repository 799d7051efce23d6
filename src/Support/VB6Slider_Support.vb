' For a vertical slider with both Width and Height stored, converts them to pixels in a Size line
' and drops the original properties. Other sliders produce no code.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6Slider))>
Public Class VB6Slider_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim slComp As VBComponent = info.Component
        Dim compRef As String = info.CompRef
        Dim outputCode As String = String.Empty

        ' Because VB.NET forces a vertical TrackBar to be the same width as the horizontal one,
        '   manually set it to the computed "size"
        If (slComp.GetPropertyValue("Orientation", "0") = "1") AndAlso
          slComp.Properties.ContainsKey("Width") AndAlso slComp.Properties.ContainsKey("Height") Then

            Dim twipsPerPixelX As Double = GetTwipsPerPixelsX()
            Dim twipsPerPixelY As Double = GetTwipsPerPixelsY()

            ' Each dimension is divided by its twips-per-pixel value and rounded on assignment to
            ' Integer. At 15 per pixel, a Width of 450 and a Height of 2400 give Size(30, 160).
            Dim width As Integer = slComp.GetPropertyValue("Width", 0.0F) / twipsPerPixelX
            Dim height As Integer = slComp.GetPropertyValue("Height", 0.0F) / twipsPerPixelY
            outputCode &= "§t§t§0.Size = New System.Drawing.Size(§1, §2)§n".FormatCode(compRef, width, height)
            ' Width and Height are removed from Properties only after their values have been read
            ' for the Size line.
            slComp.Properties.Remove("Width")
            slComp.Properties.Remove("Height")
        End If

        Return outputCode
    End Function

End Class
End Namespace
