' Converts a VB6 ImageList into a .NET ImageList held by a companion component. ParseProperties
' decodes each ListImage picture from the file bytes and creates the "_Control" companion.
' GeneratePropertyCode needs that companion. It loads each picture into an in-memory ImageList,
' emits ImageSize, ImageStream and key code for the companion, and stores keys and tags as Tag
' text. It then serializes the resulting ImageListStreamer as a resource. Pictures that cannot be
' decoded are replaced by copies of other images, so the count matches the VB6 list.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports VBLibrary
Imports VBLibrary.VBRUN

Namespace Support
<VB6ControlSupport(GetType(VB6ImageList))>
Public Class VB6ImageList_Support
    Inherits VB6ControlSupportBase

    ''' <summary>
    ''' Rewinds the stream, loads it as a cursor and draws it onto a white bitmap of the cursor's
    ''' size, which is then added to the list. Any exception returns False, so the caller can try
    ''' another decoder.
    ''' </summary>
    Private Function ConvertAddCursor(ms As MemoryStream, imgList As ImageList) As Boolean
        Try
            ms.Position = 0
            Using cur As Cursor = New Cursor(ms)
                Dim image As Bitmap = New Bitmap(cur.Size.Width, cur.Size.Height)
                Using g As Graphics = Graphics.FromImage(image)
                    g.Clear(Color.White)
                    cur.Draw(g, New Rectangle(0, 0, cur.Size.Width, cur.Size.Height))
                    imgList.Images.Add(image)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' addAsBitmap carries the caller's mask-color flag. When it is set, the icon is added as
    ''' ToBitmap's bitmap; otherwise it is added as an Icon. A failure returns False.
    ''' </summary>
    Private Function ConvertAddIcon(ms As MemoryStream, imgList As ImageList, addAsBitmap As Boolean) As Boolean
        Try
            ms.Position = 0
            Using ico = New Icon(ms)
                If addAsBitmap Then
                    imgList.Images.Add(ico.ToBitmap)
                Else
                    imgList.Images.Add(ico)
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The stream stays open, which Image.FromStream requires for the image's lifetime.
    ''' </summary>
    Private Function ConvertAddImage(ms As MemoryStream, imgList As ImageList) As Boolean
        Try
            ms.Position = 0
            imgList.Images.Add(Image.FromStream(ms))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds designer code for the companion control, named CompRef plus "_Control". Alongside it,
    ''' the method fills a real ImageList whose ImageStream becomes the resource that the emitted
    ''' GetObject call loads.
    ''' </summary>
    Public Overrides Function GeneratePropertyCode(info As ControlSupportInfo) As String
        Dim comp = info.Component
        Dim compRef = info.CompRef

        Dim propertyCode = String.Empty
        Dim imgListControl = info.CompRef + "_Control"

        Dim imgListComp = comp.CompanionComponent
        Dim numImages = comp.GetPropertyValue("Images.NumListImages", 0)

        ' The 32-bit depth matches the ColorDepth line emitted below, so the serialized stream and
        ' the generated control agree.
        Dim imgList = New ImageList With {.ColorDepth = ColorDepth.Depth32Bit}

        propertyCode += OutputCode.FormatString("§t§t§0.ImageList = §1§n", compRef, imgListControl) _
              + OutputCode.FormatString("§t§t§0.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit§n", imgListControl)
        ' Integer.MinValue marks an absent MaskColor. Masking applies only when UseMaskColor
        ' (default True) is set and a mask color exists.
        Dim maskColor = comp.GetPropertyValue("MaskColor", Integer.MinValue)
        Dim useMaskColor = comp.GetPropertyValue("UseMaskColor", True) AndAlso maskColor <> Integer.MinValue
        Dim tagText = String.Empty

        Dim imageWidth As Integer = comp.GetPropertyValue("ImageWidth", 0)
        Dim imageHeight As Integer = comp.GetPropertyValue("ImageHeight", 0)
        ' ImageSize is set only when both dimensions are positive, and each is capped at 256, the
        ' ImageList maximum. Example: 300 by 48 becomes 256 by 48.
        If imageWidth > 0 AndAlso imageHeight > 0 Then
            imageWidth = Math.Min(imageWidth, 256)
            imageHeight = Math.Min(imageHeight, 256)
            propertyCode += OutputCode.FormatString("§t§t§0.ImageSize = New System.Drawing.Size(§1, §2)§n", imgListControl, imageWidth, imageHeight)
            imgList.ImageSize = New Size(imageWidth, imageHeight)
        End If

        ' The same name is used for the emitted GetObject call and for the resource key added at
        ' the end.
        Dim streamName = imgListComp.NetName + ".ImageStream"
        If numImages > 0 Then
            propertyCode += OutputCode.FormatCode("§t§t§0.ImageStream = CType(resources.GetObject(""§1""), System.Windows.Forms.ImageListStreamer)§n", imgListControl, streamName)
        End If

        If useMaskColor Then imgList.TransparentColor = VB6Support.FromOleColor6(maskColor)
        Dim numImgToFix = 0
        ' ListImage numbers are 1-based. SetKeyName uses i - 1 for the 0-based .NET index.
        For i = 1 To numImages
            Dim propName = OutputCode.FormatString("Images.ListImage§0.Picture", i)
            ' A missing picture becomes an empty byte array rather than Nothing.
            Dim ms As New MemoryStream(If(comp.GetPropertyValue(Of Byte())(propName, Nothing), New Byte() {}))

            Dim imgFormat = Functions.GetImageFormat(ms.ToArray)
            Dim success = False

            Select Case imgFormat
                Case ImgFormat.Icon
                    success = ConvertAddIcon(ms, imgList, useMaskColor)
                Case ImgFormat.Cursor
                    success = ConvertAddCursor(ms, imgList)
                Case ImgFormat.Image
                    success = ConvertAddImage(ms, imgList)
            End Select

            ' If the detected decoder fails, the other decoders are tried in the order icon,
            ' cursor, image, skipping the one already tried.
            If Not success AndAlso imgFormat <> ImgFormat.Icon Then success = ConvertAddIcon(ms, imgList, useMaskColor)
            If Not success AndAlso imgFormat <> ImgFormat.Cursor Then success = ConvertAddCursor(ms, imgList)
            If Not success AndAlso imgFormat <> ImgFormat.Image Then success = ConvertAddImage(ms, imgList)

            ' When a picture cannot be decoded, the last image added is copied in its place. If no
            ' image exists yet, the gap is counted in numImgToFix and filled later.
            If Not success Then
                If VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                If imgList.Images.Count > 0 Then
                    imgList.Images.Add(imgList.Images(imgList.Images.Count - 1))

                    LogWarning(info, ParserMessageCategory.BinaryParsingWarning, "Não foi possível extrair a imagem #§0 do controle ImageList §1. Substituido pela imagem anterior para preservar o índice.", i, compRef)
                Else
                    LogWarning(info, ParserMessageCategory.BinaryParsingWarning, "Não foi possível extrair a imagem #§0 do controle ImageList §1. Substituido pela imagem subsequente para preservar o índice.", i, compRef)
                    numImgToFix = numImgToFix + 1
                End If
            End If

            ' Once a picture decodes, the pending leading gaps are filled with copies of image 0.
            ' Example: pictures 1 and 2 fail and picture 3 decodes; the list then holds picture 3
            ' followed by two copies of it, three entries for three VB6 images.
            If numImgToFix > 0 AndAlso imgList.Images.Count > 0 Then
                For k = 1 To numImgToFix : imgList.Images.Add(imgList.Images(0)) : Next
                numImgToFix = 0
            End If

            Dim propPath As String
            Dim propVal As String

            propPath = OutputCode.FormatString("Images.ListImage§0.Key", i)
            propVal = comp.GetPropertyValue(propPath, String.Empty)
            ' GetTagPropertyText receives "Key1", "Key2" and so on, paired with each key value;
            ' the "Tag" entries below follow the same pattern.
            tagText += VB6Utils.GetTagPropertyText("Key" + CStr(i), propVal, String.Empty)
            If propVal.Length > 0 Then
                propertyCode += OutputCode.FormatCode("§t§t§0.Images.SetKeyName(§1, ""§2"")§n", imgListControl, i - 1, propVal)
            End If

            propPath = OutputCode.FormatString("Images.ListImage§0.Object.Tag", i)
            propVal = comp.GetPropertyValue(propPath, String.Empty)
            tagText += VB6Utils.GetTagPropertyText("Tag" + CStr(i), propVal, String.Empty)
        Next

        ' A positive count here means no picture decoded at all and the list is empty.
        If numImgToFix > 0 Then
            LogWarning(info, ParserMessageCategory.BinaryParsingWarning, "Todas as imagens no controle ImageList §0 estão corrompidas.", compRef)
        End If

        ' Keys and tags go onto the companion's Tag only when some text was produced.
        If tagText.Length > 0 Then
            imgListComp.SetProperty("Tag", tagText)
        End If

        ' The ImageListStreamer is serialized with BinaryFormatter and stored under streamName,
        ' typed as ImageListStreamer with the binary base64 MIME type.
        If imgList.Images.Count > 0 AndAlso imgList.ImageStream IsNot Nothing Then
            Dim formatter = New BinaryFormatter()
            Dim ms2 = New MemoryStream()
            formatter.Serialize(ms2, imgList.ImageStream)

            Dim data = ms2.GetBuffer
            Dim newres = New VBResource(streamName, data, GetType(System.Windows.Forms.ImageListStreamer), GetType(System.Windows.Forms.ImageListStreamer).FullName, "application/x-microsoft.net.object.binary.base64")
            info.Resources.Add(streamName, newres)
        End If

        Return propertyCode
    End Function

    ''' <summary>
    ''' Replaces each ListImage Picture with its ImageListBinary data from info.FileBytes. It then
    ''' creates the companion ImageList component, named NetName plus "_Control" under the same
    ''' parent, and returns it as the only extra component.
    ''' </summary>
    Public Overrides Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Dim comp = info.Component

        Dim numImages = comp.GetPropertyValue("Images.NumListImages", 0)
        For i = 1 To numImages
            Dim propName = OutputCode.FormatString("Images.ListImage§0.Picture", i)
            ResourceUtils.ReplaceBinaryProperty(comp, propName, info.FileBytes, VB6BinaryFormat.ImageListBinary, Nothing)
        Next

        Dim imgListControl = New VBComponent(comp.NetName + "_Control", GetType(ImageList), comp.Parent)
        comp.CompanionComponent = imgListControl
        Return New VBComponent() {imgListControl}
    End Function

End Class
End Namespace
