' Turns binary form-resource data referenced by component properties into usable .NET values, and
' falls back to a dumped project description when the bytes cannot be interpreted directly.
' ReplaceBinaryProperty is the entry point: it reads a property's reference string, works out the
' offset and binary format, and dispatches to one of the Get* readers, which decode strings,
' string arrays, byte arrays or binding text from the shared byte buffer. Values that come back
' empty, or whose decoding throws, are removed from the component through
' RemoveUnsupportedProperty, which also records them on the owning project item.
Imports System.IO
Imports System.Text.RegularExpressions
Imports VBLibrary

Public Class ResourceUtils

    ''' <summary>
    ''' Prefix that marks a property value as a reference to byte-array data; the hex text after it
    ''' is the offset into the resource bytes.
    ''' </summary>
    Private Const RES_BYTE_ARRAY_CHAR As Char = ChrW(&H9)
    ''' <summary>
    ''' Prefix that marks a reference to a long string; it also makes LongString the default format
    ''' in ReplaceBinaryProperty.
    ''' </summary>
    Private Const RES_LNG_STRING_CHAR As Char = ChrW(&H8)

    ''' <summary>
    ''' Reads a block that starts with a fixed 16-bit marker; the selector byte two bytes later
    ''' picks the first or second length-prefixed string. Example at offset 100 with a first length
    ''' of 5: the selector is at 102, the first string is 5 bytes at 109, and the second length sits
    ''' at 108+1+5+4 = 118 with its text at 119.
    ''' </summary>
    Public Shared Function GetBindingsProperty(fileBytes() As Byte, offset As Integer) As String
        If BitConverter.ToInt16(fileBytes, offset) = &HFAC6S Then
            Dim selector As Byte = fileBytes(offset + 2)
            Dim index As Integer = offset + 8
            Dim len1 As Byte = fileBytes(index)
            If selector = 1 Then
                Return GetString(fileBytes, index + 1, len1)
            End If

            index += (1I + len1 + 4I)
            Dim len2 As Byte = fileBytes(index)
            If selector = 2 Then
                Return GetString(fileBytes, index + 1, len2)
            End If

            If VB6SpecialMethods.ConditionalBreak(1) Then Stop
        End If

        ' Returned when the marker does not match, or when the selector is neither 1 nor 2.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each layout stores a 32-bit length at a different position ahead of the payload, and then
    ''' copies that many bytes. For PictureBox_Array the length at the offset counts 8 extra bytes:
    ''' a stored 108 gives 100 bytes copied from offset+12.
    ''' </summary>
    Public Shared Function GetByteArray(fileBytes() As Byte, offset As Integer, format As VB6BinaryFormat) As Byte()
        Dim indexStart As Integer
        Dim itemLength As Integer

        Select Case format
            Case VB6BinaryFormat.MSForms_Array
                itemLength = BitConverter.ToInt32(fileBytes, offset + 8)
                indexStart = offset + 12
            Case VB6BinaryFormat.OLE_Array
                itemLength = BitConverter.ToInt32(fileBytes, offset + 24)
                indexStart = offset + 28
            Case VB6BinaryFormat.PictureBox_Array
                itemLength = BitConverter.ToInt32(fileBytes, offset) - 8
                indexStart = offset + 12
            Case VB6BinaryFormat.Serialized_Array
                'not tested
                itemLength = BitConverter.ToInt32(fileBytes, offset + 24)
                indexStart = offset + 32
        End Select

        Dim data(0 To itemLength - 1) As Byte
        Array.Copy(fileBytes, indexStart, data, 0, itemLength)
        Return data
    End Function

    ''' <summary>
    ''' Looks the property up in the project's dump text, using non-greedy regular expressions that
    ''' narrow step by step: project item, then control, then property. Any missing step yields
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetDumpedProperty(comp As VBComponent, propName As String) As Object
        Dim sym = comp.Symbol.GetProjectItemSymbol()
        If sym Is Nothing Then
            Return Nothing
        End If

        Dim projectItem = sym.GetProjectItem()
        If projectItem Is Nothing Then
            Return Nothing
        End If

        'Dump a property :
        '<projectItem name="mdiMain" language="Form" binary="false">
        '   <form>
        '      <design>VERSION 5.00</design>
        '      <properties>
        '          <property name="BeginProperty ...

        Dim xmlComp As Match = Regex.Match(projectItem.Project.ProjectDump, OutputCode.FormatCode("<projectItem name=""§0"" .+?</projectItem>", projectItem.Name), RegexOptions.Singleline)
        If Not xmlComp.Success Then
            Return Nothing
        End If

        Dim matchArea As Match
        ' For the form itself the search area ends at the first control element, so properties
        ' belonging to controls are not picked up as form properties.
        If comp Is projectItem.Component Then
            matchArea = Regex.Match(xmlComp.Value, "^.+?<control name=""", RegexOptions.Singleline)
        Else
            matchArea = Regex.Match(xmlComp.Value, OutputCode.FormatCode("<control name=""§0"" .+?</control>", comp.NetName), RegexOptions.Singleline)
        End If
        If Not matchArea.Success Then
            Return Nothing
        End If

        Dim xmlPropValue As Match = Regex.Match(matchArea.Value, OutputCode.FormatCode("<property name=""§0"" type=""(?<type>.+?)""\s*>(?<value>.+?)</property>", propName), RegexOptions.Singleline)
        If Not xmlPropValue.Success Then
            Return Nothing
        End If

        Dim propType As String = xmlPropValue.Groups("type").Value
        Dim propValue As String = xmlPropValue.Groups("value").Value.Trim()

        Try
            ' Integer and Long both become Integer, and Currency becomes Decimal. A type not
            ' listed here, or a conversion that throws, ends with Nothing.
            Select Case propType
                Case "Integer",
                     "Long"
                    Return CInt(propValue)
                Case "Byte"
                    Return CByte(propValue)
                Case "Boolean"
                    Return CBool(propValue)
                Case "Double"
                    Return CDbl(propValue)
                Case "Single"
                    Return CSng(propValue)
                Case "Currency"
                    Return CDec(propValue)
                Case "String"
                    Return propValue
                Case "Date"
                    Return CDate(propValue)
                Case "Object"
                    'A VB6 Object, represented by a file
                    Dim matchObject As Match = Regex.Match(matchArea.Value, "<fileName name=""(?<file>.+?)""\s*>", RegexOptions.Singleline)
                    If Not matchObject.Success Then
                        Return Nothing
                    End If

                    Return File.ReadAllBytes(matchObject.Groups("file").Value)
            End Select
        Catch
            'It failed. Let's get the data from the VB6 code itself.
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the font from sub-properties named like "Font.Name". An empty family or a zero size
    ''' gives Nothing, and so does any exception, including one thrown by the Font constructor.
    ''' </summary>
    Public Shared Function GetFontProperty(comp As VBComponent, propName As String) As Font
        Try
            Dim family = comp.GetPropertyValue(Of String)(propName & ".Name", String.Empty)
            Dim size = comp.GetPropertyValue(Of Single)(propName & ".Size", CSng(0))
            If String.IsNullOrEmpty(family) OrElse size = 0 Then
                Return Nothing
            End If

            Dim style As FontStyle = FontStyle.Regular

            Dim weight = comp.GetPropertyValue(Of Integer)(propName & ".Weight", 400)
            ' Only a weight of exactly 700 turns on bold; every other weight stays regular.
            If weight = 700 Then
                style = style Or FontStyle.Bold
            End If

            If comp.GetPropertyValue(Of Boolean)(propName & ".Italic", False) Then
                style = style Or FontStyle.Italic
            End If

            If comp.GetPropertyValue(Of Boolean)(propName & ".Underline", False) Then
                style = style Or FontStyle.Underline
            End If

            If comp.GetPropertyValue(Of Boolean)(propName & ".Strikethrough", False) Then
                style = style Or FontStyle.Strikeout
            End If

            Return New Font(family, size, style)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects the property to already hold raw picture bytes, as stored by ReplaceBinaryProperty.
    ''' </summary>
    Public Shared Function GetImageProperty(comp As VBComponent, propName As String) As Image
        Dim picBytes() As Byte = Nothing
        picBytes = comp.GetPropertyValue(propName, picBytes)
        If picBytes Is Nothing Then
            Return Nothing
        End If

        ' The MemoryStream is left open because Image.FromStream needs its stream for the image's
        ' lifetime.
        Return Drawing.Image.FromStream(New MemoryStream(picBytes))
    End Function

    ''' <summary>
    ''' A 16-bit length is followed by two more bytes before the text starts, so the text begins at
    ''' offset+4.
    ''' </summary>
    Public Shared Function GetLongString(fileBytes() As Byte, offset As Integer) As String
        Dim itemLength As Int16 = BitConverter.ToInt16(fileBytes, offset)
        Return GetString(fileBytes, offset + 4I, itemLength)
    End Function

    ''' <summary>
    ''' The resource name is the namespace plus the file name, so "x.txt" is looked up as
    ''' "&lt;namespace&gt;.x.txt". A missing resource returns a null stream, and the StreamReader
    ''' constructor then throws.
    ''' </summary>
    Public Shared Function GetManifestResourceFile(fileName As String) As String
        Dim resourceName As String = Types.ParseHelpers.Namespace & "." & fileName
        Using reader As New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' A single length byte is used, unless it is 255; then the next two bytes hold a 16-bit
    ''' length. Example: FF 2C 01 gives length 300, with the text starting at offset+3.
    ''' </summary>
    Public Shared Function GetShortString(fileBytes() As Byte, offset As Integer) As String
        Dim itemLength As Int16 = fileBytes(offset)
        offset += 1
        If itemLength = 255 Then
            itemLength = BitConverter.ToInt16(fileBytes, offset)
            offset += 2
        End If

        Return GetString(fileBytes, offset, itemLength)
    End Function

    ''' <summary>
    ''' Decodes with the encoding returned by DebugHelpers.FrxFileEncoding. A range that runs past
    ''' the buffer returns an empty string instead of throwing.
    ''' </summary>
    Public Shared Function GetString(fileBytes() As Byte, itemOffset As Integer, itemLength As Integer) As String
        If (itemOffset + itemLength) <= fileBytes.Length Then
            Return DebugHelpers.FrxFileEncoding(Text.Encoding.Default).GetString(fileBytes, itemOffset, itemLength)
        End If

        If VB6SpecialMethods.ConditionalBreak(1) Then Stop

        Return String.Empty
    End Function

    ''' <summary>
    ''' Layout: a 16-bit count, then from offset+4 each item as a 16-bit length followed by its
    ''' bytes. A count of 0 gives an empty array.
    ''' </summary>
    Public Shared Function GetStringArray(fileBytes() As Byte, offset As Integer) As String()
        Dim arrLength As Int16 = BitConverter.ToInt16(fileBytes, offset)

        Dim data(0 To arrLength - 1) As String

        offset += 4
        For i As Integer = 0 To arrLength - 1
            Dim itemLength As Int16 = BitConverter.ToInt16(fileBytes, offset)
            data(i) = GetString(fileBytes, offset + 2I, itemLength)
            offset += (2I + itemLength)
        Next

        Return data
    End Function

    ''' <summary>
    ''' Reads list items together with their item data: a 32-bit size, plus 4, measured from the
    ''' first entry 28 bytes on. Each entry is a 32-bit text length, the text, and a 32-bit item
    ''' value; the value is returned as a string through itemData, in step with the texts.
    ''' </summary>
    Public Shared Function GetStringArray(fileBytes() As Byte, offset As Integer, ByRef itemData() As String) As String()
        Dim arraySize = BitConverter.ToInt32(fileBytes, offset) + 4

        offset += &H1C

        Dim intEnd As Integer = offset + arraySize
        ' This only triggers when the stored size is -4 or less; itemData is then left unset.
        If offset >= intEnd Then
            Return Nothing
        End If

        Dim stringList As New List(Of String)
        Dim itemList As New List(Of String)

        While offset < intEnd
            Dim itemLength As Integer = BitConverter.ToInt32(fileBytes, offset)
            offset += 4
            stringList.Add(GetStringW(fileBytes, offset, itemLength))
            offset += itemLength
            itemList.Add(BitConverter.ToInt32(fileBytes, offset).ToString())
            offset += 4
        End While

        itemData = itemList.ToArray()
        Return stringList.ToArray()
    End Function

    ''' <summary>
    ''' Reads two bytes per character, so itemLength is a byte count. An out-of-range request
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function GetStringW(fileBytes() As Byte, itemOffset As Integer, itemLength As Integer) As String
        If (itemOffset + itemLength) > fileBytes.Length Then
            If VB6SpecialMethods.ConditionalBreak(1) Then Stop
            Return String.Empty
        End If

        Dim data As New Text.StringBuilder

        For i As Integer = 0 To itemLength - 1 Step 2
            data.Append(Chr(CByte(fileBytes(itemOffset + i) + fileBytes(itemOffset + i + 1))))
        Next

        Return data.GetSBString()
    End Function

    ''' <summary>
    ''' Removes the property and adds "Component.Property" to the project item's
    ''' UnsupportedBinaryProperties list, when the symbol and the project item can be found.
    ''' </summary>
    Public Shared Sub RemoveUnsupportedProperty(comp As VBComponent, propName As String)
        comp.RemoveProperty(propName)

        Dim sym = comp.Symbol.GetProjectItemSymbol()
        If sym IsNot Nothing Then
            Dim projectItem = sym.GetProjectItem()
            If projectItem IsNot Nothing Then
                projectItem.UnsupportedBinaryProperties.Add(comp.Name & "." & propName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when there is no reference string to resolve. Once decoding is attempted
    ''' it returns True, whether the value was stored or removed.
    ''' </summary>
    Public Shared Function ReplaceBinaryProperty(comp As VBComponent,
                                                 propName As String,
                                                 fileBytes() As Byte,
                                                 Optional ByVal format As VB6BinaryFormat = VB6BinaryFormat.Invalid,
                                                 Optional realPropName As String = Nothing) As Boolean

        Dim propValue As Object = Nothing
        ' A non-string value, or a string longer than 12 characters, is treated as already
        ' resolved rather than a short resource reference, so it is left unchanged.
        If comp.Properties.TryGetValue(propName, propValue) AndAlso propValue IsNot Nothing AndAlso (Not (TypeOf propValue Is String) OrElse Len(propValue.ToString()) > 12) Then
            Return True
        End If

        Dim resRef As String = comp.GetPropertyValue(Of String)(propName, String.Empty)
        If String.IsNullOrEmpty(resRef) Then
            Return False
        End If

        Dim offset As Integer = 0I
        ' The text after the prefix is hex: a prefix followed by "1A" gives offset 26. Without a
        ' recognized prefix the offset stays 0.
        If resRef.StartsWithChar(RES_LNG_STRING_CHAR) Then
            If format = VB6BinaryFormat.Invalid Then
                format = VB6BinaryFormat.LongString
            End If
            offset = Convert.ToInt32(resRef.Substring(1I), 16)
        ElseIf resRef.StartsWithChar(RES_BYTE_ARRAY_CHAR) Then
            offset = Convert.ToInt32(resRef.Substring(1I), 16)
        End If

        ' When the caller gave no format, the property's declared format is used. Failing that,
        ' String properties are read as short strings and all others as Object, which goes through
        ' the dump.
        If format = VB6BinaryFormat.Invalid Then
            If realPropName Is Nothing Then
                realPropName = propName
            End If

            format = comp.GetPropertyFormat(realPropName)
            If format = VB6BinaryFormat.Invalid Then
                If comp.GetPropertyType(realPropName) Is Types.String Then
                    format = VB6BinaryFormat.ShortString
                Else
                    format = VB6BinaryFormat.Object
                End If
            End If
        End If

        If format = VB6BinaryFormat.Invalid Then
            Return False
        End If

        ' The MSForms layout is refined. A name with more than two dot-separated parts, such as
        ' "a.b.c", uses the OLE layout, and an image property on a default user control uses the
        ' PictureBox layout.
        If format = VB6BinaryFormat.MSForms_Array Then
            If propName.Split("."c).Length > 2 Then
                format = VB6BinaryFormat.OLE_Array
            ElseIf ExternalObjectsHelpers.DefaultUserControlType.IsAssignableFrom(comp.NetType) AndAlso Types.Image.IsAssignableFrom(comp.GetPropertyType(propName)) Then
                format = VB6BinaryFormat.PictureBox_Array
            End If
        End If

        Try
            Dim newValue As Object = Nothing
            Select Case format
                Case VB6BinaryFormat.ShortString
                    newValue = GetShortString(fileBytes, offset)

                Case VB6BinaryFormat.LongString
                    newValue = GetLongString(fileBytes, offset)

                Case VB6BinaryFormat.StringArray
                    newValue = GetStringArray(fileBytes, offset)

                ' The item data is stored as a separate "ItemData" property, but only when the
                ' string list was read.
                Case VB6BinaryFormat.StringArrayWithData
                    Dim itemData() As String = Nothing
                    newValue = GetStringArray(fileBytes, offset, itemData)
                    If newValue IsNot Nothing Then
                        comp.Properties.Add("ItemData", itemData)
                    End If

                Case VB6BinaryFormat.ActiveData_Array
                    newValue = GetBindingsProperty(fileBytes, offset)

                Case VB6BinaryFormat.MSForms_Array,
                     VB6BinaryFormat.OLE_Array,
                     VB6BinaryFormat.PictureBox_Array,
                     VB6BinaryFormat.Serialized_Array
                    newValue = GetByteArray(fileBytes, offset, format)

                Case VB6BinaryFormat.Object
                    newValue = GetDumpedProperty(comp, propName)

            End Select

            ' A Nothing result means the data could not be read, so the property is removed and
            ' recorded rather than left holding its reference string.
            If newValue IsNot Nothing Then
                comp.Properties(propName) = newValue
            Else
                RemoveUnsupportedProperty(comp, propName)
            End If

        Catch ex As Exception
            If VB6SpecialMethods.ConditionalBreak(1) Then Stop
            ' Any decoding exception, such as an index past the buffer end, is handled the same
            ' way as a Nothing result.
            RemoveUnsupportedProperty(comp, propName)
        End Try

        Return True
    End Function
End Class
