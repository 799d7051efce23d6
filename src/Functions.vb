Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports VBLibrary

Friend Module Functions

   ''' <summary>
   ''' Keyed by the .NET type. Each value carries the VB6 name, the alternate name and an optional
   ''' mapping type, and FindVB6ObjectAttribute matches against these.
   ''' </summary>
   Private _VB6ObjectAttributes As New Dictionary(Of Type, VB6ObjectAttribute)

   Public Function ArrayToCodeString(array As String()) As String
      ' Joins with a carriage return and then regex-escapes the whole result, so the control
      ' character becomes the two characters backslash and r. For example {"a","b"} yields a\rb on
      ' a single line, and metacharacters such as . or ( also gain a backslash.
      Return Regex.Escape(String.Join(vbCr, array))
   End Function

   ''' <summary>
   ''' Imita Choose using um array
   ''' </summary>
   <Runtime.CompilerServices.Extension>
   Public Function Choose(Of T)(index As Integer, ParamArray values As T()) As T
      ' The index is zero-based here, so Choose(1, "a", "b") returns "b". An index outside 0 to
      ' values.Length - 1 throws IndexOutOfRangeException.
      Return values(index)
   End Function

   ' <summary>
   ' Logica:
   '
   ' [] - verifica se typeName termina em () e seta isArray = True);
   '
   ' [] - verifica se é um tipo VB nativo (tipos de VB6)
   '
   ' [] - verifica se é no nome imagem, font ou color system
   '
   ' [] - primeiro, assume como um OBJETO em vbObjectNames
   '
   ' [] - caso contrario, continua como um OBJETO externo
   ' </summary>
   Public Function ConvertTypeNameToNetType(typeName As String,
                                            Optional ByVal defaultResultType As Type = Nothing,
                                            Optional ByVal resolveInterfaceToClass As Boolean = False) _
                                    As Type

      Dim typeIsArray As Boolean = False

      Dim result As Type = Nothing

      ' Lowercasing first lets the Select Case match any input casing. Every later lookup also
      ' receives the lowercase name.
      typeName = typeName.ToLower()

      ' A trailing () marks an array. For example "long()" becomes "long", resolves to
      ' Types.Integer, and is turned into its array type further down.
      If typeName.EndsWith("()", StringComparison.Ordinal) Then
         typeIsArray = True
         typeName = DeleteFromEnd(typeName, 2)
      End If

      Select Case typeName
         Case "boolean" : result = Types.Boolean
         Case "byte" : result = Types.Byte
         ' VB6 Integer is 16 bits and VB6 Long is 32 bits, which is why Integer maps to Short and
         ' Long maps to Integer.
         Case "integer" : result = Types.Short
         Case "long" : result = Types.Integer
         Case "single" : result = Types.Single
         Case "double" : result = Types.Double
         Case "date" : result = Types.Date
         Case "currency" : result = Types.Decimal
         Case "string" : result = Types.String
         Case "object", "variant" : result = Types.Object
         Case "ole_color" : result = Types.Color
         Case "ole_tristate" : result = Types.Integer
         Case "ole_optexclusive" : result = Types.Boolean
      End Select

      If result Is Nothing Then
         If IsPictureTypeName(typeName) Then
            result = Types.Image
         ElseIf IsFontTypeName(typeName) Then
            result = Types.Font
         End If
      End If

      If result Is Nothing Then
         ' Passing True asks for the attribute's MappingType, when it has one, instead of the
         ' dictionary key. When nothing matches, result stays Nothing so the next lookup runs.
         FindVB6ObjectAttribute(typeName, result, True)
      End If

      If result Is Nothing Then
         VB6Utils.TypesWithProgID.TryGetValue(typeName, result)
      End If

      ' Only a resolved type becomes an array. The default type below is returned as given, even
      ' for a name ending in ().
      If result IsNot Nothing AndAlso typeIsArray = True Then
         result = result.MakeArrayType
      End If

      If result Is Nothing Then
         result = defaultResultType
      End If

      ' When requested, an interface whose VB6AnnotationAttribute sets UseClassSuffix is swapped
      ' for the type named FullName plus Class in the same assembly. If no such type exists, the
      ' interface is kept.
      If result?.IsInterface AndAlso resolveInterfaceToClass Then
         Dim attr = GetCustomAttribute(Of VB6AnnotationAttribute)(result)
         If attr?.UseClassSuffix Then
            Dim newInterfaceTypeName As String = result.FullName & "Class"

            ' tenta encontrar uma interface com mesmo nome e sufixo 'Class'
            Dim newInterfaceType = result.Assembly.GetType(newInterfaceTypeName)

            If newInterfaceType IsNot Nothing Then
               result = newInterfaceType
            End If
         End If
      End If

      Return result

   End Function

   Public Function DeleteBeforeSubstring(text As String, substring As String) As String

      ' Keeps the text after the first character of the first match, so ("a.b", ".") gives "b".
      ' When substring is absent, the text is returned unchanged.
      Dim idx As Integer = text.IndexOf(substring)

      If idx >= 0 Then
         text = text.Substring(idx + 1)
      End If

      Return text

   End Function

   Public Function DeleteDelimiters(text As String) As String

      ' Strips the first and last characters whatever they are. Strings shorter than two
      ' characters come back unchanged.
      If text.Length >= 2 Then
         text = text.Substring(1, text.Length - 2)
      End If

      Return text

   End Function

   Public Function DeleteDelimiters(text As String, delimiter As Char) As String
      Return DeleteDelimiters(text, delimiter, delimiter)
   End Function

   Public Function DeleteDelimiters(text As String, leftDelimiter As Char, rightDelimiter As Char) As String

      ' Both ends must hold the expected delimiter. With ( and ), "(a)" gives "a" while "(a" is
      ' returned as is.
      If text.Length >= 2 Then

         If text(0) <> leftDelimiter Then
            Return text
         End If

         If text(text.Length - 1) <> rightDelimiter Then
            Return text
         End If

         text = text.Substring(1, text.Length - 2)

      End If

      Return text

   End Function

   <Runtime.CompilerServices.Extension>
   Public Function DeleteFromEnd(text As String, numChars As Integer) As String

      ' Asking to remove more characters than the text has leaves it untouched instead of
      ' throwing.
      If text.Length >= numChars Then
         text = text.Substring(0, text.Length - numChars)
      End If

      Return text

   End Function

   Public Function DeleteSuffix(text As String, ParamArray suffixes As String()) As String
      ' Suffixes are tried in argument order with a case-sensitive ordinal match, and only the
      ' first hit is removed: ("FormClass", "Class", "ss") gives "Form".
      For Each suffix In suffixes
         If text.EndsWith(suffix, StringComparison.Ordinal) Then
            Return DeleteFromEnd(text, suffix.Length)
         End If
      Next
      Return text
   End Function

   Public Function EmbedInParenthesis(text As String) As String
      Return "(" & text & ")"
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function EndsWithAnyOf(text As String, ParamArray values As String()) As Boolean
      For Each val As String In values
         ' The comparison is ordinal and ignores case, unlike the case-sensitive match in
         ' DeleteSuffix.
         If text.EndsWith(val, StringComparison.OrdinalIgnoreCase) Then Return True
      Next
      Return False
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function EqualStrings(s1 As String, s2 As String) As Boolean
      Return String.Equals(s1, s2, StringComparison.OrdinalIgnoreCase)
   End Function

   Public Function FilterAmpersands(text As String) As String
      ' Removes each & that is not immediately followed by another &, so "Save && &Exit" becomes
      ' "Save & Exit". Nothing is treated as an empty string.
      Return Regex.Replace(FixNullString(text), "&(?!&)", String.Empty)
   End Function

   Public Function FindVB6ObjectAttribute(typeName As String,
      Optional ByRef type As Type = Nothing, Optional getMappingType As Boolean = False) As VB6ObjectAttribute

      ' Scans linearly in dictionary order, and the first entry whose TypeName or AlternateName
      ' equals typeName (ignoring case) wins. The ByRef type is written only on a match.
      For Each entry In VB6ObjectAttributes

         Dim attr = entry.Value

         If IsAnyOf(typeName, attr.TypeName, attr.AlternateName) Then

            type = entry.Key

            If getMappingType = True AndAlso attr.MappingType IsNot Nothing Then type = attr.MappingType

            Return attr

         End If

      Next

      Return Nothing

   End Function

   Public Function FixNullString(value As Object) As String

      ' Passes the value through GetVB6VariantValue first. Byte arrays then go through
      ' ByteArrayToString6, because ToString on an array would give only its type name.
      value = VB6VariantMethods.GetVB6VariantValue(value)

      Dim bytes = TryCast(value, Byte())
      If bytes IsNot Nothing Then
         Return VB6Support.ByteArrayToString6(bytes)
      End If

      If value Is Nothing Then Return String.Empty

      Return value.ToString

   End Function

   <Runtime.CompilerServices.Extension>
   Public Function FixNullString(value As String) As String
      If value Is Nothing Then value = String.Empty
      Return value
   End Function

   Public Function FormatXml(xml As String) As String
      Try
         ' Any parse or write failure lands in the Catch, which returns the input text unchanged.
         ' The StringBuilder is read only after the writer is disposed, so all indented output has
         ' been flushed.
         Dim doc As XDocument = XDocument.Parse(xml)
         Dim sb As New StringBuilder
         Dim sets As New XmlWriterSettings() With {.Indent = True, .CloseOutput = True}
         Using writer As XmlWriter = XmlWriter.Create(New UTF8StringWriter(sb), sets)
            doc.WriteTo(writer)
         End Using
         Return sb.ToString

      Catch
         Return xml
      End Try
   End Function

   Public Function GetAssemblyTypes(asm As Assembly, Optional includePrivateTypes As Boolean = Nothing) As Type()

      DebugHelpers.Trace(2, "Processando types no assembly '{0}'", asm.Location)

      Try

         ' includePrivateTypes defaults to False, so only exported types are returned unless True
         ' is passed.
         If includePrivateTypes Then
            Return asm.GetTypes
         Else
            Return asm.GetExportedTypes
         End If

      Catch ex As Exception

         DebugHelpers.Trace(2, "{2} enquanto extraia os types do assembly '{0}' :{1}", asm.FullName, ex.Message, ex.GetType.Name)

         ' A ReflectionTypeLoadException carries the loader exceptions for the types that failed,
         ' and each one is traced. An unreadable assembly then yields an empty array instead of an
         ' error.
         If TypeOf ex Is ReflectionTypeLoadException Then
            For Each loaderEx In DirectCast(ex, ReflectionTypeLoadException).LoaderExceptions
               DebugHelpers.Trace(2, "  {0}", loaderEx.Message)
            Next
         End If

         Return New Type() {}

      End Try

   End Function

   Public Function GetCustomAttribute(Of T As Attribute)(asm As Assembly) As T
      ' IsDefined is checked first, so an absent attribute returns Nothing. If several instances
      ' are applied, Attribute.GetCustomAttribute throws AmbiguousMatchException.
      If Attribute.IsDefined(asm, GetType(T)) Then Return DirectCast(Attribute.GetCustomAttribute(asm, GetType(T)), T)
      Return Nothing
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function GetCustomAttribute(Of T As Attribute)(mi As MemberInfo) As T
      If Attribute.IsDefined(mi, GetType(T)) Then Return DirectCast(Attribute.GetCustomAttribute(mi, GetType(T)), T)
      Return Nothing
   End Function

   Public Function GetCustomAttribute(Of T As Attribute)(pi As ParameterInfo) As T
      If Attribute.IsDefined(pi, GetType(T)) Then Return DirectCast(Attribute.GetCustomAttribute(pi, GetType(T)), T)
      Return Nothing
   End Function

   Public Function GetCustomAttributes(Of T As Attribute)(mi As MemberInfo) As T()
      Return DirectCast(Attribute.GetCustomAttributes(mi, GetType(T)), T())
   End Function

   Public Function GetDllList(dirName As String,
                              Optional searchoption As SearchOption = Nothing,
                              Optional searchPattern As String = Nothing) As String()

      ' DLLs whose file name starts with the library assembly's name are moved to the front, while
      ' the others keep enumeration order. With several such files, the last one found ends up
      ' first.
      Dim rtDllName As String = ExternalObjectsHelpers.LibraryAssembly.GetName.Name

      Dim ret As New List(Of String)

      ' searchoption defaults to 0, which is SearchOption.TopDirectoryOnly.
      For Each dllPath As String In Directory.EnumerateFiles(dirName, "*.dll", searchoption)

         If IsDllFile(dllPath) Then
            ' searchPattern is a case-insensitive regular expression tested against the file name
            ' without extension, not a wildcard. Nothing accepts every DLL.
            If searchPattern Is Nothing OrElse Regex.IsMatch(Path.GetFileNameWithoutExtension(dllPath), searchPattern, RegexOptions.IgnoreCase) Then
               If Path.GetFileName(dllPath).StartsWith(rtDllName, StringComparison.OrdinalIgnoreCase) Then
                  ret.Insert(0, dllPath)
               Else
                  ret.Add(dllPath)
               End If
            End If
         End If
      Next

      Return ret.ToArray

   End Function

   Public Function GetImageFormat(bytes As Byte()) As ImgFormat

      If bytes IsNot Nothing AndAlso bytes.Length >= 3 Then

         ' A BMP starts with the bytes B and M. ICO and CUR headers store a type of 1 or 2 in byte
         ' 2, after two reserved bytes, so those checks run only after the BMP test fails.
         If bytes(0) = Encoding.Default.GetBytes("B")(0) AndAlso
            bytes(1) = Encoding.Default.GetBytes("M")(0) Then
            Return ImgFormat.BMP
         End If

         If bytes(2) = 1 Then
            Return ImgFormat.ICO
         End If

         If bytes(2) = 2 Then
            Return ImgFormat.CUR
         End If

      End If

      ' Nothing, fewer than three bytes, or an unrecognised header all give ImgFormat.None.
      Return ImgFormat.None

   End Function

   Public Function GetProgramFilesPath() As String
      ' On a 64-bit OS this returns the 32-bit Program Files folder, and otherwise the regular
      ' one.
      Return Environment.GetFolderPath(If(Environment.Is64BitOperatingSystem, _
                                          Environment.SpecialFolder.ProgramFilesX86, _
                                          Environment.SpecialFolder.ProgramFiles))
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function IsAnyOf(search As String, ParamArray values As String()) As Boolean
      For index As Integer = 0 To values.Length - 1
         If EqualStrings(search, values(index)) Then Return True
      Next
      Return False
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function IsAnyOfChar(search As String, ParamArray values As Char()) As Boolean
      For index As Integer = 0 To values.Length - 1
         ' Returns True only when search is exactly one character equal to one of values. Longer
         ' or empty strings never match.
         If search.Length = 1 AndAlso search(0) = values(index) Then Return True
      Next
      Return False
   End Function

   ''' <summary>
   ''' The whole name must be one of the listed names, optionally prefixed by VBPowerPack. or
   ''' VBPowerPack2., ignoring case.
   ''' </summary>
   Private ReadOnly _powerPackRegex As New Regex("^(VBPowerPack2?\.)?(VB6LinePP|VB6ShapePP|VB6ShapeOvalPP" &
                                                 "|VB6CommonDialogPP|VB6PrinterPP|VB6PrintersPP|VB6WinsockPP)$",
                                                 RegexOptions.IgnoreCase Or RegexOptions.Compiled)
   Public Function IsDefinedInGalneRex(typeName As String) As Boolean
      Return _powerPackRegex.IsMatch(typeName)
   End Function

   ' <summary>
   ' Returns True se fileName refere-se a um arquivo DLL
   ' </summary>
   Public Function IsDllFile(fileName As String) As Boolean
      Return fileName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)
   End Function

   Public Function IsFontTypeName(text As String) As Boolean
      ' Anchored at both ends, so "stdole.StdFont" matches but "MyFont" does not.
      Return Regex.IsMatch(text, "^(stdole\.)?(StdFont|Font|IFont)$", RegexOptions.IgnoreCase)
   End Function

   Public Function IsPictureTypeName(text As String) As Boolean
      Return Regex.IsMatch(text, "^(stdole\.)?(StdPicture|Picture|IPicture|PictureDisp|IPictureDisp|Image|Bitmap)$",
                           RegexOptions.IgnoreCase)
   End Function

   Public Function IsQuoteDelimited(text As String) As Boolean
      ' Needs at least two quote characters, so a pair of quotes matches but a lone quote does
      ' not. Text with a line break between the quotes fails because . excludes newlines.
      Return Regex.IsMatch(text, "^"".*""$")
   End Function

   Public Function ParseEnum(Of T)(text As String) As T
      ' Parsing ignores case, and an unknown name makes Enum.Parse throw ArgumentException.
      Return CType([Enum].Parse(GetType(T), text, True), T)
   End Function

   Public Function ProperCase(text As String) As String
      ' StrConv capitalises the first letter of each word and lowercases the rest, so "hELLO
      ' world" gives "Hello World".
      Return StrConv(text, vbProperCase)
   End Function

   ''' <summary>
   ''' Faz o SET de uma propriedade por um nome, forçando o tipo de 'val' no berço da 
   ''' propriedade
   ''' </summary>
   Public Function SetProperty(obj As Object, propertyName As String, val As Object) As Boolean

      If obj Is Nothing Then Return False

      Try

         Dim pi As PropertyInfo = Nothing

         Dim tp As Type = obj.GetType

         ' Walks up from the runtime type one level at a time with DeclaredOnly, so the most
         ' derived declaration of the name is used and a same-named base property is never
         ' reached. The loop ends when BaseType returns Nothing above Object.
         Do Until pi IsNot Nothing OrElse tp Is Nothing
            pi = tp.GetProperty(propertyName,
                                BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance)
            tp = tp.BaseType
         Loop

         If pi Is Nothing Then Return False

         ' Coerces the value to the property type first: Boolean via CBool, enums via CInt, and
         ' other IConvertible types via Convert.ChangeType. Anything else is passed as is.
         If pi.PropertyType Is Types.Boolean Then
            val = CBool(val)
         ElseIf pi.PropertyType.IsEnum Then
            val = CInt(val)
         ElseIf Types.IConvertible.IsAssignableFrom(pi.PropertyType) Then
            val = Convert.ChangeType(val, pi.PropertyType)
         End If

         pi.SetValue(obj, val, Nothing)

         Return True

      Catch
         ' Conversion and setter failures both return False instead of propagating.
         Return False
      End Try

   End Function

   Public Function SplitLines(text As String) As String()
      ' Splits only on CR LF pairs, so a lone LF stays inside a line. Nothing yields one empty
      ' line.
      Return FixNullString(text).Split(New String() {vbCrLf}, StringSplitOptions.None)
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function StartsEndsWith(text As String, startText As String, Optional endText As String = Nothing) As Boolean
      ' The match is ordinal and case-sensitive, and endText defaults to startText. A
      ' one-character string like ' passes StartsEndsWith("'"), since that character counts as
      ' both ends.
      If endText Is Nothing Then endText = startText
      Return text.StartsWith(startText, StringComparison.Ordinal) AndAlso
             text.EndsWith(endText, StringComparison.Ordinal)
   End Function

   <Runtime.CompilerServices.Extension>
   Public Function StartsWithAnyOf(text As String, ParamArray values As String()) As Boolean
      For Each val As String In values
         If text.StartsWith(val, StringComparison.OrdinalIgnoreCase) Then Return True
      Next
      Return False
   End Function

   Public Function StripRedundantWhiteSpaces(text As String) As String
      ' Trims the ends, then replaces each run of two or more whitespace characters with one
      ' space. A single tab between words is left as a tab.
      Return Regex.Replace(text.Trim, "\s{2,}", " ")
   End Function

   Public Function TryGetCustomAttribute(Of T As Attribute)(mi As MemberInfo, ByRef attr As T) As Boolean
      attr = GetCustomAttribute(Of T)(mi)
      Return attr IsNot Nothing
   End Function

   Public ReadOnly Property VB6ObjectAttributes As Dictionary(Of Type, VB6ObjectAttribute)
      Get
         Return _VB6ObjectAttributes
      End Get
   End Property

End Module
