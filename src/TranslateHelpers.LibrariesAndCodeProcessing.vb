Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary
Imports kind = VBMigration.SymbolKind

Partial Public Module TranslateHelpers

    ''' <summary>
    ''' Returns the .NET type name of a VB6 literal, or an empty string when the text is not
    ''' recognised. The order of checks matters: "#1/1/2000#" is caught as Date before the "#"
    ''' suffix test, which would otherwise read it as Double, while "1.5#" reaches the suffix test
    ''' and gives Double.
    ''' </summary>
    Public Function GetLiteralTypeName(text As String) As String
        If IsAnyOf(text, "Nothing") Then
            Return "Nothing"
        ElseIf IsAnyOf(text, "Empty") Then
            Return "Object"
        ElseIf IsAnyOf(text, "Null") Then
            Return "DBNull"
        ElseIf IsAnyOf(text, "True", "False") Then
            Return "Boolean"
        ElseIf text.StartsWithChar(""""c) Then
            Return "String"

        ElseIf text.StartsWithChar("#"c) AndAlso
                text.EndsWithChar("#"c) Then
            Return "Date"
        ElseIf text.EndsWithChar("@"c) Then
            Return "Decimal"
        ElseIf text.EndsWithChar("#"c) Then
            Return "Double"
        ElseIf text.EndsWithChar("!"c) Then
            Return "Single"
        ElseIf text.EndsWithChar("&"c) Then
            ' The VB6 "&" suffix marks a 32-bit value, which is Integer in .NET. Likewise "%"
            ' below marks a 16-bit value, which is Short.
            Return "Integer"
        ElseIf text.EndsWithChar("%"c) Then
            Return "Short"
        Else
            ' Untyped numbers take the smallest fitting type: "100" gives Short, "40000" overflows
            ' Short and gives Integer, and "1.5" fails both and gives Double.
            Dim value As Short = 0
            If Short.TryParse(text, value) Then
                Return "Short"
            End If
            Dim intValue As Integer = 0
            If Integer.TryParse(text, intValue) Then
                Return "Integer"
            ElseIf Regex.IsMatch(text,
                "^[+-]?&([Hh][0-9A-Fa-f]+|[Oo][0-7]+)$") Then
                Return "Integer"
            End If
            Dim doubleValue As Double = 0
            If Double.TryParse(text, doubleValue) Then
                Return "Double"
            ElseIf text.StartsWith("new DateTime(",
                    StringComparison.Ordinal) Then
                Return "Date"
            ElseIf IsAnyOf(text, "Binary", "Random",
                    "Input", "Output", "Append", "Read",
                    "Write", "Default", "LockRead",
                    "LockWrite", "ReadWrite", "Access",
                    "Shared") Then
            ElseIf IsAnyOf(text, ")(") Then
            End If
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Maps a VB6 project item kind to the default .NET base type. DataEnvironment and any kind not
    ''' listed give Nothing.
    ''' </summary>
    Public Function GetNetBaseClass(itemKind As ProjectItemKind) As Type
        Select Case itemKind
            Case ProjectItemKind.Form
                Return DefaultFormType
            Case ProjectItemKind.MDIForm
                Return DefaultMdiFormType
            Case ProjectItemKind.UserControl
                Return DefaultUserControlType
            Case ProjectItemKind.DataEnvironment
                Return Nothing
            Case ProjectItemKind.PropertyPage
                Return DefaultPropertyPageType
            Case ProjectItemKind.UserDocument
                Return DefaultUserDocumentType
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Builds a relative path by walking up from dirPath one folder at a time, adding "..\" per
    ''' step. Example: filePath "C:\a\b\c.txt" with dirPath "C:\a\d\" trims the dirPath to "C:\a\d",
    ''' which fails the prefix test. It then moves up to "C:\a", which matches, and returns
    ''' "..\b\c.txt".
    ''' </summary>
    Public Function GetRelativePath(filePath As String, dirPath As String) _
            As String
        If String.IsNullOrEmpty(filePath) OrElse
                String.IsNullOrEmpty(dirPath) Then
            ' An empty string is rejected in the same way as a null one.
            Throw New NullReferenceException()
        End If

        If _re_GetRelativePath.IsMatch(filePath) OrElse
                _re_GetRelativePath.IsMatch(dirPath) Then
            Throw New ArgumentException(
                    "Argumentos não podem conter os nomes de diretório " &
                    """."" ou ""..""")
        End If

        ' A rooted path cannot be made relative to an unrooted one, or the reverse.
        If Path.IsPathRooted(filePath) <> Path.IsPathRooted(dirPath) Then
            Throw New ArgumentException(
                    "Um argumento inicia com letra de drive, " &
                    "mas o outro não")
        End If

        Dim relativePath As String = String.Empty
        ' The trailing separator is removed so that the prefix test below can append exactly one
        ' separator.
        If dirPath.EndsWithChar(Path.DirectorySeparatorChar) Then dirPath = dirPath.Remove(dirPath.Length - 1)
        Do
            ' The relative path goes into .vbproj files, so it is written with "\" separators.
            If filePath.IndexOf(dirPath & Path.DirectorySeparatorChar, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                Return relativePath & filePath.Substring(dirPath.Length + 1).Replace(Path.DirectorySeparatorChar, "\"c)
            End If
            relativePath &= "..\"
            dirPath = Path.GetDirectoryName(dirPath)
        Loop While Not (String.IsNullOrEmpty(dirPath) OrElse
            (Path.IsPathRooted(dirPath) AndAlso
            (dirPath.Length <= 3)))

        ' No shared ancestor was found below the drive root, so the absolute filePath is returned
        ' unchanged.
        Return filePath
    End Function

    Friend Function GetRemarkPrefix() As Char
        ' The single quote is the VB comment marker that opens generated remarks.
        Return "'"c
    End Function

    ''' <summary>
    ''' Shrinks the builder's capacity to its length before returning the text, which releases the
    ''' unused buffer space.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetSBString(sb As StringBuilder) As String
        sb.Capacity = sb.Length
        Return sb.ToString()
    End Function

    Public Function GetTwipsPerPixelsX() As Double
        ' Converting one pixel gives the number of twips per pixel on the horizontal axis.
        Return SupportMethods.PixelsToTwipsX(1.0)
    End Function

    Public Function GetTwipsPerPixelsY() As Double
        Return SupportMethods.PixelsToTwipsY(1.0)
    End Function

    ''' <summary>
    ''' Maps a type library namespace alias to the library name that ParseAssembly registered for
    ''' it. Names without an alias are returned unchanged.
    ''' </summary>
    Public Function GetTypeLibraryNamespace(libName As String) As String
        Dim alternateName As String = Nothing
        If _alternateTypeLibraryNames.TryGetValue(libName, alternateName) Then
            libName = alternateName
        End If
        Return libName
    End Function

    ''' <summary>
    ''' Collects every registered type whose VB6 type name starts with the library name or with its
    ''' mapped namespace. For example, a TypeName "ADODB.Recordset" matches libName "ADODB".
    ''' </summary>
    Public Function GetTypesInLibrary(libName As String) As Type()
        Dim result As New List(Of Type)
        Dim libNamespace As String = GetTypeLibraryNamespace(libName)
        For Each kvp In VB6ObjectAttributes
            If IsAnyOf(kvp.Value.TypeName.Split("."c)(0), libName, libNamespace) Then
                result.Add(kvp.Key)
            End If
        Next
        Return result.ToArray()
    End Function

    Friend Function GetVBMTAppDataPath() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VB Migration Tool")
    End Function

    ''' <summary>
    ''' Guesses the item kind from files on disk. A ".vb" file with a sibling ".Designer.vb" file is
    ''' a Form, or a UserControl if the designer inherits from UserControl. A ".xaml" file is a
    ''' Form, or a UserControl if its root element is UserControl. Anything else stays Class.
    ''' </summary>
    Public Function GuessProjectItemKind(fileName As String) As ProjectItemKind
        Dim itemKind As ProjectItemKind = ProjectItemKind.Class
        If EndsWithAnyOf(fileName, ".vb") Then
            Dim designerFile As String = Path.ChangeExtension(fileName,
                ".Designer.vb")
            If File.Exists(designerFile) Then
                itemKind = ProjectItemKind.Form
                ' The pattern requires the Inherits clause to end with CRLF, so a designer file
                ' with bare LF line endings is classified as Form.
                If Regex.IsMatch(ReadTextFile(designerFile, False),
                        "Inherits System\.Windows\.Forms\.UserControl\s*\r\n",
                        RegexOptions.IgnoreCase) Then
                    itemKind = ProjectItemKind.UserControl
                End If
            End If
            Return itemKind

        ElseIf EndsWithAnyOf(fileName, ".xaml") Then
            itemKind = ProjectItemKind.Form
            If Regex.IsMatch(ReadTextFile(fileName, False),
                    "<UserControl\s+x:Class=""",
                    RegexOptions.IgnoreCase) Then
                itemKind = ProjectItemKind.UserControl
            End If
        End If
        Return itemKind
    End Function

    ''' <summary>
    ''' Converts a numeric host data-type code to a VB6 type name, returning Nothing for codes that
    ''' have no VB6 declaration type. Unknown codes fall back to "String".
    ''' </summary>
    Public Function HostDataTypeToVB6DataType(dataType As Integer) As String
        ' Clears the &H2000 bit so that flagged and unflagged codes map the same way. For example,
        ' &H2008 becomes 8 and gives "String".
        dataType = dataType And Not &H2000
        Select Case dataType
            Case 0
                Return Nothing
            Case 1
                Return Nothing
            Case 2
                Return "Integer"
            Case 3
                Return "Long"
            Case 4
                Return "Single"
            Case 5
                Return "Double"
            Case 6
                Return "Currency"
            Case 7
                Return "Date"
            Case 8
                Return "String"
            Case 9
                Return "Object"
            Case 10
                Return Nothing
            Case 11
                Return "Boolean"
            Case 12
                Return "Variant"
            Case 13
                Return Nothing
            Case 14
                Return "Currency"
            Case 17
                Return "Byte"
            Case 36
                Return Nothing
            Case Else
                If VB6SpecialMethods.ConditionalBreak(0) Then
                    Debugger.Break()
                End If
                Return "String"
        End Select
    End Function

    ''' <summary>
    ''' True for lines that must come before the class header. The \b after the keyword stops
    ''' "Optional" from matching "Option".
    ''' </summary>
    Public Function IsBeforeClassHeaderCode(text As String) As Boolean
        Return Regex.IsMatch(text, "^(Option|Imports)\b",
                RegexOptions.IgnoreCase)
    End Function

    Public Function IsColorType(typeName As String) As Boolean
        Return IsAnyOf(typeName,
                    "System.Drawing.Color", "System.Windows.Media.Color")
    End Function

    ''' <summary>
    ''' A Nothing type is not a color.
    ''' </summary>
    Public Function IsColorType(type As Type) As Boolean
        Return type IsNot Nothing AndAlso IsColorType(type.FullName)
    End Function

    ''' <summary>
    ''' Walks up the base-type chain comparing full names with baseTypeName. The loop ends once it
    ''' reaches Types.Object, so Object itself is never compared.
    ''' </summary>
    Public Function IsDerivedClass(type As Type, baseTypeName As String) As Boolean
        Do
            Select Case type.FullName
                Case baseTypeName
                    Return True
                Case Else
                    type = type.BaseType
            End Select
        Loop Until type Is Types.Object
        Return False
    End Function

    ''' <summary>
    ''' Partially translated libraries are decided by the flag alone. Other names are known when
    ''' they equal the first segment of some registered VB6 type name.
    ''' </summary>
    Public Function IsKnownTypeLibrary(libName As String,
            includePartiallyTranslatedLibraries As Boolean) As Boolean
        If IsPartiallyTranslatedTypeLibrary(libName) Then
            Return includePartiallyTranslatedLibraries
        End If
        For Each kvp In VB6ObjectAttributes
            Dim typeLibraryName As String =
                kvp.Value.TypeName.Split("."c)(0)
            If IsAnyOf(libName, typeLibraryName) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A library counts as partially translated when any registered attribute names it in its
    ''' TypeLibrary property.
    ''' </summary>
    Public Function IsPartiallyTranslatedTypeLibrary(libName As String) As Boolean
        For Each kvp In VB6ObjectAttributes
            If IsAnyOf(kvp.Value.TypeLibrary, libName) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' These are the literal and constant names that the translated code uses for VB6 special
    ''' values.
    ''' </summary>
    Public Function IsSpecialConstant(text As String) As Boolean
        Return IsAnyOf(text, "Nothing", "Empty6", "Null6",
            "MissingValue6", "MissingEmpty6", "MissingNull6",
            "DBNull.Value", "EmptyDate6", "vbNullString")
    End Function

    ''' <summary>
    ''' Decodes the image, makes maskColor transparent and re-encodes the result as PNG. Any
    ''' failure, such as bytes that are not a readable image, returns the original bytes unchanged.
    ''' </summary>
    Friend Function MakeTransparentBitmapResource(bytes() As Byte,
            maskColor As Color) As Byte()

        Try
            Using mi As New MemoryStream(bytes)
                Using bi As New Bitmap(mi)
                    Using ms As New MemoryStream
                        bi.MakeTransparent(maskColor)
                        bi.Save(ms, ImageFormat.Png)
                        Return ms.ToArray()
                    End Using
                End Using
            End Using
        Catch
            Return bytes
        End Try

    End Function

    ''' <summary>
    ''' Loads each DLL found under the folder and passes it to ParseAssembly. A type-load failure is
    ''' traced along with every loader message, and any other exception is ignored, so one bad file
    ''' never stops the scan of the rest.
    ''' </summary>
    Private Sub ParseAssembliesInFolder(folderPath As String, Optional recurse As Boolean = False,
            Optional searchPattern As String = Nothing)

        Dim dllSearchOption As SearchOption =
                If(recurse, SearchOption.AllDirectories,
                        SearchOption.TopDirectoryOnly)

        For Each fileName As String In
                GetDllList(folderPath, dllSearchOption, searchPattern)
            Try
                ParseAssembly(AssemblyLoader.LoadFile(fileName, True, False))
            Catch ex As ReflectionTypeLoadException
                DebugHelpers.Trace("Não foi possível carregar o assembly {0}", fileName)
                For Each ex2 As Exception In ex.LoaderExceptions
                    DebugHelpers.Trace("   {0}", ex2.Message)
                Next
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Parses a folder unless an earlier call already covered it. _dllSearchPaths maps the
    ''' lower-cased folder to whether that scan included subfolders. Example: ("C:\Libs", False)
    ''' records False. A later ("c:\libs", True) finds False, removes the entry, records True and
    ''' rescans recursively. A third ("C:\LIBS", False) then returns at once.
    ''' </summary>
    Public Sub ParseAssembliesInFolders(folderName As String,
            Optional recurse As Boolean = False,
            Optional searchPattern As String = Nothing)

        ' Make sure that the same folder is never parsed twice
        ' without or with sub-folders:
        folderName = folderName.ToLower()
        Dim searchSubfolders As Boolean = False
        ' Only scans without a search pattern are recorded. A patterned scan of a recorded folder
        ' is still skipped when the recorded entry already covers it.
        Dim onlyCustomAssemblies As Boolean =
                String.IsNullOrEmpty(searchPattern)

        If _dllSearchPaths.TryGetValue(folderName, searchSubfolders) Then
            ' The folder was previously processed
            If searchSubfolders OrElse searchSubfolders = recurse Then
                ' it is not the case of searching without subfolders
                ' after a search with subfolders, `cause the 1st case
                ' already included the scond one
                Return

            ElseIf onlyCustomAssemblies Then
                ' Remove the entry, forcing a reprocessing
                _dllSearchPaths.Remove(folderName)
            End If
        End If

        ' Don't add to list unless there is no search pattern
        If onlyCustomAssemblies Then
            _dllSearchPaths.Add(folderName, recurse)
        End If

        ParseAssembliesInFolder(folderName, recurse, searchPattern)

    End Sub

    ''' <summary>
    ''' Registers what a support library declares: VB6 object attributes, type mappings, control
    ''' supports, special rules and extender data, and then the COM type libraries it references. An
    ''' assembly is handled only once; later calls with it return after resetting the default types.
    ''' </summary>
    Friend Sub ParseAssembly(asm As Assembly)
        If asm IsNot Nothing Then
            ' Reset default types every time a library is added
            SetDefaultObjectTypes()

            ' Don't add the same assembly twice.
            If _parsedAssemblies.Contains(asm) Then Return
            _parsedAssemblies.Add(asm)

            ' Don't add other types if it is not an 
            ' VBLibrary's support library
            If GetCustomAttribute(Of VB6SupportLibraryAttribute)(asm) Is Nothing Then Return
            ' The rest runs only for assemblies marked with VB6SupportLibraryAttribute.
            Dim asmTypes As Type() = GetAssemblyTypes(asm, True)
            For Each tt As Type In asmTypes
                Dim ca As VB6ObjectAttribute = _
                         GetCustomAttribute(Of VB6ObjectAttribute)(tt)
                If ca IsNot Nothing Then ' Not all types have to have the attr.
                    ' Give priority to classes defined within ADO library
                    If tt.FullName.StartsWith("ADOLibrary.", StringComparison.Ordinal) Then
                        ' The +10 lets ADO library types win over same-named types from other
                        ' libraries when duplicates are resolved below.
                        ca.Priority += 10
                    End If

                    Dim dupType As Type = Nothing
                    Dim dup As VB6ObjectAttribute = _
                            FindVB6ObjectAttribute(ca.TypeName, dupType, False)
                    If dup IsNot Nothing Then
                        ' The higher priority replaces the existing registration and its
                        ' mapped-type entry. On a tie the earlier registration stays and this
                        ' attribute is dropped. Example: an existing entry with priority 0 loses
                        ' to an ADOLibrary type at 0 + 10.
                        If ca.Priority > dup.Priority Then
                            ' Remove the current type (the typelib one)
                            ' in favor of the support library.
                            VB6ObjectAttributes.Remove(dupType)
                            If dup.MappingType IsNot Nothing AndAlso
                                    VB6MappedTypes.ContainsKey(dup.TypeName) Then
                                VB6MappedTypes.Remove(dup.TypeName)
                            End If
                        Else
                            ca = Nothing
                        End If
                    End If
                End If

                If ca IsNot Nothing Then
                    VB6ObjectAttributes.Add(tt, ca)
                    ' Use a name alias to set the original namespace when
                    ' referring to types in this (partially translated) library
                    '' this is necessary to avoid ambiguity between namespace
                    '' and class name
                    If Not String.IsNullOrEmpty(ca.TypeLibraryNamespace) Then
                        ' The first segment of the VB6 type name is the library name, so
                        ' "Lib.Class" gives "Lib". The first alias registered for a namespace is
                        ' kept.
                        Dim libName As String = ca.TypeName.Split("."c)(0)
                        If Not IsAnyOf(ca.TypeLibraryNamespace, libName) AndAlso
                                Not _alternateTypeLibraryNames.ContainsKey(ca.TypeLibraryNamespace) Then
                            _alternateTypeLibraryNames.Add(ca.TypeLibraryNamespace, libName)
                        End If
                    End If

                    If ca.MappingType IsNot Nothing Then
                        Dim mappingTypeName As String =
                                DropLibraryNamespace(ca.MappingType.FullName.Replace("+"c, "."c))
                        VB6MappedTypes.Add(ca.TypeName, mappingTypeName)
                    End If
                End If

                Dim controlSupportAttrs As VB6ControlSupportAttribute() =
                    GetCustomAttributes(Of VB6ControlSupportAttribute)(tt)
                If controlSupportAttrs IsNot Nothing AndAlso
                        Types.VB6ObjectSupportBase.IsAssignableFrom(tt) Then
                    For Each controlSupportAttr As VB6ControlSupportAttribute In controlSupportAttrs
                        If Not VB6ControlSupportTypes.ContainsKey(controlSupportAttr.Type) Then
                            VB6ControlSupportTypes.Add(controlSupportAttr.Type, tt)
                        End If
                    Next
                End If

                If tt.IsSubclassOf(Types.SpecialRuleBase) Then
                    Dim rule As SpecialRuleBase =
                        CType(Activator.CreateInstance(tt), SpecialRuleBase)
                    SpecialRulesManager.SpecialRules.Add(rule)
                End If

                ' Every type goes to the extender manager, whether or not it carries a VB6
                ' attribute.
                ExtenderManager.ParseType(tt)
            Next

            '   Now fetch the typelib names referenced by this library.
            For Each reference As AssemblyName In
                    asm.GetReferencedAssemblies()
                '   Save the names of the referenced assemblies, so that
                '   I'll be able to resolve type libraries namespaces
                '   that might be needed by COM objects:
                Dim refName As String = reference.Name
                ' The key check strips "Interop." first, so a library referenced both through an
                ' interop assembly and directly is stored only once. For example, "Interop.MSXML2"
                ' is stored as "MSXML2".
                If (Not IsFrameworkName(refName, False)) AndAlso
                        (Not IsLibraryName(refName)) AndAlso
                        (Not ReferencedCOMTypeLibs.
                                ContainsKey(If(refName.StartsWith("Interop.", StringComparison.Ordinal), refName.Substring(8), refName))) Then
                    '   Remove the common 'Interop.' prefix
                    If refName.StartsWith(
                            "Interop.", StringComparison.Ordinal) Then
                        refName = refName.Substring(8)
                    End If
                    ReferencedCOMTypeLibs.Add(refName, reference)
                End If
            Next

            ' Defined the default object types, used when
            ' the original type name cannot be found
            ExternalObjectsHelpers.SetDefaultObjectTypes()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the line's indentation, adds the warning remark for the API and function names, and
    ''' then appends the whole match, which itself begins with that indentation.
    ''' </summary>
    Private Function PostProcessApiImproperlyUsed(m As Match) As String
        Dim remark As String = VBWarning.GetRemarkText(Nothing, VB6WarningID.MSG900_Conversion6, 0,
                m.Groups("api").Value, m.Groups("fun").Value)
        Return m.Groups("tab").Value & remark & m.Value

    End Function

    Public Function PostProcessCode(text As String, context As VBSymbol,
           Optional isHiddenFile As Boolean = False,
           Optional isDesignerCode As Boolean = False) As String

        ' Convert between ARGB colors and OLE ones (both were used in VB6)
        If Not isHiddenFile Then
            GCCollect(1)
            Dim evaluator As MatchEvaluator
            ' Designer code needs fully qualified colors, so it uses the evaluator that adds the
            ' "System.Drawing." prefix.
            If isDesignerCode Then evaluator = AddressOf PostProcessReplaceColorDesigner Else evaluator = AddressOf PostProcessReplaceColor2
            If Regex.IsMatch(text, "\bToOleColor6\b", RegexOptions.IgnoreCase) Then
                ' Comparisons against a VB6 color constant become Equals calls. For example, "If
                ' ToOleColor6(c) <> vbRed Then" becomes "If Not c.Equals(<translated color>)
                ' Then". Comparisons with other values are left unchanged. The second pattern
                ' covers the constant on the left after If, ElseIf, While or Until.
                text = Regex.Replace(text, "\bToOleColor6\((?<arg1>\S+?)\)(?>\s*)(?<op>=|<>)(?>\s*)(?<arg2>\S+)",
                    AddressOf PostProcessReplaceColor1, RegexOptions.IgnoreCase)
                text = Regex.Replace(text, "\b(?<=(If|ElseIf|While|Until)\s+)(?<arg2>\S+)(?>\s*)(?<op>=|<>)(?>\s*)ToOleColor6\((?<arg1>\S+?)\)",
                    AddressOf PostProcessReplaceColor1, RegexOptions.IgnoreCase)
            End If
            If Regex.IsMatch(text, "\bFromOleColor6\b", RegexOptions.IgnoreCase) Then
                text = Regex.Replace(text, "\bFromOleColor6\((?<arg>.+?)\)", evaluator, RegexOptions.IgnoreCase)
                ' The lazy group in the first pattern stops at the first closing parenthesis, so
                ' "FromOleColor6(CInt(x))" is captured as "CInt(x". This pattern exposes x itself
                ' for translation.
                text = Regex.Replace(text, "\bFromOleColor6\(CInt\((?<arg>.+?)\)\)", evaluator, RegexOptions.IgnoreCase)
            End If

            text = Regex.Replace(text, "VBRUN\.FormWindowStateConstants.vb(?<val>Normal|Maximized|Minimized)",
            "FormWindowState.${val}", RegexOptions.IgnoreCase)

            GCCollect(1)
            ' This must run before the single-character replacement. Otherwise Chr6(13) and
            ' Chr6(10) would each become separate ControlChars.Cr and ControlChars.Lf values.
            text = Regex.Replace(text, "\bChrW?6\(13\)(?>\s*)[+&](?>\s*)ChrW?6\(10\)", "ControlChars.CrLf", RegexOptions.IgnoreCase)
            ' Replace Chr6()/ChrW() calls with numeric arguments
            text = Regex.Replace(text, "\b(?<fn>ChrW|Chr6)\((?<nn>\d+)\)", AddressOf PostProcessReplaceChar, RegexOptions.IgnoreCase)

            ' Use modified enum in ADO type library
            text = Regex.Replace(text, "\bADODB.DataTypeEnum.adDBFileTime\b", "ADODB_DataTypeEnum_adDBFileTime", RegexOptions.IgnoreCase)

            ' Collapses an If/Else whose two branches hold the same single statement, with
            ' optional comment lines, into that statement at the If's indentation. For example,
            ' "If x Then / y = 1 / Else / y = 1 / End If" becomes "y = 1".
            text = Regex.Replace(text, "(?<=\n)(?<indent>(?>[ \t]*))\bIf\s.+ Then\b\s*\n(\s+'.+\n)*\s+(?<body>.+)\b\s*\r?\n\s+Else\b\s*\n(\s+'.+\n)*\s+\k<body>\b\s*\r?\n\s+End If\b\s*\n",
                "${indent}${body}" & vbCrLf,
                RegexOptions.IgnoreCase)
            ' A Return or Exit that comes directly before End Sub/Function/Get/Set is dropped,
            ' together with any blank lines between.
            text = Regex.Replace(text, "(?<=\n)(?>[ \t]*)(Return|Exit[ \t]+(Sub|Function|Property))[ \t]*\r?\n(?<body>([ \t]*\r?\n)*(?>[ \t]*)(End[ \t]+(Sub|Function|Get|Set))[ \t]*\r?\n)",
                "${body}",
                RegexOptions.IgnoreCase)

            ' Fills an omitted first argument, so that "Dir6(, attr)" becomes "Dir6("", attr)".
            text = Regex.Replace(text, "\bDir6\(\s*,", "Dir6("""",", RegexOptions.IgnoreCase)

            'Parameterless Controls Property
            text = Regex.Replace(text, "\bScreen6\.ActiveForm\.Controls\b", "${0}6")

            ' Workaround for the complex code generated to fix handling
            ' of width or height of UserControl/UserDocument/PropertyPage
            If context.Kind = kind.UserControl OrElse
                    context.Kind = kind.UserDocument OrElse
                    context.Kind = kind.PropertyPage Then
                If Not isDesignerCode Then
                    ' Size references on the item itself are redirected to the twips-based
                    ' members, but only outside designer code.
                    text = Regex.Replace(text, "\b(MyBase|Me)\.(?<fn>Width|Height)6?\b", "${fn}Twips", RegexOptions.IgnoreCase)
                End If
            End If

            ' Workaround for the complex code generated to fix handling
            ' of Left$(w, i) in many API calls returning StringBuilder
            If Regex.IsMatch(text, ",(?>\s*)(GetAtomName|GetCalendarInfo|GetClassName|GetClipboardFormatName|GetConsoleTitle|GetCurrencyFormat|GetCurrentDirectory|GetDateFormat|GetDeviceDriverBaseName|GetDeviceDriverFileName|GetEnvironmentVariable|GetFullPathName|GetKeyNameText|GetLocaleInfo|GetLogicalDriveStrings|GetLongPathName|GetMappedFileName|GetMenuString|GetModuleBaseName|GetModuleFileName|GetModuleFileNameEx|GetPrivateProfileSection|GetPrivateProfileSectionNames|GetPrivateProfileString|GetProfileSection|GetProfileString|GetShortPathName|GetStateText|GetSystemDirectory|GetWindowsDirectory|GetTempPath|GetWindowModuleFileName|GetWindowsDirectory|GetWindowText|GlobalGetAtomName|SQLGetPrivateProfileString|VerLanguageName)[AW]?\(", RegexOptions.IgnoreCase) Then
                ' Flags a line where Left takes a variable as its first argument and the same
                ' variable is also passed to one of these APIs. The warning is inserted before the
                ' line.
                text = Regex.Replace(text, "(?<=\n)(?<tab>[ \t]*).+(?<fun>\b(VB\.)?Left)\((?<var>[^,]+),\s*(?<api>(GetAtomName|GetCalendarInfo|GetClassName|GetClipboardFormatName|GetConsoleTitle|GetCurrencyFormat|GetCurrentDirectory|GetDateFormat|GetDeviceDriverBaseName|GetDeviceDriverFileName|GetEnvironmentVariable|GetFullPathName|GetKeyNameText|GetLocaleInfo|GetLogicalDriveStrings|GetLongPathName|GetMappedFileName|GetMenuString|GetModuleBaseName|GetModuleFileName|GetModuleFileNameEx|GetPrivateProfileSection|GetPrivateProfileSectionNames|GetPrivateProfileString|GetProfileSection|GetProfileString|GetShortPathName|GetStateText|GetSystemDirectory|GetWindowsDirectory|GetTempPath|GetWindowModuleFileName|GetWindowsDirectory|GetWindowText|GlobalGetAtomName|SQLGetPrivateProfileString|VerLanguageName)[AW]?)\((.+,\s*)?\k<var>\b",
                    AddressOf PostProcessApiImproperlyUsed, RegexOptions.IgnoreCase)
            End If
        End If

        ' Remove excess of empty lines
        text = Regex.Replace(text, "\r\n\s*\r\n\s*\r\n", vbCrLf & vbCrLf)
        ' Because \s* also spans line breaks, each run of blank or whitespace-only lines shrinks
        ' to one empty line. The match ends at the last line break, so the next line keeps its
        ' indentation.
        text = Regex.Replace(text, "\r\n\s*\r\n", vbCrLf & vbCrLf)

        GCCollect(1)

        Do While context IsNot Nothing
            For Each pragma As VBPragma In context.Pragmas
                If pragma.Name = "postprocess" AndAlso
                        isHiddenFile = pragma.GetBooleanArgument(3) Then
                    text = ProcessCode(text, pragma)
                End If
            Next
            context = context.Parent
        Loop
        Return text

    End Function

    ''' <summary>
    ''' Named control characters replace their numeric codes. Any other code keeps a numeric call: a
    ''' Chr6 source becomes Chr and a ChrW source stays ChrW. For example, "Chr6(200)" gives
    ''' "Chr(200)".
    ''' </summary>
    Private Function PostProcessReplaceChar(ma As Match) As String
        Dim charCode As Integer = CInt(ma.Groups("nn").Value)
        Select Case charCode
            Case 8 ' ControlChars.Back
                Return "ControlChars.Back"
            Case 9 ' ControlChars.Tab
                Return "ControlChars.Tab"
            Case 10 ' ControlChars.Lf
                Return "ControlChars.Lf"
            Case 11 ' ControlChars.VerticalTab
                Return "ControlChars.VerticalTab"
            Case 12 ' ControlChars.FormFeed
                Return "ControlChars.FormFeed"
            Case 13 ' ControlChars.Cr
                Return "ControlChars.Cr"
            Case 34 ' ControlChars.Quote
                Return "ControlChars.Quote"
            Case Else

                Dim chrFunctionName As String =
                        If(ma.Groups("fn").Value.ContainsChar("6"c),
                        "Chr", "ChrW")
                Return OutputCode.FormatCode("§0(§1)", chrFunctionName, charCode)
        End Select

    End Function

    ''' <summary>
    ''' Returns the match unchanged when arg2 is not a VB6 color constant, so ordinary comparisons
    ''' survive.
    ''' </summary>
    Private Function PostProcessReplaceColor1(ma As Match) As String
        Dim color As String = TranslateVB6ColorConstant(ma.Groups("arg2").Value)
        If Not String.IsNullOrEmpty(color) Then
            Return OutputCode.FormatCode("§0§1.Equals(§2)",
                    If(ma.Groups("op").Value = "<>",
                    "Not ", String.Empty),
                    ma.Groups("arg1").Value, color)
        Else
            Return ma.Value

        End If
    End Function

    ''' <summary>
    ''' Replaces the whole FromOleColor6 call with the translated constant when there is one.
    ''' </summary>
    Private Function PostProcessReplaceColor2(ma As Match) As String
        Dim color As String = TranslateVB6ColorConstant(ma.Groups("arg").Value)
        If Not String.IsNullOrEmpty(color) Then
            Return color
        Else
            Return ma.Value
        End If
    End Function

    Private Function PostProcessReplaceColorDesigner(ma As Match) As String
        Dim color As String = TranslateVB6ColorConstant(ma.Groups("arg").Value)
        If Not String.IsNullOrEmpty(color) Then
            Return "System.Drawing." & color
        Else
            Return ma.Value
        End If
    End Function

    Public Function PreProcessCode(text As String, prjItem As VBProjectItem) As String
        For Each pragma As VBPragma In prjItem.PreProcessPragmas
            text = ProcessCode(text, pragma)
        Next pragma
        For Each pragma As VBPragma In prjItem.Project.PreparsedPragmas
            text = ProcessCode(text, pragma)
        Next pragma
        Return text
    End Function

    Public Function ProcessCode(text As String, pragma As VBPragma) As String
        GCCollect(2)
        ' These module fields carry the pattern to ProcessCodeRegion, which as a MatchEvaluator
        ' receives only the match. They must be set before the region replacement starts, and each
        ' call overwrites them.
        _searchPattern = pragma.Arguments(0)
        _replacePattern = RegexUnescape(pragma.Arguments(1))
        _replaceOptions = If(pragma.GetBooleanArgument(2),
                RegexOptions.IgnoreCase, RegexOptions.None)
        Dim regionPattern As String = pragma.Arguments(4)
        ' With no region pattern, the replacement is applied to the whole text.
        If regionPattern.Length = 0 Then
            Return Regex.Replace(text, _searchPattern, _replacePattern, _replaceOptions)
        Else
            ' Apply the replacement only within the regions matched
            ' by the region pattern, treating multiple lines as one
            Return Regex.Replace(text, regionPattern, AddressOf ProcessCodeRegion, _replaceOptions Or RegexOptions.Singleline)
        End If

    End Function

    Private Function ProcessCodeRegion(m As Match) As String
        Return Regex.Replace(m.Value, _searchPattern, _replacePattern, _replaceOptions)

    End Function

End Module
