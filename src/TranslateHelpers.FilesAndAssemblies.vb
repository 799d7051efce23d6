Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports VBLibrary
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Partial Public Module TranslateHelpers

    ''' <summary>
    ''' Returns the VB.NET equivalent of a named type without the main namespace prefix
    ''' </summary>
    Public Function ConvertTypeNameToVBNetTypeName(typeName As String) As String
        ' An unresolved name falls through to the VB6 attribute search below, but only when it
        ' contains no dot.
        Dim type As Type = ConvertTypeNameToNetType(typeName, Nothing, False)

        If type IsNot Nothing Then
            ' typeName is reassigned here, so when no case below matches, the namespace-trimmed
            ' full name with nested "+" turned into "." is what gets returned.
            typeName = DropLibraryNamespace(type.FullName).Replace("+"c, "."c)
            If type.FullName.StartsWith("System.", StringComparison.Ordinal) Then
                ' Example: "System.Int32[]" gives shortName "Int32[]", which the cases below turn
                ' into "Integer()".
                Dim shortName As String = typeName.Substring("System.".Length)
                Select Case shortName
                    Case "Int16()", "Int16[]"
                        Return "Short()"
                    Case "Int32()", "Int32[]"
                        Return "Integer()"
                    Case "DateTime()", "DateTime[]"
                        Return "Date()"

                    ' Both the VB "()" and the CLR "[]" array spellings are accepted, and either
                    ' way the result uses "()".
                    Case "Boolean()", "Single()", "Double()", "Decimal()", "String()", "Object()", "Byte()"
                        Return shortName
                    Case "Boolean[]", "Single[]", "Double[]", "Decimal[]", "String[]", "Object[]", "Byte[]"
                        Return shortName.Replace("[]", "()")

                    Case "Int16"
                        Return "Short"
                    Case "Int32"
                        Return "Integer"
                    Case "DateTime"
                        Return "Date"
                    ' Any other System type, such as a collection class, matches no case and keeps
                    ' its dotted name.
                    Case "Boolean", "Single", "Double", "Decimal", "String", "Object", "Byte"
                        Return shortName
                End Select
            End If
        ElseIf Not typeName.ContainsChar("."c) Then

            ' Only entries whose key type lives in the executing assembly or in the Form type's
            ' assembly are considered, and the last dotted segment of the attribute's TypeName is
            ' compared with the short name.
            For Each pair In VB6ObjectAttributes
                Dim equivalentType As Type = pair.Key
                If equivalentType.Assembly Is Assembly.GetExecutingAssembly OrElse equivalentType.Assembly Is Types.Form.Assembly Then
                    Dim s As String() = pair.Value.TypeName.Split("."c)
                    If typeName.IsAnyOf(s(s.Length - 1)) Then
                        ' Use VB6TranslateAttribute on each class
                        Dim translateAttr As VB6TranslateAttribute = GetCustomAttribute(Of VB6TranslateAttribute)(equivalentType)
                        ' A matching entry without a VB6TranslateAttribute does not end the loop;
                        ' later entries are still tried.
                        If translateAttr IsNot Nothing Then
                            Return translateAttr.MemberName
                        End If
                    End If
                End If
            Next
        End If

        ' Reached when no mapping applies, returning either the input or the trimmed full name.
        Return typeName
    End Function

    ''' <summary>
    ''' Deletes a directory and all its contents returning False if unable
    ''' </summary>
    ''' <param name="dirName">The fully-qualified path of the directory to be deleted</param>
    ''' <param name="keepFolder">Optional boolean flag to keep the directory and only
    ''' delete its contents (True) or delete the whole folder (False by default)</param>
    ''' <param name="maxAttempts">An optional value indicating how many times this function
    ''' should be recursively called, waiting half a second between attempts after the
    ''' initial one. This is because the IDE may still have locks on some of the files.</param>
    Public Function DirectoryDelete(dirName As String, Optional keepFolder As Boolean = False, Optional maxAttempts As Integer = 1) As Boolean
        ' Set when any file or subfolder fails; subfolders are deleted with the default arguments,
        ' so each gets one attempt and is removed entirely.
        Dim mustRetry As Boolean = False

        Try
            If Directory.Exists(dirName) Then
                For Each fileName As String In Directory.GetFiles(dirName)
                    If Not FileDelete(fileName) Then
                        mustRetry = True
                    End If
                Next
                For Each folderName As String In Directory.GetDirectories(dirName)
                    If Not DirectoryDelete(folderName) Then
                        mustRetry = True
                    End If
                Next
                ' Example: maxAttempts 3 allows up to three passes with two 500 ms pauses, and the
                ' last pass decides the result.
                If mustRetry AndAlso maxAttempts > 1 Then
                    Thread.Sleep(500)
                    Return DirectoryDelete(dirName, keepFolder, maxAttempts - 1)
                End If
                ' Directory.Delete is not recursive, so on the final attempt leftover contents
                ' make it throw and the Catch returns False; with keepFolder True the result is
                ' Not mustRetry instead. A missing directory yields True.
                If Not keepFolder Then
                    Directory.Delete(dirName)
                End If
            End If
            Return Not mustRetry
        Catch ex As Exception
            ' Exceptions from GetFiles, GetDirectories or Directory.Delete are all reported as
            ' False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The namespace is removed only when followed by a dot at the very start, compared ordinally;
    ''' the bare namespace name alone comes back unchanged.
    ''' </summary>
    Public Function DropLibraryNamespace(typename As String) As String
        If typename.StartsWith(LibraryNamespace & "."c, StringComparison.Ordinal) Then
            Return typename.Substring(LibraryNamespace.Length + 1)
        End If

        Return typename
    End Function

    ''' <summary>
    ''' Removes only line continuation characters in strings or comments
    ''' </summary>
    Public Function DropLineContinuationChars(text As String) As String
        ' Whitespace, an underscore, optional spaces or tabs, a CRLF and the next line's
        ' indentation collapse to one space, e.g. "a _\r\n    b" becomes "a b"; the pattern is
        ' applied across the whole text and only CRLF endings are matched.
        Return Regex.Replace(text, "\s+_[ \t]*\r\n[ \t]*", " ")
    End Function

    Public Function DropSquareBrackets(token As String) As String
        ' A fully bracketed token such as "[Name]" just loses its outer brackets.
        If token.StartsEndsWith("[", "]") Then
            Return token.Substring(1, token.Length - 2)
        ElseIf token.ContainsChar("["c) Then
            ' A qualified token such as "Lib.[Name]" becomes "Lib.Name", and a "Class" suffix
            ' after the bracket is dropped as well; if the pattern does not match, the token is
            ' returned unchanged.
            token = Regex.Replace(token, "^(?<typelib>.+\.)?\[(?<name>.+)\](Class)?$", "${typelib}${name}")
        End If

        Return token
    End Function

    Public Function DropTrailingChar(text As String) As String
        'remove trailing types from literals and identifiers
        If text.Length > 1 AndAlso Not text.StartsWithChar("#"c) AndAlso Not text.Contains("""") Then
            text = Regex.Replace(text, "(?<n>\d+)[%&#@!$]", "${n}")
        End If
        Return text
    End Function

    Public Function EmbedInBrackets(token As String) As String
        Return "[" & token & "]"
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function EmbedInQuotes(text As String, Optional omitIfEmpty As Boolean = False) As String
        text = text.FixNullString
        ' When omitIfEmpty is False, empty input still produces a pair of quotes.
        If text.Length = 0 AndAlso omitIfEmpty Then Return String.Empty

        ' Embedded quotes are doubled per VB literal rules, so He said "hi" becomes "He said
        ' ""hi""".
        text = """" & text.Replace("""", """""") & """"

        ' Control characters cannot appear inside a VB string literal, so they are spliced out as
        ' concatenations with ControlChars constants.
        If text.IndexOfAny({ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}) >= 0 Then
            ' CrLf is replaced before Cr and Lf so that a CR LF pair becomes a single
            ' ControlChars.CrLf rather than two separate constants.
            text = text.Replace(ControlChars.CrLf, """ & ControlChars.CrLf & """)
            text = text.Replace(ControlChars.Cr, """ & ControlChars.Cr & """)
            text = text.Replace(ControlChars.Lf, """ & ControlChars.Lf & """)
            text = text.Replace(ControlChars.Tab, """ & ControlChars.Tab & """)

            ' Adjacent control characters leave an empty literal between two constants, e.g. &
            ' ControlChars.Tab & "" & ControlChars.Tab, and this collapses it to a plain &.
            text = text.Replace(" & """" & ", " & ")
            ' Drops an empty literal at either end: "a" followed by CRLF first becomes "a" &
            ' ControlChars.CrLf & "", and this step trims it to "a" & ControlChars.CrLf.
            text = Regex.Replace(text, "^"""" & | & """"$", String.Empty)
        End If

        Return text
    End Function

    Public Function FileCopy(sourceFile As String, destFile As String) As Boolean
        Try
            ' An existing destination file is overwritten; any failure is reported as False.
            File.Copy(sourceFile, destFile, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FileDelete(fileName As String) As Boolean
        Try
            ' A file that does not exist counts as successfully deleted.
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FilesDelete(filePattern As String) As Boolean
        Dim result As Boolean = True

        ' Only the current working directory is searched, without subfolders; a failed deletion
        ' marks the result False but the remaining files are still attempted.
        For Each fileName As String In Directory.GetFiles(Directory.GetCurrentDirectory(), filePattern)
            If Not FileDelete(fileName) Then
                result = False
            End If
        Next

        Return result
    End Function

    Friend Function FindAssembly(asmName As String, folderName As String, Optional recurse As Boolean = False, Optional nameOnly As Boolean = False, Optional searchPattern As String = Nothing) As Assembly
        ' Blocks re-entry while a candidate assembly is being loaded below.
        If _dontRecurse Then Return Nothing

        If Not Directory.Exists(folderName) Then Return Nothing

        For Each fileName As String In GetDllList(folderName, If(recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly), searchPattern)
            ' Files inside folders whose name ends with " (REF)" are skipped.
            If Not Path.GetDirectoryName(fileName).EndsWith(" (REF)", StringComparison.Ordinal) Then
                Try
                    ' The flag is cleared in Finally, so it is reset even when loading throws or a
                    ' match returns early.
                    _dontRecurse = True
                    Dim asm As Assembly = AssemblyLoader.LoadFile(fileName, True, False)
                    ' nameOnly compares just the simple name; otherwise the full display name,
                    ' including version, culture and public key token, must match.
                    If nameOnly Then
                        If asm.GetName().Name = asmName Then
                            Return asm
                        End If
                    ElseIf asm.GetName().FullName = asmName Then
                        Return asm
                    End If
                Catch ex As Exception
                    ' Ignore file that caused exception
                Finally
                    _dontRecurse = False
                End Try
            End If
        Next

        Return Nothing
    End Function

    Friend Function FindAssemblyInKnownPaths(asmName As String, includeApplicationFolder As Boolean) As Assembly
        Dim asm As Assembly = Nothing
        ' A cached alias entry is used only when its full name equals asmName exactly.
        If AliasedTypeLibs.TryGetValue(asmName, asm) AndAlso asm IsNot Nothing AndAlso asm.GetName().FullName = asmName Then
            Return asm
        End If

        ' Try to find the assembly in the application folder
        If includeApplicationFolder Then
            ' The application folder is searched at top level only, matching on full name.
            asm = FindAssembly(asmName, My.Application.Info.DirectoryPath, False)
            If asm IsNot Nothing Then Return asm
        End If

        For Each pragma As VBPragma In AddLibraryPathPragmas
            Dim libFullPath As String = pragma.Arguments(0)
            ' Argument 0 is the folder and argument 1 the recurse flag; a value CBool cannot
            ' convert throws out of this function.
            Dim recurse As Boolean = CBool(pragma.Arguments(1))
            asm = FindAssembly(asmName, libFullPath, recurse)
            If asm IsNot Nothing Then Return asm
        Next

        ' Try to find the assembly in the reference folder matching the type library file name
        Dim typeLibs As New List(Of String)
        For Each pragma As VBPragma In ImportTypeLibPragmas.Values
            Dim typeLibPath As String = pragma.Arguments(1)
            If typeLibPath.StartsWithChar("@"c) Then
                typeLibPath = typeLibPath.Substring(1)
                If asmName.IsAnyOf(pragma.Arguments(2)) Then
                    asm = AssemblyLoader.Load(typeLibPath)
                    If asm IsNot Nothing AndAlso asmName.IsAnyOf(asm.GetName().Name, asm.GetName().FullName) Then Return asm
                End If
                ' Otherwise the path is kept for a second pass when asmName begins with the file's
                ' base name plus a comma, e.g. "MyLib.dll" for "MyLib, Version=...".
                If asmName.StartsWithAnyOf(Path.GetFileNameWithoutExtension(typeLibPath) & ",") Then
                    typeLibs.Add(typeLibPath)
                End If
            End If
        Next
        For Each dllName As String In typeLibs
            asm = AssemblyLoader.Load(dllName)
            If asm IsNot Nothing AndAlso asmName.IsAnyOf(asm.GetName().Name, asm.GetName().FullName) Then Return asm
        Next

        Return Nothing
    End Function

    ' Search the application folder and the folders defined as AddLibraryPath pragmas
    Friend Function FindFileInKnownPaths(fileName As String, includeApplicationFolder As Boolean) As String
        ' Any directory part of the input is ignored, and the bare name is also used as a search
        ' pattern.
        fileName = Path.GetFileName(fileName)

        ' Try to find the file in the application folder
        If includeApplicationFolder Then
            ' The first entry returned by GetFiles wins.
            Dim fileNames As String() = Directory.GetFiles(My.Application.Info.DirectoryPath, fileName)
            If fileNames.Length > 0 Then Return fileNames(0)
        End If

        For Each pragma As VBPragma In AddLibraryPathPragmas
            Dim libFullPath As String = pragma.Arguments(0)
            Dim recurse As Boolean = CBool(pragma.Arguments(1))
            ' Library folders that no longer exist are skipped rather than letting GetFiles throw.
            If Not Directory.Exists(libFullPath) Then Continue For
            Dim fileNames As String() = Directory.GetFiles(libFullPath, fileName, If(recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            If fileNames.Length > 0 Then Return fileNames(0)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the full path of a utility from a registry key or from default path
    ''' </summary>
    Public Function FindFrameworkUtility(exeName As String) As String
        ' Try the configured SDK path
        Dim result As String = _frameworkSdkPath
        Try
            ' The configured SDK path is tried first; exceptions such as invalid path characters
            ' are swallowed and the search continues.
            If Not String.IsNullOrEmpty(result) Then
                result = Path.Combine(result, exeName)
                If File.Exists(result) Then
                    Return result
                End If
            End If
        Catch
        End Try

        Dim programFilesPath As String = GetProgramFilesPath()
        ' Fixed SDK tool folders are probed from the newest to the oldest.
        result = Path.Combine(programFilesPath, "Microsoft SDKs\Windows\v10.0A\Bin\NETFX 4.6 Tools", exeName)
        If File.Exists(result) Then Return result
        result = Path.Combine(programFilesPath, "Microsoft SDKs\Windows\v8.1A\Bin\NETFX 4.5.1 Tools", exeName)
        If File.Exists(result) Then Return result
        result = Path.Combine(programFilesPath, "Microsoft SDKs\Windows\v8.0A\Bin\NETFX 4.0 Tools", exeName)
        If File.Exists(result) Then Return result
        result = Path.Combine(programFilesPath, "Microsoft SDKs\Windows\v7.0A\Bin\NETFX 4.0 Tools", exeName)
        If File.Exists(result) Then Return result
        result = Path.Combine(programFilesPath, "Microsoft SDKs\Windows\v7.0A\Bin", exeName)
        If File.Exists(result) Then Return result

        ' Try all SDK versions
        For hive As Integer = 1 To 2
            ' LocalMachine is searched before CurrentUser, probing the Bin folder under each SDK
            ' subkey's InstallationFolder in the order the registry lists them.
            Using key As RegistryKey = If(hive = 1, Registry.LocalMachine, Registry.CurrentUser) _
                .OpenSubKey("SOFTWARE\Microsoft\Microsoft SDKs\Windows")
                If key IsNot Nothing Then
                    For Each subKeyName As String In key.GetSubKeyNames()
                        Using sdkKey As RegistryKey = key.OpenSubKey(subKeyName)
                            If sdkKey IsNot Nothing Then
                                Dim installFolder As String = CStr(sdkKey.GetValue("InstallationFolder"))
                                If Not String.IsNullOrEmpty(installFolder) Then
                                    result = Path.Combine(installFolder, "Bin", exeName)
                                    If File.Exists(result) Then
                                        Return result
                                    End If
                                End If
                            End If
                        End Using
                    Next
                End If
            End Using
        Next

        ' Not found yields an empty string rather than Nothing.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Find visual studio's path
    ''' </summary>
    Public Function FindVisualStudioPath() As String
        Dim regKey As String
        Dim exePath As String

        Try
            exePath = _visualStudioPath
            ' The cached path is used only while the file still exists.
            If Not String.IsNullOrEmpty(exePath) AndAlso File.Exists(exePath) Then Return exePath
        Catch
        End Try

        ' Search in registry
        For v As Integer = 14 To 16
            Dim version As String = v & ".0"
            ' Visual Studio
            regKey = "SOFTWARE\Microsoft\VisualStudio\" & version
            exePath = CheckRegistryInstallDir(regKey, "devenv.exe")
            If exePath IsNot Nothing Then Return exePath
            regKey = "SOFTWARE\Wow6432Node\Microsoft\VisualStudio\" & version
            exePath = CheckRegistryInstallDir(regKey, "devenv.exe")
            If exePath IsNot Nothing Then Return exePath
            ' Visual Basic Express
            regKey = "SOFTWARE\Microsoft\VBExpress\" & version
            exePath = CheckRegistryInstallDir(regKey, "vbexpress.exe")
            If exePath IsNot Nothing Then Return exePath
            regKey = "SOFTWARE\Wow6432Node\Microsoft\VBExpress\" & version
            exePath = CheckRegistryInstallDir(regKey, "vbexpress.exe")
            If exePath IsNot Nothing Then Return exePath
        Next

        ' Try new VS 2017 method
        exePath = Path.Combine(GetProgramFilesPath, "Microsoft Visual Studio\Installer\vswhere.exe")
        If File.Exists(exePath) Then
            Dim output As String = String.Empty
            If RunExecutable(exePath, "-property installationPath", output) = 0 AndAlso Not String.IsNullOrEmpty(output) Then
                ' Line breaks are removed from the tool output before it is combined with the IDE
                ' subfolder.
                output = output.Replace(ControlChars.CrLf, String.Empty)
                exePath = Path.Combine(output, "Common7\IDE\devenv.exe")
                If File.Exists(exePath) Then
                    Return exePath
                End If
            End If
        End If

        Return String.Empty
    End Function

    Public Function GenerateRegion(name As String, contents As String) As String
        ' §0 receives the region name and §1 its contents.
        Return FormatCode("#Region ""§0""§n§n§1§n#End Region§n",
                          name, contents)
    End Function

    Private Function GetConfigFileName() As String
        Try
            ' The config file is expected beside the executing assembly; any failure gives an
            ' empty string.
            Return Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "VBMigrationTool.exe.config")
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Return the alias for a DECLARE statement from the mappings file
    ''' </summary>
    Public Function GetDeclareAlias(libName As String, methodName As String, Optional ByRef methodList As String = Nothing, Optional ByRef byrefStrings As String = Nothing) As String
        Dim xpath As String = FormatString("//declare[@name='§0']", methodName)
        ' The method name is matched against the name attribute of declare elements in
        ' _apiDeclareMappings.
        Dim node As XmlElement = CType(_apiDeclareMappings.SelectSingleNode(xpath), XmlElement)
        If node IsNot Nothing Then
            ' The pipe-separated translatesTo list is returned through methodList as a
            ' comma-separated one.
            methodList = node.GetAttribute("translatesTo").Replace("|", ", ")
            byrefStrings = node.GetAttribute("byrefStrings").FixNullString
            Return node.GetAttribute("netAlias")
        ElseIf methodName.EndsWithAnyOf("A", "W") Then
            Return GetDeclareAlias(libName, methodName.DeleteFromEnd(1), methodList, byrefStrings)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the argument of a default member call expression
    ''' </summary>
    Friend Function GetDefaultMemberArgument(text As String) As String
        ' The text must be exactly the default-member text followed by one parenthesized argument;
        ' the lazy group still reaches the final ")" because of the $ anchor.
        Dim m As Match = Regex.Match(text, "^" & Regex.Escape(GetDefaultMemberText) & "\((?<var>.+?)\)$")
        If Not m.Success Then Return Nothing
        Dim varName As String = m.Groups("var").Value
        ' The capture can span two groups: for "X(a)(b)" it is "a)(b", where the count drops below
        ' zero and Nothing is returned, while "X(f(1))" yields "f(1)".
        If varName.ContainsChar(")"c) Then
            Dim parens As Integer = 0
            For Each tok As String In GetTokens(varName, False)
                Select Case tok
                    Case "("
                        parens += 1
                    Case ")"
                        parens -= 1
                        If parens < 0 Then Return Nothing
                End Select
            Next
        End If
        Return varName
    End Function

    Private Function GetEventDispatchers(asm As Assembly) As List(Of Type)
        Dim result As New List(Of Type)
        For Each type As Type In GetAssemblyTypes(asm, False)
            If type.IsSubclassOf(Types.VB6EventDispatcherBase) Then
                ' The event kind is the type name minus "VB6" and "EventDispatcher", e.g.
                ' VB6CancelEventDispatcher gives "Cancel".
                Dim eventType As String = type.Name.Replace("VB6", String.Empty).Replace("EventDispatcher", String.Empty)
                If eventType.IsAnyOf(String.Empty, "Cancel", "Boolean", "Short", "ByRefShort", "Integer", "ByrefInteger", _
                                     "String", "ByrefString", "Mouse", "Key", "KeyPress", "DragDrop", "DragOver") OrElse eventType.StartsWith("OLE", StringComparison.Ordinal) Then
                    ' Factor common EventDispatcher, XxxEventDispatcher and XxcCancelEventDispatcher classes to the top of the list
                    result.Insert(0, type)
                Else
                    ' Every other dispatcher goes after the common ones, which were inserted at
                    ' index 0 in reverse discovery order.
                    result.Add(type)
                End If
            End If
        Next
        Return result
    End Function

    Public Function GetExportedTypes(asm As Assembly) As Type()
        ' Uses the same False argument as GetEventDispatchers.
        Return GetAssemblyTypes(asm, False)
    End Function

    Public Function GetFrameworkVersion(version As Integer) As String
        ' Only 40, 45 and 46 are accepted; any other value throws ArgumentException.
        Select Case version
            Case 40
                Return "v4.0"
            Case 45
                Return "v4.5"
            Case 46
                Return "v4.6"
            Case Else
                Throw New ArgumentException("Versão para .NET Framework inválida")
        End Select
    End Function

End Module
