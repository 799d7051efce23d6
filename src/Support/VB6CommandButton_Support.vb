' Prepares a VB6 command button's Picture and renames Caption to Text. It may first make the mask
' color transparent, then resize the image to a square. Each change is written back to the
' component, and no code text is returned.
Option Strict On

Imports VBLibrary

Namespace Support

<VB6ControlSupport(GetType(VB6CommandButton))> _
Public Class VB6CommandButton_Support
    Inherits VB6ControlSupportBase

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim vbComp As VBComponent = info.Component

        Dim imageSize As Integer = DebugHelpers.ButtonImageSize()

        Dim imageData As Byte() = vbComp.GetPropertyValue(Of Byte())("Picture", Nothing)

        ' Make the MaskColor transparent in the Picture. 
        Dim useMask As Boolean = vbComp.GetPropertyValue(Of Boolean)("UseMaskColor", False)
        If useMask Then
            Dim maskColorStr As String = vbComp.GetPropertyValue(Of String)("MaskColor", "&H80000000&")
            ' The trailing "&" is cut so that Val reads a hex literal. The default "&H80000000&"
            ' yields Integer.MinValue, which the next check treats as no mask.
            Dim maskColorValue As Integer = CInt(Val(maskColorStr.Substring(0, maskColorStr.Length - 1)))
            If maskColorValue <> Integer.MinValue Then
                imageData = MakeTransparentBitmapResource(imageData, VBLibrary.VB6Support.FromOleColor6(maskColorValue))
                vbComp.SetProperty("Picture", imageData)
            End If
        End If

        ' The picture is resized only when one exists and the size is positive; a size of 16 gives
        ' 16x16.
        If imageData IsNot Nothing AndAlso imageSize > 0 Then
            imageData = ResizeBitmapResource(imageData, New System.Drawing.Size(imageSize, imageSize))
            vbComp.SetProperty("Picture", imageData)
        End If

        ' Rename the Caption property to Text.
        vbComp.RenameProperty("Caption", "Text")
        Return Nothing
    End Function

End Class
End Namespace
